' Part of the SQL Server stand-in: one TDS session on one SQLite connection of its own, so that
' #temp tables belong to their session. See ../../shared/TDS-FACTS.md for the byte layouts.
Imports System.Net.Sockets
Imports Microsoft.Data.Sqlite

Public Class CLS_TdsSession

#Region "Private Properties"

    Private ReadOnly _client As TcpClient
    Private ReadOnly _folder As String
    Private ReadOnly _reply As New MemoryStream
    Private ReadOnly _out As New BinaryWriter(_reply)
    Private _packetSize As Integer = 4096
    Private _database As String
    Private _sqlite As SqliteConnection
    Private _inTransaction As Boolean
    Private _bulkTable As String

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

#End Region

#Region "Constructors"

    Public Sub New(client As TcpClient, folder As String)
        _client = client
        _folder = folder
    End Sub

#End Region

#Region "Public Methods"

    Public Sub Run()
        Dim stream = _client.GetStream()
        Try
            Do
                Dim type, status As Byte
                Dim message = ReadMessage(stream, type, status)
                If message Is Nothing Then Exit Do
                ' A pooled connection that is used again asks for a reset: a fresh session.
                If (status And 8) <> 0 Then OpenDatabase()
                Select Case type
                    Case &H12 : _out.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF, &HF, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10 : Login(message)
                    Case &H1 : Execute(Encoding.Unicode.GetString(message, 22, message.Length - 22), New Dictionary(Of String, Object), False)
                    Case &H3 : Rpc(message)
                    Case &HE : TransactionRequest(message)
                    Case &H7 : BulkLoad(message)
                End Select
                Send(stream)
            Loop
        Catch ex As Exception
            ' The client went away, or sent what the stand-in does not speak: the session ends.
        Finally
            _sqlite?.Dispose()
            _client.Dispose()
        End Try
    End Sub

#End Region

#Region "Private Methods"

    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If stream.ReadAtLeast(header, 8, False) < 8 Then Return Nothing
            If message.Length = 0 Then type = header(0) : status = header(1)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) <> 0
        Return message.ToArray()
    End Function

    ''' <summary>Sends the reply split at the packet size; only the last packet ends the message.</summary>
    Private Sub Send(stream As Stream)
        Dim data = _reply.ToArray()
        Dim offset = 0, packetId = 1
        While offset < data.Length
            Dim size = Math.Min(_packetSize - 8, data.Length - offset)
            Dim last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, CByte(packetId And 255), 0})
            stream.Write(data, offset, size)
            offset += size : packetId += 1
        End While
        _reply.SetLength(0)
    End Sub

    Private Sub OpenDatabase()
        _sqlite?.Dispose()
        _inTransaction = False
        _sqlite = New SqliteConnection($"Data Source={Path.Combine(_folder, _database & ".db")};Pooling=False")
        _sqlite.Open()
    End Sub

    Private Sub Login(message As Byte())
        _database = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        OpenDatabase()
        _out.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        Dim program = Encoding.Unicode.GetBytes("SqlServerStandIn")
        _out.Write(CByte(&HAD)) : _out.Write(CUShort(10 + program.Length))
        _out.Write(New Byte() {1, &H74, 0, 0, 4, CByte(program.Length \ 2)})
        _out.Write(program)
        _out.Write(New Byte() {&HF, 0, 7, &HD0})
        WriteDone(&HFD, 0, 0, 0)
        Send(_client.GetStream())
        _packetSize = BitConverter.ToInt32(message, 8)
    End Sub

    ''' <summary>sp_executesql: @stmt, @params, then the named nvarchar parameters.</summary>
    Private Sub Rpc(message As Byte())
        Dim position = 22 + 6
        Dim names As New List(Of String), values As New List(Of Object)
        While position < message.Length
            names.Add(Encoding.Unicode.GetString(message, position + 1, message(position) * 2))
            position += 1 + message(position) * 2 + 1 + 1 + 2 + Collation.Length
            Dim length As Integer = BitConverter.ToUInt16(message, position)
            ' Each parameter is read as nvarchar with a two-byte length. SQL Server also takes
            ' int, datetime and other parameter types, which this reading does not handle.
            values.Add(If(length = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(message, position + 2, length))))
            position += 2 + If(length = &HFFFF, 0, length)
        End While
        Execute(values(0), Enumerable.Range(2, names.Count - 2).ToDictionary(Function(i) names(i), Function(i) values(i)), True)
    End Sub

    Private Sub TransactionRequest(message As Byte())
        Dim request = BitConverter.ToUInt16(message, 22)
        Try
            Using command As New SqliteCommand(If(request = 5, "BEGIN IMMEDIATE", If(request = 7, "COMMIT", "ROLLBACK")), _sqlite)
                command.ExecuteNonQuery()
            End Using
            _inTransaction = request = 5
            Dim descriptor = BitConverter.GetBytes(1L)
            _out.Write(New Byte() {&HE3, &HB, 0, If(request = 5, 8, If(request = 7, 9, 10))})
            If request = 5 Then _out.Write(CByte(8)) : _out.Write(descriptor) : _out.Write(CByte(0)) Else _out.Write(New Byte() {0, 8}) : _out.Write(descriptor)
            WriteDone(&HFD, 0, 0, 0)
        Catch ex As Exception
            WriteError(ex.Message)
        End Try
    End Sub

    ''' <summary>Runs a batch statement by statement; a failing statement ends it with an ERROR token.</summary>
    Private Sub Execute(sql As String, variables As Dictionary(Of String, Object), inProc As Boolean)
        Dim token As Byte = If(inProc, &HFF, &HFD)
        Try
            Dim bulk = Regex.Match(sql, "SET FMTONLY ON select \* from (\S+) SET FMTONLY OFF", RegexOptions.IgnoreCase)
            If bulk.Success Then
                WriteBulkMetadata(TableName(bulk.Groups(1).Value))
                Return
            End If
            Dim insertBulk = Regex.Match(sql, "^\s*insert bulk (\S+)", RegexOptions.IgnoreCase)
            If insertBulk.Success Then
                _bulkTable = TableName(insertBulk.Groups(1).Value)
                WriteDone(&HFD, 0, 0, 0)
                Return
            End If
            Dim statements = CLS_TsqlRewriter.Rewrite(sql)
            For index = 0 To statements.Count - 1
                RunStatement(statements(index), variables, token, inProc OrElse index < statements.Count - 1)
            Next
            If statements.Count = 0 AndAlso Not inProc Then WriteDone(token, 0, 0, 0)
            If inProc Then
                _out.Write(CByte(&H79)) : _out.Write(0)
                WriteDone(&HFE, 0, 0, 0)
            End If
        Catch ex As Exception
            WriteError(ex.Message, If(inProc, &HFE, &HFD))
        End Try
    End Sub

    Private Sub RunStatement(statement As String, variables As Dictionary(Of String, Object), token As Byte, more As Boolean)
        Dim verb = Regex.Match(statement, "^\w+").Value.ToUpperInvariant()
        If Regex.IsMatch(statement, "^(EXEC|CREATE\s+PROC)", RegexOptions.IgnoreCase) Then
            ' EXEC and CREATE PROCEDURE always fail here with this message, unlike SQL Server,
            ' which creates and runs stored procedures.
            Throw New Exception("The SQL Server stand-in holds no stored procedures: " & statement)
        End If
        ' A nested begin tran / commit tran leaves the decision to the caller's transaction.
        Dim declaration = Regex.Match(statement, "^DECLARE\s+(@\w+)", RegexOptions.IgnoreCase)
        If declaration.Success Then variables(declaration.Groups(1).Value) = DBNull.Value
        ' A BEGIN TRAN or COMMIT TRAN in a batch only answers DONE, even with no transaction open.
        ' SQL Server starts a transaction on such a BEGIN TRAN and ends it on the matching COMMIT.
        If declaration.Success OrElse Regex.IsMatch(statement, "^(BEGIN|COMMIT)\s+TRAN", RegexOptions.IgnoreCase) Then
            WriteDone(token, If(more, 1, 0), 0, 0)
            Return
        End If
        Dim assignment = Regex.Match(statement, "^SELECT\s+(@\w+)\s*=\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Using command As New SqliteCommand(If(assignment.Success, "SELECT " & assignment.Groups(2).Value, statement), _sqlite)
            For Each variable In variables.Where(Function(v) Regex.IsMatch(command.CommandText, Regex.Escape(v.Key) & "\b"))
                command.Parameters.AddWithValue(variable.Key, variable.Value)
            Next
            Using reader = command.ExecuteReader()
                Dim rows As New List(Of Object())
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
                If assignment.Success Then
                    If rows.Count > 0 Then variables(assignment.Groups(1).Value) = rows.Last()(0)
                ElseIf reader.FieldCount > 0 Then
                    WriteRows(Enumerable.Range(0, reader.FieldCount).Select(Function(c) reader.GetName(c)).ToList(), rows)
                End If
                ' SELECT, INSERT, DELETE and UPDATE report their row count as commands C1, C3, C4, C5.
                Dim done = Array.IndexOf({"SELECT", "INSERT", "DELETE", "UPDATE"}, verb)
                WriteDone(token, If(more, 1, 0) Or If(done < 0, 0, &H10), If(done < 0, 0, &HC1 + done + Math.Sign(done)),
                          If(done = 0, rows.Count, Math.Max(reader.RecordsAffected, 0)))
            End Using
        End Using
    End Sub

    ''' <summary>Each column is bigint, float or nvarchar after the values that it holds; nvarchar when all are NULL.</summary>
    Private Sub WriteRows(names As List(Of String), rows As List(Of Object()))
        Dim kinds = names.Select(Function(n, c)
                                     Dim values = rows.Select(Function(r) r(c)).Where(Function(v) Not IsDBNull(v)).ToList()
                                     ' Types come from the values, not the column, so an int, bit
                                     ' or decimal column arrives as bigint or float where SQL
                                     ' Server reports its declared type. COUNT(*) therefore gives
                                     ' a Long here but an Integer on SQL Server.
                                     Return If(values.Count = 0, &HE7, If(values.All(Function(v) TypeOf v Is Long), &H26, If(values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double), &H6D, &HE7)))
                                 End Function).ToList()
        _out.Write(CByte(&H81)) : _out.Write(CUShort(names.Count))
        For c = 0 To names.Count - 1
            WriteColumn(names(c), kinds(c), 1, 4000)
        Next
        For Each row In rows
            _out.Write(CByte(&HD1))
            For c = 0 To names.Count - 1
                If IsDBNull(row(c)) Then
                    If kinds(c) = &HE7 Then _out.Write(UShort.MaxValue) Else _out.Write(CByte(0))
                ElseIf kinds(c) = &H26 Then
                    _out.Write(CByte(8)) : _out.Write(CLng(row(c)))
                ElseIf kinds(c) = &H6D Then
                    _out.Write(CByte(8)) : _out.Write(CDbl(row(c)))
                Else
                    Dim text = Encoding.Unicode.GetBytes(Convert.ToString(row(c)))
                    _out.Write(CUShort(text.Length)) : _out.Write(text)
                End If
            Next
        Next
    End Sub

    Private Sub WriteColumn(name As String, kind As Integer, flags As Integer, length As Integer)
        _out.Write(0) : _out.Write(CUShort(flags)) : _out.Write(CByte(kind))
        If kind = &HE7 Then _out.Write(CUShort(length * 2)) : _out.Write(Collation) Else _out.Write(CByte(8))
        _out.Write(CByte(name.Length)) : _out.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    ''' <summary>
    ''' SqlBulkCopy's metadata query: the transaction count, the table's columns with no rows, then
    ''' one row per column with no collation.
    ''' </summary>
    Private Sub WriteBulkMetadata(table As String)
        WriteRows(New List(Of String) From {""}, New List(Of Object()) From {New Object() {If(_inTransaction, 1L, 0L)}})
        WriteDone(&HFD, &H11, &HC1, 1)
        Dim columns As New List(Of Object())
        Using command As New SqliteCommand("SELECT name, type, pk FROM pragma_table_info(@table)", _sqlite)
            command.Parameters.AddWithValue("@table", table)
            Using reader = command.ExecuteReader()
                While reader.Read()
                    columns.Add({reader.GetString(0), reader.GetString(1).ToUpperInvariant(), reader.GetInt64(2)})
                End While
            End Using
        End Using
        _out.Write(CByte(&H81)) : _out.Write(CUShort(columns.Count))
        For Each column In columns
            Dim type As String = column(1)
            ' Any declared type without CHAR, TEXT or INT and not of scale 0, such as
            ' DECIMAL(18,2) or DATETIME, is offered to SqlBulkCopy as float. SQL Server would
            ' report decimal or datetime.
            Dim kind = If(type.Contains("CHAR") OrElse type.Contains("TEXT"), &HE7, If(type.Contains("INT") OrElse Regex.IsMatch(type, ",\s*0\s*\)"), &H26, &H6D))
            Dim size = Regex.Match(type, "\((\d+)\)")
            WriteColumn(column(0), kind, If(column(2) > 0 AndAlso type = "INTEGER", &H10, 1), If(size.Success, CInt(size.Groups(1).Value), 4000))
        Next
        WriteDone(&HFD, &H11, &HC1, 0)
        WriteRows(New List(Of String) From {"colid", "name", "tds_collation_100", "collation_100"},
                  columns.Select(Function(c, i) New Object() {CLng(i + 1), c(0), DBNull.Value, DBNull.Value}).ToList())
        WriteDone(&HFD, &H10, &HC1, columns.Count)
    End Sub

    ''' <summary>The bulk-load message: COLMETADATA, then ROW tokens inserted into the table of insert bulk.</summary>
    Private Sub BulkLoad(message As Byte())
        Try
            Dim position = 3
            Dim kinds As New List(Of Byte), names As New List(Of String)
            For c = 1 To BitConverter.ToUInt16(message, 1)
                kinds.Add(message(position + 6))
                position += 7 + If(kinds.Last() = &HE7, 2 + Collation.Length, 1)
                names.Add("""" & Encoding.Unicode.GetString(message, position + 1, message(position) * 2) & """")
                position += 1 + message(position) * 2
            Next
            Dim count = 0
            Using command As New SqliteCommand($"INSERT INTO ""{_bulkTable}"" ({String.Join(",", names)}) VALUES ({String.Join(",", names.Select(Function(n, i) "@p" & i))})", _sqlite)
                While message(position) = &HD1
                    position += 1
                    command.Parameters.Clear()
                    For c = 0 To kinds.Count - 1
                        Dim length As Integer = If(kinds(c) = &HE7, BitConverter.ToUInt16(message, position), message(position))
                        position += If(kinds(c) = &HE7, 2, 1)
                        ' Values come in the types of the metadata query: nvarchar, bigint or float.
                        command.Parameters.AddWithValue("@p" & c, If(length = 0 OrElse length = &HFFFF, DBNull.Value, If(kinds(c) = &HE7, CObj(Encoding.Unicode.GetString(message, position, length)),
                            If(kinds(c) = &H26, CObj(BitConverter.ToInt64(message, position)), BitConverter.ToDouble(message, position)))))
                        If length <> &HFFFF Then position += length
                    Next
                    count += command.ExecuteNonQuery()
                End While
            End Using
            WriteDone(&HFD, &H10, 0, count)
        Catch ex As Exception
            WriteError(ex.Message)
        End Try
    End Sub

    Private Sub WriteDone(token As Byte, status As Integer, command As Integer, count As Long)
        _out.Write(token) : _out.Write(CUShort(status)) : _out.Write(CUShort(command)) : _out.Write(count)
    End Sub

    ''' <summary>An ERROR token with SQLite's message, then a DONE with the error bit.</summary>
    Private Sub WriteError(text As String, Optional doneToken As Byte = &HFD)
        Dim server = "SqlServerStandIn"
        _out.Write(CByte(&HAA)) : _out.Write(CUShort(14 + 2 * (text.Length + server.Length)))
        ' Every error goes out as number 50000, state 1, severity 16, whatever SQLite reported.
        ' SqlException.Number therefore never shows the code SQL Server would give, such as 2627
        ' for a duplicate key.
        _out.Write(50000) : _out.Write(CByte(1)) : _out.Write(CByte(16))
        _out.Write(CUShort(text.Length)) : _out.Write(Encoding.Unicode.GetBytes(text))
        _out.Write(CByte(server.Length)) : _out.Write(Encoding.Unicode.GetBytes(server))
        _out.Write(CByte(0)) : _out.Write(1)
        WriteDone(doneToken, 2, 0, 0)
    End Sub

    ''' <summary>[#X] or #X becomes #X.</summary>
    Private Shared Function TableName(name As String) As String
        Return name.Trim("["c, "]"c)
    End Function

#End Region

End Class

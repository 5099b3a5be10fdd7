Imports System.Data.SqlClient

Namespace Global.LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

    ''' <summary>
    ''' Looks up the physical tables of a logical book key in the MAESTRA table.
    ''' </summary>
    Public Class CLS_MAESTRA

#Region "Public Properties"

        ''' <summary>
        ''' Must be set before either lookup; every lookup opens a new connection from it.
        ''' </summary>
        Public Property ConnectionString As String

#End Region

#Region "Public Methods"

        Public Function GetHeaderTableName(book As String) As String
            Try
                ' The column name is written into the SQL text while the book goes in as a
                ' parameter, so only these two fixed names ever reach it.
                Return GetTableName("TABLA_ENC", book)
            Catch ex As Exception
                ' A caller sees, for example, "GetHeaderTableName: " followed by the failure's
                ' message, with no inner exception attached.
                Throw New Exception($"GetHeaderTableName: {ex.Message}")
            End Try
        End Function

        Public Function GetDetailTableName(book As String) As String
            Try
                Return GetTableName("TABLA_DET", book)
            Catch ex As Exception
                Throw New Exception($"GetDetailTableName: {ex.Message}")
            End Try
        End Function

#End Region

#Region "Private Methods"

        ''' <summary>An empty string when MAESTRA holds no such book.</summary>
        Private Function GetTableName(column As String, book As String) As String
            Using connection As New SqlConnection(ConnectionString), command As New SqlCommand($"SELECT {column} FROM MAESTRA WHERE BOOK = @Book", connection)
                command.Parameters.AddWithValue("@Book", book)
                connection.Open()
                ' Convert.ToString turns both Nothing (no row) and DBNull (a NULL column) into an
                ' empty string.
                Return Convert.ToString(command.ExecuteScalar())
            End Using
        End Function

#End Region

    End Class

End Namespace

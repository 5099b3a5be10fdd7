Imports System.Data.SqlClient

Namespace Global.LORVAVEX.PROCNASA.DataAccess

    ''' <summary>
    ''' Plain ADO.NET helpers. The overloads that take a connection string open and close a
    ''' connection of their own; the others run on the caller's open connection.
    ''' </summary>
    Public Class SqlHelper

#Region "Public Methods"

        ''' <summary>
        ''' The connection comes from the transaction, which must still be pending: after Commit,
        ''' SqlTransaction.Connection is Nothing and the call fails.
        ''' </summary>
        Public Shared Function ExecuteDatatable(query As String, transaction As SqlTransaction) As DataTable
            Try
                Return Fill(New SqlCommand(query, transaction.Connection, transaction))
            Catch ex As Exception
                ' Callers get a plain Exception whose message is prefixed with the method name;
                ' the original exception is not kept as InnerException.
                Throw New Exception($"ExecuteDatatable: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards, so
        ''' the connection may be passed closed.
        ''' </summary>
        Public Shared Function ExecuteDatatable(query As String, connection As SqlConnection) As DataTable
            Try
                Return Fill(New SqlCommand(query, connection))
            Catch ex As Exception
                Throw New Exception($"ExecuteDatatable: {ex.Message}")
            End Try
        End Function

        Public Shared Function ExecuteDatatable(query As String, connectionString As String) As DataTable
            Try
                Using connection As New SqlConnection(connectionString)
                    connection.Open()
                    Return Fill(New SqlCommand(query, connection))
                End Using
            Catch ex As Exception
                Throw New Exception($"ExecuteDatatable: {ex.Message}")
            End Try
        End Function

        ''' <summary>Returns the first column of the first row.</summary>
        Public Shared Function ExecuteScalar(query As String, connection As SqlConnection, transaction As SqlTransaction) As Object
            Try
                Using command As New SqlCommand(query, connection, transaction)
                    ' ExecuteScalar gives Nothing when there is no row and DBNull.Value when the
                    ' first value is NULL.
                    Return command.ExecuteScalar()
                End Using
            Catch ex As Exception
                Throw New Exception($"ExecuteScalar: {ex.Message}")
            End Try
        End Function

        ''' <summary>Returns the rows affected; transaction may be Nothing, commandTimeout 0 means no limit.</summary>
        Public Shared Function ExecuteNonQuery(query As String, connection As SqlConnection, transaction As SqlTransaction, commandTimeout As Integer) As Integer
            Try
                ' SqlCommand refuses to run with a Nothing transaction while the connection has a
                ' pending one, so pass Nothing only on a connection with no open transaction.
                Using command As New SqlCommand(query, connection, transaction) With {.CommandTimeout = commandTimeout}
                    Return command.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New Exception($"ExecuteNonQuery: {ex.Message}")
            End Try
        End Function

        Public Shared Function ExecuteNonQuery(query As String, connectionString As String) As Integer
            Try
                Using connection As New SqlConnection(connectionString)
                    connection.Open()
                    ' Passes no transaction and timeout 0, so a long schema script is never cut
                    ' off. A failure arrives wrapped twice, for example "ExecuteNonQuery:
                    ' ExecuteNonQuery: ...".
                    Return ExecuteNonQuery(query, connection, Nothing, 0)
                End Using
            Catch ex As Exception
                Throw New Exception($"ExecuteNonQuery: {ex.Message}")
            End Try
        End Function

#End Region

#Region "Private Methods"

        ''' <summary>The first result set, or an empty DataTable when the batch returns none.</summary>
        Private Shared Function Fill(command As SqlCommand) As DataTable
            Dim table As New DataTable
            Using adapter As New SqlDataAdapter(command)
                adapter.Fill(table)
            End Using
            Return table
        End Function

#End Region

    End Class

End Namespace

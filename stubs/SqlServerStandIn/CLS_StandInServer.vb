' A stand-in for SQL Server, for tests and the example only: it speaks as much TDS as
' System.Data.SqlClient needs and hands every statement to SQLite, which does the real work.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class CLS_StandInServer

    ''' <summary>SqlServerStandIn PORT FOLDER: PORT 0 takes any free port, which is printed.</summary>
    Public Shared Sub Main(args As String())
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1,{Start(Integer.Parse(args(0)), args(1))}")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts listening in the background and returns the port. Each database is a SQLite file
    ''' named after the login's database, in folder.
    ''' </summary>
    Public Shared Function Start(port As Integer, folder As String) As Integer
        Directory.CreateDirectory(folder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Call New Thread(Sub()
                            Do
                                Dim client = listener.AcceptTcpClient()
                                Call New Thread(AddressOf New CLS_TdsSession(client, folder).Run) With {.IsBackground = True}.Start()
                            Loop
                        End Sub) With {.IsBackground = True}.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

End Class

' Stand-in for SQL Server, for running and testing this project here: the program.
' SqlServerStub.exe <port> <sqlite-db-file> [schema.sql ...]
' Runs the schema files (statements separated by ';' and/or lines holding only GO) on the
' SQLite file, then serves TDS on 127.0.0.1:<port>, one thread and one SQLite connection per client.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Private dbFile As String

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStub.exe <port> <sqlite-db-file> [schema.sql ...]")
            Return 2
        End If
        dbFile = args(1)
        Try
            Using cn As New SqliteConnection("Data Source=" & dbFile)
                cn.Open()
                For Each f In args.Skip(2)
                    Dim text = Regex.Replace(File.ReadAllText(f), "^[ \t]*GO[ \t]*\r?$", ";", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    For Each s In SqlText.Split(text)
                        s = SqlText.Translate(s, "master")
                        If s IsNot Nothing Then
                            Using c As New SqliteCommand(s, cn)
                                c.ExecuteNonQuery()
                            End Using
                        End If
                    Next
                Next
            End Using
            Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
            ' A restart (the net stand-in) binds again while closed connections linger in TIME_WAIT.
            listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            listener.Start()
            Do
                Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
                t.Start(listener.AcceptTcpClient())
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("SqlServerStub: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Sub Serve(client As Object)
        Using c = CType(client, TcpClient)
            Try
                Call New TdsSession(c.GetStream(), dbFile).Run()
            Catch ex As Exception When Not TypeOf ex Is IOException
                Console.Error.WriteLine("SqlServerStub: " & ex.Message)
            End Try
        End Using
    End Sub

End Module

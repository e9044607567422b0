' Stand-in for the job manager, the server that hands measuring jobs to TCPIPConnection. A server
' that commands other machines is not rebuilt: run as "mono JobManager.exe <port>", this listens on
' 127.0.0.1 at that port and says so, takes one client's connection, sends it each line of its
' standard input and writes out each line the client sends, until the client closes the connection.
Module JobManager

    Sub Main(ByVal Arguments As String())
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(Arguments(0)))
        Listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & Arguments(0))
        Using Client As Net.Sockets.TcpClient = Listener.AcceptTcpClient()
            Dim Reader As New IO.StreamReader(Client.GetStream())
            Dim Writer As New IO.StreamWriter(Client.GetStream()) With {.AutoFlush = True}
            Dim Commands As New Threading.Thread(Sub()
                                                     Dim Command As String = Console.ReadLine()
                                                     Do Until Command Is Nothing
                                                         Writer.WriteLine(Command)
                                                         Command = Console.ReadLine()
                                                     Loop
                                                 End Sub) With {.IsBackground = True}
            Commands.Start()
            Dim Line As String = Reader.ReadLine()
            Do Until Line Is Nothing
                Console.WriteLine(Line)
                Line = Reader.ReadLine()
            Loop
        End Using
        Listener.Stop()
    End Sub

End Module

' Stand-in of SQL Server for the tests and the example: the console program.
' dotnet run --project stubs/SqlServer -- --port 14330 --data <folder> --script <file.sql> [--script <file.sql>]
' A new (empty or missing) data folder gets the scripts run into it; prints "READY <port>" when listening;
' stops when its standard input closes.

Module Program
    Function Main(args As String()) As Integer
        Dim port = 14330, data = "data", scripts As New List(Of String)
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : data = args(i + 1)
                Case "--script" : scripts.Add(args(i + 1))
            End Select
        Next
        Try
            Db.Init(data, scripts)
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("READY " & port)
        Console.Out.Flush()
        Dim watch As New Threading.Thread(Sub()
                                              Console.In.ReadToEnd()
                                              Environment.Exit(0)
                                          End Sub) With {.IsBackground = True}
        watch.Start()
        While True
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim s As New Session(client)
            Dim t As New Threading.Thread(AddressOf s.Run) With {.IsBackground = True}
            t.Start()
        End While
        Return 0
    End Function
End Module

' Stand-in for SQL Server, for running MelbeLix where no SQL Server can be had. It listens on this
' machine only and speaks enough TDS 7.4 for Mono's SqlClient and the FreeTDS ODBC driver. Each
' database is a SQLite file in the data folder; a database name that is an existing folder is served
' as a read-only text database of the CSV/TXT files in it.
'
' Usage: SqlServer PORT DATAFOLDER

Module Program

    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServer PORT DATAFOLDER")
            Environment.Exit(2)
        End If
        Dim intPort As Integer = CInt(args(0))
        Dim strDataFolder As String = Path.GetFullPath(args(1))
        Directory.CreateDirectory(strDataFolder)

        Dim lsnServer As New TcpListener(IPAddress.Loopback, intPort)
        lsnServer.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & intPort & ", data in " & strDataFolder)
        Do
            Dim objConnection As New TdsConnection(lsnServer.AcceptTcpClient(), strDataFolder)
            Dim thdConnection As New Threading.Thread(AddressOf objConnection.Run) With {.IsBackground = True}
            thdConnection.Start()
        Loop
    End Sub

End Module

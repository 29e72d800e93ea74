' Stand-in for Microsoft SQL Server, which cannot be had here. It listens on 127.0.0.1 at the port
' given first on its command line, speaks the part of TDS 7.4 that Mono's SqlClient sends, and runs
' each statement on SQLite (Mono.Data.Sqlite), one database file <catalog>.db per catalog in the
' folder given second. Logins are not checked: sign-in is not rebuilt.

Module Program
    Sub Main(ByVal args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & args(0) & ", catalogs in " & args(1))
        Do
            Dim session As New Session(listener.AcceptTcpClient(), args(1))
            Call New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}.Start()
        Loop
    End Sub
End Module

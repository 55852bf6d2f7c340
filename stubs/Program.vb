' Starts the stand-ins for what can't be had on this machine: the SQL Server stand-in
' (SqlServerStandIn) and the shipping gateway stand-in (GatewayStandIn).
' Usage: Stubs.exe DATABASE-FILE [SQL-PORT, default 1433] [HTTP-PORT, default 80]
Module Program
    Sub Main(ByVal args() As String)
        If args.Length < 1 Then
            Console.WriteLine("Usage: Stubs.exe DATABASE-FILE [SQL-PORT] [HTTP-PORT]")
            Environment.Exit(2)
        End If
        Dim sqlPort As Integer = If(args.Length > 1, CInt(args(1)), 1433)
        Dim httpPort As Integer = If(args.Length > 2, CInt(args(2)), 80)
        Dim sqlServer As New SqlServerStandIn(args(0), sqlPort)
        sqlServer.Start()
        Dim gateway As New GatewayStandIn(httpPort)
        gateway.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & sqlPort & ", data in " & args(0))
        Console.WriteLine("Shipping gateway stand-in on http://localhost:" & httpPort & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

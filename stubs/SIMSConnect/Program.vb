' Stand-in for the SIMS Connect connector: starts Connector on 127.0.0.1 and runs until killed.
' Usage: mono SIMSConnectStandIn.exe PORT KEY [SEEDFILE]   (SEEDFILE defaults to seed.xml beside the exe)
Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: SIMSConnectStandIn.exe PORT KEY [SEEDFILE]")
            Environment.Exit(2)
        End If
        Dim SeedFile As String = If(args.Length > 2, args(2), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.xml"))
        Dim StandIn As New Connector(SeedFile, args(1))
        StandIn.Start(CInt(args(0)))
        Console.WriteLine("SIMS Connect stand-in listening on http://127.0.0.1:" & args(0) & "/SIMSConnect")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

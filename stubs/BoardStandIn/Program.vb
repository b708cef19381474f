' Starts one board stand-in: BoardStandIn [address [tcp-port [udp-port [serial [mac]]]]], serial as 16
' and MAC as 12 hex digits.
Module Program
    Sub Main(args As String())
        Dim Setting = Function(i As Integer, fallback As String) If(args.Length > i, args(i), fallback)
        Dim board As New Board(IPAddress.Parse(Setting(0, "127.0.0.1")), CInt(Setting(1, "9762")), CInt(Setting(2, "6234")),
                               Convert.FromHexString(Setting(3, "123456FF8765FE21")), Convert.FromHexString(Setting(4, "000421000004")))
        board.Start(True)
        Console.WriteLine($"board stand-in listening on {board.Address}: TCP {board.TcpPort}, UDP {board.UdpPort}, discovery 30303")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

' Usage: PMPSockdll.Example [address [tcp-port [udp-port]]]. Prints the board's version, then writes
' and reads back a few FPGA registers.
Module Program
    Sub Main(args As String())
        Dim address = If(args.Length > 0, args(0), "127.0.0.1")
        ' &H2622 is 9762 and &H185A is 6234, the same defaults the board program starts on.
        Dim tcpPort = If(args.Length > 1, CUInt(args(1)), &H2622UI)
        Dim udpPort = If(args.Length > 2, CUInt(args(2)), &H185AUI)
        Dim board As New PMP_Sock_dll.Sock_PMP()
        Dim name = "", version = ""
        ' The UDP management side must open and report a version before the TCP data connection is
        ' tried; OrElse skips the version request when the open fails.
        If Not board.STATUS_Open_Connection(address, udpPort) OrElse Not board.STATUS_Get_Version(name, version) Then
            Console.WriteLine($"no board answers on {address} UDP port {udpPort}")
            Return
        End If
        Console.WriteLine($"{name} version {version}")
        If Not board.COMM_OpenConnection(address, tcpPort) Then
            Console.WriteLine($"no data connection on {address} TCP port {tcpPort}")
            Return
        End If
        For addr As UInt64 = &H100 To &H103
            ' Each register gets 0xA5A50000 plus its own address (0x101 gets 0xA5A50101), so
            ' reading back another register's value shows up.
            board.COMM_WriteReg(&HA5A50000UI + CUInt(addr), addr)
            Console.WriteLine($"register 0x{addr:X} reads 0x{board.COMM_ReadReg(addr):X8}")
        Next
        board.COMM_CloseConnection()
    End Sub
End Module

' Sock_PMP's TCP register jobs and UDP management jobs against the board stand-in.
Public Class BoardTests
    Inherits WithBoard

    <Fact>
    Public Sub OpensChecksAndClosesDataConnection()
        ' COMM_ calls go to the board's TCP port, and STATUS_ calls go to its UDP port.
        Assert.True(pmp.COMM_OpenConnection("127.0.0.1", board.TcpPort))
        Assert.True(pmp.COMM_get_status())
        pmp.COMM_CloseConnection()
        ' After the close, COMM_get_status reports False.
        Assert.False(pmp.COMM_get_status())
    End Sub

    <Fact>
    Public Sub WritesAndReadsBackRegister()
        pmp.COMM_OpenConnection("127.0.0.1", board.TcpPort)
        Assert.True(pmp.COMM_WriteReg(&HCAFE1234UI, &HA00000ADUL))
        Assert.Equal(&HCAFE1234UI, pmp.COMM_ReadReg(&HA00000ADUL))
    End Sub

    <Theory>
    <InlineData(20000)>
    <InlineData(600000)>
    Public Sub WritesAndReadsBackBlocks(words As Integer)
        pmp.COMM_OpenConnection("127.0.0.1", board.TcpPort)
        Dim block(words - 1), back(words - 1) As UInt32
        For i = 0 To words - 1
            block(i) = CUInt((i * 2654435761L) And &HFFFFFFFFL)
        Next
        Assert.True(pmp.COMM_WriteToFPGA(block, &H1000UL, words))
        Assert.True(pmp.COMM_ReadFromFPGA(back, &H1000UL, words))
        Assert.Equal(block, back)
    End Sub

    <Fact>
    Public Sub ManagementConnectionGivesVersionOnlyWhereABoardAnswers()
        OpenManagement()
        ' Version joins name and number with a space; the test board answers with its application
        ' version until it is rebooted.
        Assert.Equal("Northwind Equipment Emulatore Ethernet 2.1", Version())
        Using silent As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim port = CType(silent.Client.LocalEndPoint, IPEndPoint).Port
            ' The socket is bound but never replies, and opening a management connection against
            ' its port returns False.
            Assert.False(New Sock_PMP().STATUS_Open_Connection("127.0.0.1", port))
        End Using
    End Sub

    <Fact>
    Public Sub ErasesFlash()
        ' A byte put in first makes the empty result prove that the erase really cleared the
        ' firmware.
        board.Firmware.Add(&H55)
        OpenManagement()
        Assert.True(pmp.STATUS_Erase_Flash())
        Assert.Empty(board.Firmware)
    End Sub

    <Fact>
    Public Sub RebootsToBootloaderAndStartsApplication()
        OpenManagement()
        Assert.True(pmp.STATUS_Reboot_Board())
        ' After a reboot the board reports its bootloader version, and STATUS_Start_App brings the
        ' application version back.
        Assert.Equal("Northwind Equipment PIC32 Bootloader 1.3", Version())
        Assert.True(pmp.STATUS_Start_App())
        Assert.Equal("Northwind Equipment Emulatore Ethernet 2.1", Version())
    End Sub

    <Fact>
    Public Sub StrobingFpgaSupplyClearsRegisters()
        pmp.COMM_OpenConnection("127.0.0.1", board.TcpPort)
        pmp.COMM_WriteReg(7UI, &H20UL)
        Assert.Equal(7UI, pmp.COMM_ReadReg(&H20UL))
        OpenManagement()
        Assert.True(pmp.STATUS_Strobe_FPGA_Power_Supply())
        ' The board sends no reply to the strobe, so the clearing can land after the call returns;
        ' the register is polled for up to 2000 ms.
        Assert.True(SpinWait.SpinUntil(Function() pmp.COMM_ReadReg(&H20UL) = 0UI, 2000))
    End Sub
End Class

' Discovery and reset over UDP broadcast, against the two board stand-ins that test.sh starts in a
' network namespace of its own. PMP_TEST_BOARDS names them ("address,tcp-port,udp-port,serial" each,
' separated by spaces); without it these tests are skipped, so nothing is broadcast.
Public Class BoardsFactAttribute
    Inherits FactAttribute

    Public Sub New()
        If Environment.GetEnvironmentVariable("PMP_TEST_BOARDS") Is Nothing Then Skip = "needs the network namespaces of test.sh"
    End Sub
End Class

Public Class DiscoveryTests
    Private ReadOnly boards As String() = (If(Environment.GetEnvironmentVariable("PMP_TEST_BOARDS"), "")).Split(" "c)

    <BoardsFact>
    Public Sub ScanFindsBothBoards()
        Dim found = New Sock_PMP().Scan_NI_products()
        Dim seen = found.devices.Take(CInt(found.number)).Select(Function(d) $"{String.Join(".", d.ip_address.Take(4))},{d.TCP_port},{d.UDP_port},{Convert.ToHexString(d.serial_number, 0, 8)}")
        Assert.Equal(boards.Order(), seen.Order())
    End Sub

    <BoardsFact>
    Public Sub ResetClearsOnlyTheNamedBoard()
        Dim socks = boards.Select(Function(b)
                                      Dim fields = b.Split(","c), sock As New Sock_PMP()
                                      Assert.True(sock.COMM_OpenConnection(fields(0), CUInt(fields(1))))
                                      sock.COMM_WriteReg(&H5AUI, &H30UL)
                                      Assert.Equal(&H5AUI, sock.COMM_ReadReg(&H30UL))
                                      Return sock
                                  End Function).ToArray()
        Call New Sock_PMP().Reset_NI_product(Convert.FromHexString(boards(0).Split(","c)(3)))
        Assert.True(SpinWait.SpinUntil(Function() socks(0).COMM_ReadReg(&H30UL) = 0UI, 2000))
        Assert.Equal(&H5AUI, socks(1).COMM_ReadReg(&H30UL))
    End Sub
End Class

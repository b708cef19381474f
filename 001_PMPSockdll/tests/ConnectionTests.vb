Public Class ConnectionTests
    <Fact>
    Public Sub ReadRegWithoutConnectionGivesMinusOne()
        Assert.Equal(-1, New Sock_PMP().COMM_ReadReg(0))
    End Sub

    <Fact>
    Public Sub OpenConnectionWhereNothingListensFails()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Assert.False(New Sock_PMP().COMM_OpenConnection("127.0.0.1", port))
    End Sub
End Class

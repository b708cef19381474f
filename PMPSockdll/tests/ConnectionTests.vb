''' <summary>
''' Checks how Sock_PMP's data connection behaves without a working board: a register read with no
''' connection gives -1, connecting to a port that was just freed fails, and a read that gets half a
''' word ends either with an IOException (peer silent) or with -1 (peer hangs up).
''' </summary>
Public Class ConnectionTests
    <Fact>
    Public Sub ReadRegWithoutConnectionGivesMinusOne()
        Assert.Equal(-1, New Sock_PMP().COMM_ReadReg(0))
    End Sub

    <Fact>
    Public Sub OpenConnectionWhereNothingListensFails()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        ' Starting and then stopping the listener yields a port number on which nothing is
        ' listening.
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Assert.False(New Sock_PMP().COMM_OpenConnection("127.0.0.1", port))
    End Sub

    <Fact>
    Public Sub BlockReadEndsWhenTheBoardFallsSilentOrHangsUp()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim pmp As New Sock_PMP()
        Assert.True(pmp.COMM_OpenConnection("127.0.0.1", CType(listener.LocalEndpoint, Net.IPEndPoint).Port))
        Using board = listener.AcceptTcpClient()
            ' The board takes the read header, sends half a word, then stays silent or hangs up.
            Dim answer = Function(read As Func(Of Object), hangUp As Boolean)
                             ' The read runs on another task, so this side can play the board: it
                             ' takes the 12-byte request header, sends 2 of the 4 bytes of a word,
                             ' and then waits up to 8000 ms for the read to finish.
                             Dim reading = Task.Run(read)
                             board.GetStream().ReadExactly(New Byte(11) {}, 0, 12)
                             board.GetStream().Write({1, 2}, 0, 2)
                             If hangUp Then board.Close()
                             ' If the read were still blocked after 8000 ms, WhenAny would return
                             ' the delay task and this assertion would fail.
                             Assert.Same(reading, Task.WhenAny(reading, Task.Delay(8000)).Result)
                             Return reading
                         End Function
            ' When the peer stays silent, the block read fails with an IOException.
            Assert.IsAssignableFrom(Of IO.IOException)(answer(Function() pmp.COMM_ReadFromFPGA(New UInt32(1) {}, 0, 2), False).Exception.InnerException)
            ' When the peer hangs up, ReadReg gives -1, the same result as having no connection.
            Assert.Equal(-1, answer(Function() pmp.COMM_ReadReg(0), True).Result)
        End Using
        listener.Stop()
    End Sub
End Class

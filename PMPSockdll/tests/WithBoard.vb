' One test at a time: run beside the configuration tests, COMM_OpenConnection's one-second connect
' was seen to time out.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' For each test, a board stand-in on 127.0.0.1 (free ports, no discovery) and a new Sock_PMP.
Public MustInherit Class WithBoard
    Implements IDisposable
    Protected ReadOnly board As New Board(IPAddress.Loopback, 0, 0, {1, 2, 3, 4, 5, 6, 7, 8}, {0, 4, &H21, 0, 0, 4})
    Protected ReadOnly pmp As New Sock_PMP()

    Protected Sub New()
        board.Start(False)
    End Sub

    Protected Sub OpenManagement()
        Assert.True(pmp.STATUS_Open_Connection("127.0.0.1", board.UdpPort))
    End Sub

    Protected Function Version() As String
        Dim name = "", number = ""
        Assert.True(pmp.STATUS_Get_Version(name, number))
        Return name & " " & number
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        pmp.COMM_CloseConnection()
        board.Dispose()
    End Sub
End Class

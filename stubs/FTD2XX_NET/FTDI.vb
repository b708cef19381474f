' Stand-in for FTDI's managed D2XX wrapper FTD2XX_NET, its native driver, and the FPGA board behind
' the chip, which cannot be had here. Only the members that NiUsbFTDI calls. The boards plugged in
' are the environment variable FTD2XX_STANDIN_BOARDS, "serial=description" entries separated by ";"
' (one board, FT000001, when it is unset). Each board's FPGA memory is 32-bit words by address, 0
' where never written, kept for the life of the process whichever FTDI object opens the board.
Public Class FTDI
    Public Enum FT_STATUS
        FT_OK = 0
        FT_DEVICE_NOT_FOUND = 2
        FT_DEVICE_NOT_OPENED = 3
    End Enum

    Public Enum FT_PURGE
        FT_PURGE_RX = 1
        FT_PURGE_TX = 2
    End Enum

    Public Class FT_DEVICE_INFO_NODE
        Public Description As String
        Public SerialNumber As String
        Public ID As UInt32
    End Class

    ' The FPGA as the chip's FIFO sees it: an 11-byte header FF 00 AB, F0 (write) or F1 (read),
    ' address (4 bytes) and length - 1 in words (3 bytes), all big-endian; after F0 the words follow
    ' little-endian, after F1 the board has the words ready to read.
    Private Class Board
        Public ReadOnly Memory As New Dictionary(Of UInt32, UInt32)
        Public ReadOnly Header As New List(Of Byte)
        Public Address As UInt32
        Public WriteBytesLeft As Long
        Public ReadOnly Word(3) As Byte
        Public WordFill As Integer
        Public Ready As Byte() = {}
        Public ReadyPos As Integer
    End Class

    Private Const ChipID As UInt32 = &H4036014UI
    Private Shared ReadOnly Boards As New Dictionary(Of String, Board)
    Private opened As Board

    Private Shared Function Plugged() As List(Of FT_DEVICE_INFO_NODE)
        Dim setting = Environment.GetEnvironmentVariable("FTD2XX_STANDIN_BOARDS")
        If String.IsNullOrEmpty(setting) Then setting = "FT000001=FPGA board"
        Dim list As New List(Of FT_DEVICE_INFO_NODE)
        For Each entry In setting.Split(";"c, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = entry.Split("="c, 2)
            list.Add(New FT_DEVICE_INFO_NODE With {.SerialNumber = parts(0), .Description = If(parts.Length > 1, parts(1), ""), .ID = ChipID})
        Next
        Return list
    End Function

    Public Function GetNumberOfDevices(ByRef devcount As UInt32) As FT_STATUS
        devcount = Plugged().Count
        Return FT_STATUS.FT_OK
    End Function

    Public Function GetDeviceList(devicelist As FT_DEVICE_INFO_NODE()) As FT_STATUS
        Dim list = Plugged()
        For i = 0 To Math.Min(list.Count, devicelist.Length) - 1
            devicelist(i) = list(i)
        Next
        Return FT_STATUS.FT_OK
    End Function

    Public Function OpenBySerialNumber(serialnumber As String) As FT_STATUS
        If Not Plugged().Exists(Function(d) d.SerialNumber = serialnumber) Then Return FT_STATUS.FT_DEVICE_NOT_FOUND
        SyncLock Boards
            If Not Boards.TryGetValue(serialnumber, opened) Then
                opened = New Board()
                Boards.Add(serialnumber, opened)
            End If
        End SyncLock
        Return FT_STATUS.FT_OK
    End Function

    Public Function Close() As FT_STATUS
        opened = Nothing
        Return FT_STATUS.FT_OK
    End Function

    Private Function Status() As FT_STATUS
        Return If(opened Is Nothing, FT_STATUS.FT_DEVICE_NOT_OPENED, FT_STATUS.FT_OK)
    End Function

    Public Function ResetDevice() As FT_STATUS
        Return Status()
    End Function

    Public Function SetBitMode(Mask As Byte, BitMode As Byte) As FT_STATUS
        Return Status()
    End Function

    Public Function SetFlowControl(FlowControl As UInt16, Xon As Byte, Xoff As Byte) As FT_STATUS
        Return Status()
    End Function

    Public Function SetTimeouts(ReadTimeout As UInt32, WriteTimeout As UInt32) As FT_STATUS
        Return Status()
    End Function

    Public Function Purge(purgemask As FT_PURGE) As FT_STATUS
        If opened IsNot Nothing AndAlso (purgemask And FT_PURGE.FT_PURGE_RX) <> 0 Then opened.Ready = {}
        Return Status()
    End Function

    Public Function Write(dataBuffer As Byte(), numBytesToWrite As Integer, ByRef numBytesWritten As UInt32) As FT_STATUS
        numBytesWritten = 0
        If opened Is Nothing Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
        Dim b = opened
        For k = 0 To numBytesToWrite - 1
            If b.WriteBytesLeft > 0 Then
                b.Word(b.WordFill) = dataBuffer(k)
                b.WordFill += 1
                b.WriteBytesLeft -= 1
                If b.WordFill = 4 Then
                    b.Memory(b.Address) = BitConverter.ToUInt32(b.Word, 0)
                    b.Address += 1UI
                    b.WordFill = 0
                End If
            Else
                b.Header.Add(dataBuffer(k))
                If b.Header.Count = 11 Then Command(b)
            End If
        Next
        numBytesWritten = numBytesToWrite
        Return FT_STATUS.FT_OK
    End Function

    Private Shared Sub Command(b As Board)
        Dim h = b.Header.ToArray()
        b.Header.Clear()
        b.Address = (CUInt(h(4)) << 24) Or (CUInt(h(5)) << 16) Or (CUInt(h(6)) << 8) Or h(7)
        Dim words = ((CInt(h(8)) << 16) Or (CInt(h(9)) << 8) Or h(10)) + 1
        If h(3) = &HF0 Then
            b.WriteBytesLeft = 4L * words
            b.WordFill = 0
        ElseIf h(3) = &HF1 Then
            Dim ready(4 * words - 1) As Byte
            For w = 0 To words - 1
                Dim value As UInt32 = 0
                b.Memory.TryGetValue(b.Address + CUInt(w), value)
                BitConverter.GetBytes(value).CopyTo(ready, 4 * w)
            Next
            b.Ready = ready
            b.ReadyPos = 0
        End If
    End Sub

    Public Function Read(dataBuffer As Byte(), numBytesToRead As UInt32, ByRef numBytesRead As UInt32) As FT_STATUS
        numBytesRead = 0
        If opened Is Nothing Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
        Dim b = opened
        numBytesRead = Math.Min(numBytesToRead, b.Ready.Length - b.ReadyPos)
        Array.Copy(b.Ready, b.ReadyPos, dataBuffer, 0, numBytesRead)
        b.ReadyPos += numBytesRead
        Return FT_STATUS.FT_OK
    End Function
End Class

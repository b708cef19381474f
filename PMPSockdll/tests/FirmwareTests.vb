' Firmware upload: STATUS_Upload_FW from an Intel HEX file, and the chunk calls.
Public Class FirmwareTests
    Inherits WithBoard

    <Fact>
    Public Sub UploadsHexFileElevenLinesAFrame()
        Dim lines As New List(Of String)
        For i = 0 To 12
            ' Each record has 16 data bytes at address i*16 with type 0, and the data bytes run i
            ' to i+15.
            Dim record = {CByte(16), CByte(i >> 4), CByte((i * 16) And &HFF), CByte(0)}.Concat(Enumerable.Range(i, 16).Select(Function(b) CByte(b))).ToList()
            ' The checksum is the two's complement of the byte sum modulo 256: for i = 0 the sum
            ' is 16 + 120 = 136, so the checksum is 120.
            record.Add(CByte((256 - record.Sum(Function(b) CInt(b)) Mod 256) Mod 256))
            lines.Add(":" & Convert.ToHexString(record.ToArray()))
        Next
        ' This is the end-of-file record.
        lines.Add(":00000001FF")
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(file, lines)
        ' There are 13 data lines plus the end record, 14 lines in all; the last frame of 11 lines
        ' is padded with 8 more copies of the end record, giving 22 lines.
        Dim expected = lines.Concat(Enumerable.Repeat(lines.Last(), 8)).SelectMany(Function(l) Convert.FromHexString(l.Substring(1)))
        OpenManagement()
        Assert.True(pmp.STATUS_Erase_Flash())
        Assert.True(pmp.STATUS_Upload_FW(file))
        Assert.Equal(expected, board.Firmware)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub SendsChunkWhole()
        Dim chunk = Enumerable.Range(0, 200).Select(Function(b) CByte(b)).ToArray()
        OpenManagement()
        pmp.STATUS_Start_FW_Upload()
        ' Clone passes a copy, so chunk keeps its original bytes for the comparison.
        pmp.STATUS_Send_FW_Chunk(chunk.Clone(), 200, 0)
        pmp.STATUS_Stop_FW_Upload()
        Assert.Equal(chunk, board.Firmware)
    End Sub
End Class

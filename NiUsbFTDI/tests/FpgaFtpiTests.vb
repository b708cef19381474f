' Every job of NiUsbFTDI.FPGA_FTPI through the FTD2XX_NET stand-in, with two boards plugged in.
Public Class FpgaFtpiTests
    Private ReadOnly fpga As Global.NiUsbFTDI.NiUsbFTDI.FPGA_FTPI

    Public Sub New()
        ' The test FTDI layer reads this variable on each listing and open, so setting it before
        ' the NiUsbFTDI is built makes every call in this class see serials NI0001 and NI0002.
        Environment.SetEnvironmentVariable("FTD2XX_STANDIN_BOARDS", "NI0001=FPGA board A;NI0002=FPGA board B")
        fpga = New Global.NiUsbFTDI.NiUsbFTDI().FPGA
    End Sub

    <Fact>
    Public Sub ListsPluggedBoards()
        Dim ddl() As Global.NiUsbFTDI.NiUsbFTDI.FPGA_FTPI.FTDIDevices = Nothing
        fpga.ListFTDIDevices(ddl)
        ' Two boards give three entries, because the list always carries one more than the plugged
        ' count.
        Assert.Equal(3, ddl.Length)
        Assert.Equal({"FPGA board A", "NI0001", "FPGA board B", "NI0002"}, {ddl(0).Description, ddl(0).SN, ddl(1).Description, ddl(1).SN})
        ' Every device reports the same chip ID, which ListFTDIDevices copies into id.
        Assert.Equal(&H4036014, ddl(1).id)
    End Sub

    <Fact>
    Public Sub OpensPluggedBoardOnly()
        Assert.Equal(0, fpga.OpenConnection("NI0001"))
        fpga.CloseConnection()
        ' An unplugged serial gives -1 instead of 0.
        Assert.Equal(-1, fpga.OpenConnection("NI0009"))
    End Sub

    <Fact>
    Public Sub TestConnectionProbesScratchAndFlashWords()
        ' Board memory is kept per serial for the whole process, and only this test uses NI0002,
        ' so the first probe sees untouched memory and gives 0.
        Assert.Equal(0, fpga.TEstConnection("NI0002"))
        fpga.OpenConnection("NI0002")
        fpga.WriteReg(&HABBA1983UI, &HFFFE00FFUL)
        fpga.CloseConnection()
        ' With this word at this address the probe answers 1, and -1 for a serial that is not
        ' plugged.
        Assert.Equal(1, fpga.TEstConnection("NI0002"))
        Assert.Equal(-1, fpga.TEstConnection("NI0009"))
    End Sub

    <Fact>
    Public Sub WritesAndReadsRegistersAndFloats()
        fpga.OpenConnection("NI0001")
        fpga.WriteReg(&HDEADBEEFUI, &H10UL)
        Assert.Equal(&HDEADBEEFUI, fpga.ReadReg(&H10UL))
        fpga.WriteFReg(1.0F, &H11UL)
        ' 1.0 is stored as its IEEE 754 bits, 0x3F800000.
        Assert.Equal(&H3F800000UI, fpga.ReadReg(&H11UL))
        fpga.WriteF({-2.5F, 1.0F}, &H12UL)
        Dim words(1) As UInt32
        fpga.ReadFromFPGA(words, &H12UL, 2)
        ' WriteF puts consecutive floats at consecutive addresses: -2.5 at 0x12 is 0xC0200000, and
        ' 1.0 at 0x13 is 0x3F800000.
        Assert.Equal({&HC0200000UI, &H3F800000UI}, words)
        ' An address one past the 32-bit range throws OverflowException for writes and reads
        ' alike.
        Assert.Throws(Of OverflowException)(Sub() fpga.WriteReg(1UI, &H100000000UL))
        Assert.Throws(Of OverflowException)(Function() fpga.ReadReg(&H100000000UL))
    End Sub

    <Fact>
    Public Sub WritesAndReadsBlocks()
        fpga.OpenConnection("NI0001")
        Dim n = 2 * 65536 + 100
        Dim block(n - 1), back(n - 1) As UInt32
        For i = 0 To n - 1
            ' 2654435761 is 0x9E3779B1, an odd multiplier, so the low 32 bits differ for every i;
            ' a word landing at the wrong address therefore shows up in the comparison.
            block(i) = CUInt((i * 2654435761L) And &HFFFFFFFFL)
        Next
        fpga.WriteToFPGA(block, &H100000UL, n)
        fpga.ReadFromFPGA(back, &H100000UL, n)
        Assert.Equal(block, back)
        Dim small = {1UI, 2UI, 3UI}, smallBack(2) As UInt32
        fpga.SmallWriteToFPGA(small, &H200UL, 3)
        fpga.ReadFromFPGA(smallBack, &H200UL, 3)
        Assert.Equal(small, smallBack)
        ' A count of 0 throws OverflowException instead of writing nothing.
        Assert.Throws(Of OverflowException)(Sub() fpga.SmallWriteToFPGA(small, &H200UL, 0))
    End Sub

    <Fact>
    Public Sub SimulationAndInhibitKeepTheBoardUntouched()
        fpga.OpenConnection("NI0001")
        fpga.WriteReg(7UI, &H40UL)
        fpga.SimulationModeSet(True)
        ' In simulation mode ReadReg yields Nothing, and the write of 8 does not reach the board.
        Assert.Null(fpga.ReadReg(&H40UL))
        fpga.WriteReg(8UI, &H40UL)
        fpga.SimulationModeSet(False)
        fpga.INIBITcOMUNICATION(True)
        ' With communication inhibited ReadReg gives 0, and the write of 9 is dropped.
        Assert.Equal(0, fpga.ReadReg(&H40UL))
        fpga.WriteReg(9UI, &H40UL)
        fpga.INIBITcOMUNICATION(False)
        ' Reading back 7 proves that neither the simulated write nor the inhibited write touched
        ' the board's memory.
        Assert.Equal(7UI, fpga.ReadReg(&H40UL))
    End Sub
End Class

' Lists the FTDI devices, opens the first, writes and reads back a register and a float.
Module Program
    Sub Main()
        Dim ni As New Global.NiUsbFTDI.NiUsbFTDI()
        Dim devices() As Global.NiUsbFTDI.NiUsbFTDI.FPGA_FTPI.FTDIDevices = Nothing
        ni.FPGA.ListFTDIDevices(devices)
        ' ListFTDIDevices fills one entry more than there are devices (the tests see three entries
        ' for two boards), so the loop stops one short of the end.
        For i = 0 To devices.Length - 2
            Console.WriteLine($"device {i}: {devices(i).SN} ""{devices(i).Description}"" id 0x{devices(i).id:X8}")
        Next
        ' For the same reason, fewer than two entries means nothing is plugged in; OpenConnection
        ' gives 0 on success and -1 for an unknown serial.
        If devices.Length < 2 OrElse ni.FPGA.OpenConnection(devices(0).SN) <> 0 Then
            Console.WriteLine("no device could be opened")
            Return
        End If
        ni.FPGA.WriteReg(&H12345678UI, &H10UL)
        Console.WriteLine($"register 0x10 reads 0x{ni.FPGA.ReadReg(&H10UL):X8}")
        ni.FPGA.WriteFReg(3.25F, &H11UL)
        Dim bits As UInt32 = ni.FPGA.ReadReg(&H11UL)
        ' WriteFReg stores the float's IEEE 754 bits, so UInt32BitsToSingle turns the raw register
        ' back into 3.25.
        Console.WriteLine($"register 0x11 reads 0x{bits:X8}, the float {BitConverter.UInt32BitsToSingle(bits)}")
        ni.FPGA.CloseConnection()
    End Sub
End Module

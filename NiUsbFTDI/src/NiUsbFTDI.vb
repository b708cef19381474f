''' <summary>
''' Moves 32-bit words between the host and an FPGA that sits behind an FTDI USB device, driven
''' through the FTD2XX_NET library. Every transfer first sends an 11-byte header: the bytes FF 00
''' AB, then F0 to write or F1 to read, a big-endian 32-bit address, and the word count minus one in
''' 24 bits. It then streams or collects 4 bytes per word in chunks of at most 65536 bytes. The
''' register and float helpers build small UInt32 arrays and pass them to WriteToFPGA or
''' ReadFromFPGA, which all use the single device instance that OpenConnection opens and configures.
''' Two independent flags, INIBITCOM and SimulationMode, make every transfer method return at once
''' without touching the device.
''' </summary>
Public Class NiUsbFTDI
    Public FPGA As New FPGA_FTPI
    ''' <summary>
    ''' TEstConnection probes address 0xFFFE00FF, which lies 0xFF above this base.
    ''' </summary>
    Public Const FLASHCONTROLLERBA As UInt32 = &HFFFE0000UI
    Public Class FPGA_FTPI
        ''' <summary>
        ''' OpenConnection and TEstConnection each replace this with a fresh instance, so transfers
        ''' always use whichever instance was assigned last.
        ''' </summary>
        Private myFtdiDevice As New FTD2XX_NET.FTDI
        ''' <summary>
        ''' Payload bytes per second of the last WriteToFPGA call, with the 11 header bytes
        ''' excluded; SmallWriteToFPGA leaves it unchanged.
        ''' </summary>
        Public LastWriteSpeed As Double
        Public LastReadSpeed As Double
        ''' <summary>
        ''' While set, every transfer method exits before touching the device, and ReadReg returns
        ''' 0; nothing in the class clears it except INIBITcOMUNICATION.
        ''' </summary>
        Private INIBITCOM As Boolean
        Private SimulationMode As Boolean 'does not execute nothing only returns immeditely
        Public Sub SimulationModeSet(ByVal ONOFF As Boolean)
            SimulationMode = ONOFF
        End Sub
        Public Sub INIBITcOMUNICATION(ByVal ONOFF As Boolean)
            INIBITCOM = ONOFF
        End Sub
        Public Sub WriteF(ByVal value() As Single, ByVal addr As UInt64)
            Dim FloatArray As UInt32() ' Need to store the data array to be flushed through the driver
            If INIBITCOM Then Exit Sub
            If SimulationMode Then Exit Sub
            ' The upper bound value.Length gives one spare element, and only value.Length words
            ' are sent; an empty array reaches the length-0 header case and throws.
            ReDim FloatArray(value.Length)

            For i As Integer = 0 To value.Length - 1
                Dim BytesOfNumber As Byte()
                BytesOfNumber = System.BitConverter.GetBytes(value(i))
                ' Rebuilds the IEEE bit pattern from the little-endian bytes GetBytes returns, for
                ' example 1.0 gives bytes 00 00 80 3F and so 0x3F800000. The sum is computed in
                ' Double, which holds every value up to 4294967295 exactly before the UInt32
                ' conversion.
                FloatArray(i) = BytesOfNumber(0) + BytesOfNumber(1) * 256.0 + BytesOfNumber(2) * 65536.0 + BytesOfNumber(3) * 16777216.0
            Next
            WriteToFPGA(FloatArray, addr, value.Length)
        End Sub
        Public Sub WriteReg(ByVal value As UInt32, ByVal addr As UInt64)
            If INIBITCOM Then Exit Sub
            If SimulationMode Then Exit Sub
            ' The array has two elements, but only element 0 is sent.
            Dim SendRegister(1) As UInt32
            SendRegister(0) = value
            WriteToFPGA(SendRegister, addr, 1)
        End Sub
        Public Function ReadReg(ByVal addr As UInt64)
            If INIBITCOM Then Return 0
            If SimulationMode Then Exit Function
            Dim ReceiveRegister(1) As UInt32
            ReadFromFPGA(ReceiveRegister, addr, 1)
            Return ReceiveRegister(0)
        End Function
        Public Sub WriteFReg(ByVal value As Single, ByVal addr As UInt64)
            If INIBITCOM Then Exit Sub
            If SimulationMode Then Exit Sub
            Dim BytesOfNumber As Byte()
            BytesOfNumber = System.BitConverter.GetBytes(value)
            Dim FloatArray(1) As UInt32 ' Need to store the data array to be flushed through the driver
            ' Same bit-pattern reconstruction as WriteF, so the FPGA receives the raw
            ' single-precision bits rather than a converted integer.
            FloatArray(0) = BytesOfNumber(0) + BytesOfNumber(1) * 256.0 + BytesOfNumber(2) * 65536.0 + BytesOfNumber(3) * 16777216.0
            WriteToFPGA(FloatArray, addr, 1)
        End Sub
        Public Sub WriteToFPGA(ByRef d() As UInt32, ByVal addr As UInt64, ByVal length As Int32)
            If INIBITCOM Then Exit Sub
            If SimulationMode Then Exit Sub
            Dim dd(65536) As Byte
            Try
                ' Discards anything still queued for transmission, so the header goes out first.
                myFtdiDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_TX)
                Dim command(200) As Byte, i As Int32 = 0, lenght2 As Int32, k, pag As Int32, [rem] As Int32
                Dim adr As UInt64, bytesWriten As UInt32
                lenght2 = length - 1
                adr = addr
                command(0) = &HFF
                command(1) = 0
                command(2) = &HAB 'write
                command(3) = &HF0
                ' Splits the address into four big-endian bytes, for example 0x12345678 gives 12
                ' 34 56 78. An address above 0xFFFFFFFF makes this byte exceed 255, and the Byte
                ' assignment throws OverflowException.
                command(4) = Math.Floor(adr / (&H1000000))
                adr = adr - Convert.ToUInt64(command(4)) * &H100 * &H100 * &H100  '(2 ^ 24)
                command(5) = Math.Floor(adr / (&H10000))
                adr = adr - Convert.ToUInt64(command(5)) * &H100 * &H100   '(2 ^ 16)
                command(6) = Math.Floor(adr / (&H100))
                adr = adr - Convert.ToUInt64(command(6)) * &H100  '(2 ^ 8)
                command(7) = adr
                ' The header carries length - 1 as a 24-bit big-endian count, so one call moves 1
                ' to 16777216 words. A length of 0 makes this byte -1, the Byte conversion throws,
                ' and the exception reaches the caller before anything is sent.
                command(8) = Math.Floor(lenght2 / (&H10000))  '(2 ^ 16)
                lenght2 = lenght2 - command(8) * 65536
                command(9) = Math.Floor(lenght2 / &H100)
                lenght2 = lenght2 - command(9) * 256
                command(10) = lenght2
                i = 0 'forget header
                Dim T1 As DateTime = DateTime.Now()
                ' Rebuilds the payload size in bytes from the header bytes, so it equals 4 ×
                ' length; for length 100000 it is 400000.
                Dim Wlen As UInt32 = 4 * ((Val(command(8)) << 16) + (Val(command(9)) << 8) + (Val(command(10) + 1)))
                myFtdiDevice.Write(command, 11, bytesWriten)

                ' Payloads up to 65536 bytes (16384 words) fit dd in one write. Larger ones are
                ' cut into 65536-byte chunks plus a final remainder.
                If (Wlen > 65536) Then
                    If (command(8) > 0) Then 'add pages
                        ' Each unit of the high count byte stands for 65536 words, which is 262144
                        ' bytes and so exactly four full chunks.
                        For k = 0 To command(8) - 1
                            Buffer.BlockCopy(d, i, dd, 0, 65536)
                            myFtdiDevice.Write(dd, 65536, bytesWriten)
                            ' i is a byte offset into d and advances by the bytes the driver
                            ' reports as written, so a short write shifts the next source offset
                            ' instead of resending.
                            i = i + bytesWriten
                            Buffer.BlockCopy(d, i, dd, 0, 65536)
                            myFtdiDevice.Write(dd, 65536, bytesWriten)
                            i = i + bytesWriten
                            Buffer.BlockCopy(d, i, dd, 0, 65536)
                            myFtdiDevice.Write(dd, 65536, bytesWriten)
                            i = i + bytesWriten
                            Buffer.BlockCopy(d, i, dd, 0, 65536)
                            myFtdiDevice.Write(dd, 65536, bytesWriten)
                            i = i + bytesWriten
                        Next
                    End If
                    ' Bytes still owed by the low 16 bits of the count. For length 100000, the
                    ' count bytes are 01 86 9F, so rem = (159 + 1 + 134 × 256) × 4 = 137856. That
                    ' is split into pag = 2 full chunks plus 6784 bytes, which gives 262144 +
                    ' 131072 + 6784 = 400000 in total.
                    [rem] = (command(10) + 1 + command(9) * 256) * 4
                    pag = [rem] \ 65536
                    [rem] = [rem] - pag * 65536
                    For k = 0 To pag - 1
                        Buffer.BlockCopy(d, i, dd, 0, 65536)
                        myFtdiDevice.Write(dd, 65536, bytesWriten)
                        i = i + bytesWriten
                    Next
                    ' now the remaining bytes
                    Buffer.BlockCopy(d, i, dd, 0, [rem])
                    myFtdiDevice.Write(dd, [rem], bytesWriten)
                    i = i + bytesWriten
                Else
                    Buffer.BlockCopy(d, i, dd, 0, Wlen)
                    myFtdiDevice.Write(dd, Wlen, bytesWriten)
                    i = i + bytesWriten
                End If
                Dim t2 As TimeSpan = DateTime.Now() - T1
                ' If the clock shows no elapsed time, the Double division yields Infinity, or NaN
                ' when nothing was written.
                LastWriteSpeed = i / t2.TotalSeconds
            Catch ex As Exception
                ' Rethrows unchanged, leaving the device open and in whatever state the partial
                ' transfer left it.
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Same header as WriteToFPGA but one single write with no paging and no speed record. A
        ''' payload above 65537 bytes does not fit dd and throws to the caller.
        ''' </summary>
        Public Sub SmallWriteToFPGA(ByRef d() As UInt32, ByVal addr As UInt64, ByVal length As Int32)
            If INIBITCOM Then Exit Sub
            If SimulationMode Then Exit Sub
            Dim dd(65536) As Byte
            Try
                myFtdiDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_TX)
                Dim command(200) As Byte, i As Int32 = 0, lenght2 As Int32
                Dim adr As UInt64, bytesWriten As UInt32
                lenght2 = length - 1
                adr = addr
                command(0) = &HFF
                command(1) = 0
                command(2) = &HAB 'write
                command(3) = &HF0
                command(4) = Math.Floor(adr / (&H1000000))
                adr = adr - Convert.ToUInt64(command(4)) * &H100 * &H100 * &H100  '(2 ^ 24)
                command(5) = Math.Floor(adr / (&H10000))
                adr = adr - Convert.ToUInt64(command(5)) * &H100 * &H100   '(2 ^ 16)
                command(6) = Math.Floor(adr / (&H100))
                adr = adr - Convert.ToUInt64(command(6)) * &H100  '(2 ^ 8)
                command(7) = adr
                command(8) = Math.Floor(lenght2 / (&H10000))  '(2 ^ 16)
                lenght2 = lenght2 - command(8) * 65536
                command(9) = Math.Floor(lenght2 / &H100)
                lenght2 = lenght2 - command(9) * 256
                command(10) = lenght2
                i = 0 'forget header
                ' Header and size are built exactly as in WriteToFPGA.
                Dim Wlen As UInt32 = 4 * ((Val(command(8)) << 16) + (Val(command(9)) << 8) + (Val(command(10) + 1)))
                myFtdiDevice.Write(command, 11, bytesWriten)
                Buffer.BlockCopy(d, i, dd, 0, Wlen)
                myFtdiDevice.Write(dd, Wlen, bytesWriten)
                i = i + bytesWriten
            Catch ex As Exception
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' One entry per attached FTDI device, filled by ListFTDIDevices from the driver's device
        ''' info nodes.
        ''' </summary>
        Public Structure FTDIDevices
            Dim Description As String
            Dim id As Integer
            Dim SN As String
        End Structure
        Public Function OpenConnection(ByVal sn As String)
            Dim devCount As Int32 = 0  ' Integer to store the number of ft2232H devices
            Dim ftStatus As FTD2XX_NET.FTDI.FT_STATUS = FTD2XX_NET.FTDI.FT_STATUS.FT_OK
            ' Opening by serial number on a fresh instance means any instance held before is
            ' simply dropped without being closed here.
            myFtdiDevice = New FTD2XX_NET.FTDI       ' Setup a new instance of ftdi class
            ftStatus = myFtdiDevice.GetNumberOfDevices(devCount)
            ftStatus = myFtdiDevice.OpenBySerialNumber(sn)
            If ftStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Return -1
            End If

            ftStatus = myFtdiDevice.ResetDevice()
            ' Mask 0xFF with mode 0x40 selects the driver's synchronous FIFO bit mode. A failure
            ' here or in flow-control setup closes the device and returns -2 or -3; an open
            ' failure returns -1 and success returns 0.
            ftStatus = myFtdiDevice.SetBitMode(&HFF, &H40)
            If ftStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                myFtdiDevice.Close()
                Return -2
            End If

            ' 0x100 is the driver's RTS/CTS flow-control value.
            ftStatus = myFtdiDevice.SetFlowControl(&H100, 0, 0)
            If ftStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                myFtdiDevice.Close()
                Return -3
            End If
            ' 4-second timeouts bound how long each Read or Write call in the transfer methods can
            ' block; the status of this call and the purges is not checked.
            ftStatus = myFtdiDevice.SetTimeouts(4000, 4000)

            ftStatus = myFtdiDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_TX)
            ftStatus = myFtdiDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_RX)
            ' A dummy one-word read primes the link. It is a no-op while either flag is set.
            ReadReg(0) 'in this way is possible to communicate with FPGA imediately
            Return 0
        End Function
        ''' <summary>
        ''' Uses its own driver instance, so the open connection is untouched. ddl is resized to
        ''' numDevices + 1 entries, and the final entry keeps default values.
        ''' </summary>
        Public Function ListFTDIDevices(ByRef ddl As FTDIDevices()) 'listed by their descriptoin

            Dim FTDI As New FTD2XX_NET.FTDI
            Dim numDevices, i
            FTDI.GetNumberOfDevices(numDevices)
            Dim devicelist(numDevices) As FTD2XX_NET.FTDI.FT_DEVICE_INFO_NODE
            ReDim ddl(numDevices)
            FTDI.GetDeviceList(devicelist)

            For i = 0 To numDevices - 1
                ddl(i).Description = devicelist(i).Description
                ddl(i).SN = devicelist(i).SerialNumber
                ddl(i).id = devicelist(i).ID
            Next

        End Function
        ''' <summary>
        ''' Opens, probes and always closes the device, except when opening fails with -1, so
        ''' OpenConnection is still needed before transfers. It returns 1 when the flash-address
        ''' register reads back the expected signature; otherwise it writes 1 to two registers and
        ''' returns 0 if both read back nonzero, -2 if the first reads back 0, and -3 if the second
        ''' does.
        ''' </summary>
        Public Function TEstConnection(ByVal sn As String)
            Dim ftStatus As FTD2XX_NET.FTDI.FT_STATUS = FTD2XX_NET.FTDI.FT_STATUS.FT_OK
            myFtdiDevice = New FTD2XX_NET.FTDI       ' Setup a new instance of ftdi class

            ftStatus = myFtdiDevice.OpenBySerialNumber(sn)
            If ftStatus <> FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
                Return -1
            End If
            myFtdiDevice.ResetDevice()
            myFtdiDevice.SetBitMode(&HFF, &H40)
            myFtdiDevice.SetFlowControl(&H100, 0, 0)
            ' With 200 ms timeouts, a silent device makes ReadFromFPGA copy nothing, so the
            ' readback stays 0 and the result is -2.
            myFtdiDevice.SetTimeouts(200, 200)

            myFtdiDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_TX)
            myFtdiDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_RX)
            If (ReadReg(&HFFFE00FFUL) <> &HABBA1983L) Then 'test with the flash address
                WriteReg(1, &HA00000ADUL)
                Dim dat1 As UInt32
                dat1 = ReadReg(&HA00000ADUL)
                If (dat1 <> 0) Then
                    WriteReg(1, &HA00000AEUL)
                    Dim dat2 As UInt32
                    dat2 = ReadReg(&HA00000AEUL)
                    If (dat2 <> 0) Then
                        myFtdiDevice.Close()
                        Return 0
                    Else
                        myFtdiDevice.Close()
                        Return -3
                    End If
                Else
                    myFtdiDevice.Close()
                    Return -2
                End If
            Else
                myFtdiDevice.Close()
                Return 1
            End If
        End Function
        Public Sub CloseConnection() 'To close connections
            ' Closes only the instance currently held in myFtdiDevice.
            myFtdiDevice.Close()
        End Sub
        ''' <summary>
        ''' d must have room for 4 × length bytes, or the Buffer.BlockCopy call throws.
        ''' </summary>
        Public Sub ReadFromFPGA(ByRef d() As UInt32, ByVal addr As UInt64, ByVal length As Int32)
            If INIBITCOM Then Exit Sub
            If SimulationMode Then Exit Sub
            Dim adr As UInt64, length2 As Int32, ex As Int32
            Dim i2 As Int32, i As UInt32, wlength As Double
            Dim Numbytes2 As UInt32
            adr = addr
            length2 = length - 1
            Dim command(200) As Byte, dd(65536) As Byte
            Try
                command(0) = &HFF
                command(1) = 0
                command(2) = &HAB
                command(3) = &HF1
                command(4) = Math.Floor(adr / (&H1000000))
                adr = adr - Convert.ToUInt64(command(4)) * &H100 * &H100 * &H100  '(2 ^ 24)
                command(5) = Math.Floor(adr / (&H10000))
                adr = adr - Convert.ToUInt64(command(5)) * &H100 * &H100   '(2 ^ 16)
                command(6) = Math.Floor(adr / (&H100))
                adr = adr - Convert.ToUInt64(command(6)) * &H100  '(2 ^ 8)
                command(7) = adr
                command(8) = Math.Floor(length2 / (&H10000))  '(2 ^ 16)
                length2 = length2 - command(8) * 65536
                command(9) = Math.Floor(length2 / &H100)
                length2 = length2 - command(9) * 256
                command(10) = length2
                ex = 0
                i2 = 0

                ' Purging receive before sending keeps stale bytes from an earlier exchange out of
                ' d.
                myFtdiDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_RX)
                myFtdiDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_TX)
                Dim T1 As DateTime = DateTime.Now()
                myFtdiDevice.Write(command, 11, i)
                ' Payload size in bytes, chunked with the same rules and arithmetic as
                ' WriteToFPGA.
                wlength = 4 * ((Val(command(8)) << 16) + (Val(command(9)) << 8) + Val(command(10) + 1))
                If wlength > &H10000 Then
                    If (command(8) > 0) Then 'add pages
                        For x As Integer = 0 To command(8) - 1
                            ' Each read copies only the bytes actually received. A
                            ' timeout-shortened read packs the next chunk right after it, so a
                            ' shortfall appears as missing words at the end of d rather than gaps,
                            ' and there is no retry.
                            myFtdiDevice.Read(dd, 65536, Numbytes2)
                            ex = Numbytes2
                            Buffer.BlockCopy(dd, 0, d, i2, ex)
                            i2 += ex
                            myFtdiDevice.Read(dd, 65536, Numbytes2)
                            ex = Numbytes2
                            Buffer.BlockCopy(dd, 0, d, i2, ex)
                            i2 += ex
                            myFtdiDevice.Read(dd, 65536, Numbytes2)
                            ex = Numbytes2
                            Buffer.BlockCopy(dd, 0, d, i2, ex)
                            i2 += ex
                            myFtdiDevice.Read(dd, 65536, Numbytes2)
                            ex = Numbytes2
                            Buffer.BlockCopy(dd, 0, d, i2, ex)
                            i2 += ex
                        Next
                    End If
                    Dim [rem], pag As Int32
                    [rem] = (command(10) + 1 + command(9) * 256) * 4
                    pag = [rem] \ 65536
                    [rem] = [rem] - pag * 65536
                    For x As Integer = 0 To pag - 1
                        myFtdiDevice.Read(dd, 65536, Numbytes2)
                        ex = Numbytes2
                        Buffer.BlockCopy(dd, 0, d, i2, ex)
                        i2 += ex
                    Next
                    myFtdiDevice.Read(dd, [rem], Numbytes2)
                    ex = Numbytes2
                    Buffer.BlockCopy(dd, 0, d, i2, ex)
                    i2 += ex
                Else
                    myFtdiDevice.Read(dd, wlength, Numbytes2)
                    ex = Numbytes2
                    Buffer.BlockCopy(dd, 0, d, i2, ex)
                    i2 += ex
                End If

                Dim t2 As TimeSpan = DateTime.Now() - T1
                ' Counts received payload bytes only, so a short read lowers the recorded speed.
                LastReadSpeed = i2 / t2.TotalSeconds
            Catch exc As Exception
                Throw
            End Try
        End Sub
    End Class


End Class

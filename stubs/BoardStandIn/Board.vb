' Stand-in for the Ethernet FPGA board (a PIC32 with a bootloader, and an FPGA) that Sock_PMP talks
' to. One Board plays one board on this machine: the FPGA's memory over TCP, the management protocol
' over UDP with its firmware and 4096-byte configuration table, and discovery and reset on UDP port
' 30303. Written from what Sock_PMP sends and reads; it shares no code with it.
Public Class Board
    Implements IDisposable

    Private Const GET_VERSION As Byte = &H1, ERASE_FLASH As Byte = &H2, UPLOAD_FW As Byte = &H3
    Private Const RUN_APPLICATION As Byte = &H5, ERASE_CONFIG As Byte = &H10, WRITE_CONFIG As Byte = &H11
    Private Const READ_CONFIG As Byte = &H12, CHANGE_USER_IP As Byte = &H30
    Private Const STROBE_POWER_SUPPLY As Byte = &H55, REBOOT_BOARD As Byte = &HFF
    Private Shared ReadOnly HwCode As Byte() = {&HF1, &HCA, &HB, &HAD}
    Private Shared ReadOnly ApplicationVersion As Byte() = {2, 1}
    Private Shared ReadOnly BootloaderVersion As Byte() = {1, 3}

    Public ReadOnly Address As IPAddress
    Public ReadOnly Serial As Byte()
    Public ReadOnly Mac As Byte()
    Public ReadOnly TcpPort As Integer
    Public ReadOnly UdpPort As Integer
    Public ReadOnly Firmware As New List(Of Byte)
    Public ReadOnly Table(4095) As Byte
    Private ReadOnly memory As New Dictionary(Of UInteger, UInteger)
    Private ReadOnly listener As TcpListener
    Private ReadOnly management As Socket
    Private discovery As Socket
    Private inBootloader As Boolean

    Public Sub New(address As IPAddress, tcpPort As Integer, udpPort As Integer, serial As Byte(), mac As Byte())
        Me.Address = address
        Me.Serial = serial
        Me.Mac = mac
        Array.Fill(Table, CByte(&HFF))
        listener = New TcpListener(address, tcpPort)
        listener.Start()
        management = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        management.Bind(New IPEndPoint(address, udpPort))
        Me.TcpPort = CType(listener.LocalEndpoint, IPEndPoint).Port
        Me.UdpPort = CType(management.LocalEndPoint, IPEndPoint).Port
    End Sub

    ' Serves TCP and the management port, and with discovery also port 30303 on every address.
    Public Sub Start(discovery As Boolean)
        Run(AddressOf AcceptClients)
        Run(Sub() Serve(management, AddressOf Handle))
        If discovery Then
            Me.discovery = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Me.discovery.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            Me.discovery.Bind(New IPEndPoint(IPAddress.Any, 30303))
            Run(Sub() Serve(Me.discovery, AddressOf Answer))
        End If
    End Sub

    Private Shared Sub Run(work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Log(text As String)
        Console.WriteLine($"{Address}:{TcpPort}/{UdpPort} {text}")
    End Sub

    ' The FPGA loses its memory when its supply goes off, as on a restart.
    Private Sub ClearFpga()
        SyncLock memory
            memory.Clear()
        End SyncLock
    End Sub

    Private Sub Reboot()
        inBootloader = True
        ClearFpga()
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim client = listener.AcceptTcpClient()
                Run(Sub() ServeData(client))
            Loop
        Catch ex As SocketException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ' 12-byte header: FF 00 AB, F0 (write) or F1 (read), address (4 bytes), 00, length - 1 in words
    ' (3 bytes), all big-endian; the words themselves go little-endian.
    Private Sub ServeData(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim header(11) As Byte
            Try
                Do
                    stream.ReadExactly(header, 0, 12)
                    Dim addr = (CUInt(header(4)) << 24) Or (CUInt(header(5)) << 16) Or (CUInt(header(6)) << 8) Or header(7)
                    Dim words = ((CInt(header(9)) << 16) Or (CInt(header(10)) << 8) Or header(11)) + 1
                    Dim data(4 * words - 1) As Byte
                    If header(3) = &HF0 Then
                        stream.ReadExactly(data, 0, data.Length)
                        SyncLock memory
                            For w = 0 To words - 1
                                memory(addr + CUInt(w)) = BitConverter.ToUInt32(data, 4 * w)
                            Next
                        End SyncLock
                        Log($"write {words} words at 0x{addr:X8}")
                    ElseIf header(3) = &HF1 Then
                        SyncLock memory
                            For w = 0 To words - 1
                                Dim value As UInteger
                                memory.TryGetValue(addr + CUInt(w), value)
                                BitConverter.GetBytes(value).CopyTo(data, 4 * w)
                            Next
                        End SyncLock
                        stream.Write(data, 0, data.Length)
                        Log($"read {words} words at 0x{addr:X8}")
                    End If
                Loop
            Catch ex As IO.IOException
            Catch ex As ObjectDisposedException
            End Try
        End Using
    End Sub

    ' CRC-16 with polynomial 1021, starting from 0, over command and payload.
    Private Shared Function Crc16(bytes As List(Of Byte), count As Integer) As Integer
        Dim crc = 0
        For i = 0 To count - 1
            crc = crc Xor (CInt(bytes(i)) << 8)
            For bit = 1 To 8
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Return crc
    End Function

    ' Frame: 01, command, payload, CRC low, CRC high, 04; each 01, 04 or 10 in between goes as 10 and
    ' the byte.
    Private Shared Function Frame(command As Byte, payload As IEnumerable(Of Byte)) As Byte()
        Dim body As New List(Of Byte) From {command}
        body.AddRange(payload)
        Dim crc = Crc16(body, body.Count)
        body.Add(CByte(crc And &HFF))
        body.Add(CByte(crc >> 8))
        Dim framed As New List(Of Byte) From {1}
        For Each b In body
            If b = 1 OrElse b = 4 OrElse b = &H10 Then framed.Add(&H10)
            framed.Add(b)
        Next
        framed.Add(4)
        Return framed.ToArray()
    End Function

    ' Command and payload of a frame whose CRC is right, else Nothing.
    Private Shared Function Unframe(frame As Byte()) As List(Of Byte)
        If frame.Length < 5 OrElse frame(0) <> 1 Then Return Nothing
        Dim body As New List(Of Byte)
        Dim i = 1
        Do While i < frame.Length AndAlso frame(i) <> 4
            If frame(i) = &H10 AndAlso i + 1 < frame.Length Then i += 1
            body.Add(frame(i))
            i += 1
        Loop
        If body.Count < 3 Then Return Nothing
        Dim n = body.Count - 2
        Dim crc = Crc16(body, n)
        If body(n) <> (crc And &HFF) OrElse body(n + 1) <> (crc >> 8) Then Return Nothing
        Return body.GetRange(0, n)
    End Function

    ' Hands each datagram that arrives on the socket to handle, until the socket is closed.
    Private Shared Sub Serve(socket As Socket, handle As Action(Of Byte(), IPEndPoint))
        Dim buffer(65535) As Byte
        Do
            Try
                Dim sender As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Dim length = socket.ReceiveFrom(buffer, sender)
                handle(buffer.Take(length).ToArray(), CType(sender, IPEndPoint))
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
                Return
            End Try
        Loop
    End Sub

    Private Sub Handle(datagram As Byte(), sender As IPEndPoint)
        Dim body = Unframe(datagram)
        If body Is Nothing Then Return
        Dim command = body(0)
        Dim payload = body.GetRange(1, body.Count - 1)
        Dim answer = True
        Select Case command
            Case GET_VERSION
                Dim version = If(inBootloader, New Byte() {&HB0, &HFC, 0, 0}.Concat(BootloaderVersion), HwCode.Concat(ApplicationVersion))
                management.SendTo(Frame(command, version), sender)
                answer = False
            Case ERASE_FLASH
                Firmware.Clear()
            Case UPLOAD_FW
                Firmware.AddRange(payload)
                Log($"firmware holds {Firmware.Count} bytes")
            Case RUN_APPLICATION
                inBootloader = False
                answer = False
            Case REBOOT_BOARD
                Reboot()
                answer = False
            Case STROBE_POWER_SUPPLY
                ClearFpga()
                answer = False
            Case ERASE_CONFIG
                Array.Fill(Table, CByte(&HFF))
            Case WRITE_CONFIG
                payload.CopyTo(3, Table, (CInt(payload(1)) << 8) Or payload(2), payload(0))
            Case READ_CONFIG
                For offset = 0 To Table.Length - 1 Step 128
                    Dim block As New List(Of Byte) From {&H80, CByte(offset >> 8), CByte(offset And &HFF)}
                    block.AddRange(Table.Skip(offset).Take(128))
                    management.SendTo(Frame(command, block), sender)
                Next
                answer = False
            Case CHANGE_USER_IP
                payload.CopyTo(0, Table, 0, 16)
            Case Else
                answer = False
        End Select
        If answer Then management.SendTo(Frame(command, {}), sender)
        Log($"command 0x{command:X2} with {payload.Count} payload bytes")
    End Sub

    ' Answers "Who is there?" with MAC, IP, HW code, version, ports and serial number, and restarts on
    ' a reset command that carries its own serial number.
    Private Sub Answer(request As Byte(), sender As IPEndPoint)
        Dim message = Text.Encoding.ASCII.GetString(request)
        If message = "Northwind Equipment Discovery Tool. Who is there?" Then
            Dim reply(43) As Byte
            Mac.CopyTo(reply, 1)
            Address.GetAddressBytes().CopyTo(reply, 10)
            HwCode.CopyTo(reply, 17)
            Dim version = If(inBootloader, BootloaderVersion, ApplicationVersion)
            version.CopyTo(reply, 21)
            reply(26) = CByte(UdpPort >> 8) : reply(27) = CByte(UdpPort And &HFF)
            reply(31) = CByte(TcpPort >> 8) : reply(32) = CByte(TcpPort And &HFF)
            Serial.CopyTo(reply, 36)
            discovery.SendTo(reply, sender)
            Log("answered discovery")
        ElseIf message.StartsWith("Northwind Equipment Reset Command") AndAlso request.Length >= 41 AndAlso
                request.Skip(33).Take(8).SequenceEqual(Serial) Then
            Reboot()
            Log("reset")
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
        management.Close()
        discovery?.Close()
    End Sub
End Class

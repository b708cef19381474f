Imports System.Net
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Text

Public Class Sock_PMP

    ''' <summary>
    ''' Describes one board found by Scan_NI_products. The byte arrays are Nothing until initialize
    ''' allocates them, so each entry must be initialized before its fields are written.
    ''' </summary>
    Public Structure Device_data
        Public ConnectionMode As Byte
        Public HW_code() As Byte

        Public pic_version_high As Byte
        Public pic_version_low As Byte
        Public serial_number() As Byte
        Public ip_address() As Byte
        Public mac_address() As Byte
        Public UDP_port As UInt16
        Public TCP_port As UInt16
        Public USBid As UInt32
        Public USBDescription As String
        Public SerialNumber As String
        Public Status As UInt32
        Public IPAddress As String
        Public ManualEntered As Boolean
        ''' <summary>
        ''' ReDim takes upper bounds, so the arrays get 5, 5, 9 and 7 elements. Scan_NI_products
        ''' fills the first 4, 4, 8 and 6 of them.
        ''' </summary>
        Public Sub initialize()
            ManualEntered = False
            ReDim HW_code(4)
            ReDim ip_address(4)
            ReDim serial_number(8)
            ReDim mac_address(6)

        End Sub

    End Structure

    ''' <summary>
    ''' Result of Scan_NI_products. number counts the filled entries at the front of devices, and
    ''' only those entries hold data.
    ''' </summary>
    Public Structure NI_devices
        Public number As UInt32
        Public devices() As Device_data
        Public Sub initialize()
            ' Upper bound 10000 gives 10001 slots. number starts at 0 and goes up by one after
            ' each recorded reply.
            ReDim devices(10000)
            number = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Command codes that STATUS_Create_TX_buf places after the frame header. The board answers
    ''' with the same code, which several STATUS_ methods compare after STATUS_Parse_RX_buf.
    ''' </summary>
    Public Const GET_VERSION As Byte = &H1

    Public Const ERASE_FLASH As Byte = &H2
    Public Const UPLOAD_FW As Byte = &H3
    Public Const READ_CRC As Byte = &H4

    Public Const RUN_APPLICATION As Byte = &H5
    Public Const ERASE_CONFIG As Byte = &H10
    Public Const WRITE_CONFIG As Byte = &H11
    Public Const READ_CONFIG As Byte = &H12
    Public Const CHANGE_USER_IP As Byte = &H30
    Public Const STROBE_POWER_SUPPLY As Byte = &H55

    Public Const REBOOT_BOARD As Byte = &HFF
    ''' <summary>
    ''' Zero-terminated text that STATUS_Write_Conf writes from config offset 32, one byte per
    ''' character. STATUS_Read_Conf rebuilds it as 257 characters. It must stay within 256
    ''' characters, each with a code up to 255; longer text spills into the friendly-name area at
    ''' 288, and a higher code makes Convert.ToByte throw.
    ''' </summary>
    Public Company_Info() As Char = "Northwind Equipment s.r.l.s. " & ControlChars.CrLf & "Via Esempio, 1" & ControlChars.CrLf & "00000 Sample Town" & ControlChars.CrLf & "Italy" & ControlChars.CrLf & "Tel: +00 (000) 0000000" & ControlChars.CrLf & "Fax: +00 (000) 0000000" & ControlChars.CrLf & "Email: info@northwind.example" & ControlChars.CrLf & "Web: www.northwind.example" & Chr(0)
    ''' <summary>
    ''' The Board_ fields mirror the 4096-byte configuration table. STATUS_Write_Conf writes them
    ''' big-endian at fixed offsets, and STATUS_Read_Conf overwrites them from the board, so a read
    ''' followed by a write sends the settings back unchanged.
    ''' </summary>
    Public Board_IP_Address As UInt32 = &HC0A81E7BUI ' 192.168.30.123
    Public Board_NetMask As UInt32 = 0
    Public Board_IP_Gateway As UInt32 = &HC0A81EFEUI ' 192.168.30.254
    Public Board_IP_PriDNS As UInt32 = &HC0A81EFEUI ' 192.168.30.254
    ''' <summary>
    ''' The six MAC bytes are split across two fields. All four bytes of _1 go to offsets 16–19, but
    ''' only the upper two bytes of _2 go to 20–21, so the last two MAC bytes must sit in the high
    ''' half of _2.
    ''' </summary>
    Public Board_MAC_Address_1 As UInt32 = &H42100
    Public Board_MAC_Address_2 As UInt32 = &H40000
    ''' <summary>
    ''' Only the low 16 bits are stored, at offsets 26–27. &amp;H185A is 24*256+90 = 6234.
    ''' </summary>
    Public Board_UDP_Port As UInt32 = &H185A
    Public Board_HW_Code_Number As UInt32 = &HF1CA0BADUI
    ''' <summary>
    ''' Zero-terminated and written from offset 288. The table reserves 128 bytes for it.
    ''' </summary>
    Public Board_Friendly_Name() As Char = "DPP" & Chr(0)
    Public Board_HW_Revision As UInt32 = &H1
    Public Board_Bootloader_Delay As UInt32 = &H18     'Secondi
    Public Board_HW_serial_number1 As UInt32 = &H123456FF
    Public Board_HW_serial_number2 As UInt32 = &H8765FE21UI
    Public Board_TCP_Port As UInt32 = &H2622
    ''' <summary>
    ''' Built by STATUS_Read_Conf from the eight serial-number bytes at offsets 424–431, one
    ''' character per byte.
    ''' </summary>
    Public Board_SNString As String
    ' New fields 
    Public Board_Default_IP_Address As UInt32

    Public Board_Activation_IP_address As UInt32 = 0          '//NAT Network Adress Translation
    ''' <summary>
    ''' Upper bound 63 gives 64 characters at config offset 1280. STATUS_Read_Conf fills them up to
    ''' and including the first zero and leaves later characters as they were.
    ''' </summary>
    Public Board_Activation_User_Name(63) As Char
    Public Board_Activation_Date As UInt32 = 0                '// YYYYMMDD
    Public Board_Activation_Time As UInt32 = 0                '// HHMMSS
    Public Board_Activation_SW_version As UInt32 = 0           ' \\HIGH.LOW.BUILD.BUILD
    ''' <summary>
    ''' 112 characters at config offset 1152, handled the same way as the user name.
    ''' </summary>
    Public Board_Activation_SW_name(111) As Char ' ApplicationName
    ''' <summary>
    ''' Zero-terminated text written at config offset 1408. STATUS_Read_Conf does not read it back.
    ''' </summary>
    Public NI_getinfo_url() As Char = "http://www.northwind.example/devs/get_info.php" & Chr(0)
    ''' <summary>
    ''' TCP link used by the COMM_ methods for register and block transfers; COMM_OpenConnection
    ''' creates it.
    ''' </summary>
    Private stream As NetworkStream
    Private client As TcpClient
    ''' <summary>
    ''' Bytes per second of the last COMM_WriteToFPGA or COMM_ReadFromFPGA, timed from sending the
    ''' header to the end of the data.
    ''' </summary>
    Public LastWriteSpeed As Double
    Public LastReadSpeed As Double
    ''' <summary>
    ''' COMM_connesso gates every COMM_ transfer. COMM_client_esistente records that a TcpClient has
    ''' been created once, which switches COMM_OpenConnection to its reconnect branch.
    ''' </summary>
    Private COMM_connesso As Boolean
    Private COMM_client_esistente As Boolean

    Dim STATUS_IP_ADDRESS As String


    ''' <summary>
    ''' UDP socket and target endpoint shared by all STATUS_ methods. STATUS_Open_Connection must
    ''' run first, because STATUS_socket is Nothing until then and the version and firmware-upload
    ''' methods use it without checking STATUS_connesso.
    ''' </summary>
    Dim STATUS_socket As Socket
    Dim STATUS_endpoint As EndPoint
    Dim STATUS_connesso As Boolean
    ''' <summary>
    ''' Values are in milliseconds, as Socket.ReceiveTimeout and NetworkStream.ReadTimeout use them:
    ''' 1 s for ordinary replies, 250 ms while streaming firmware or config chunks, and 4 s for TCP
    ''' reads.
    ''' </summary>
    Dim UDP_standard_timeout = 1000
    Dim UDP_FWUP_timeout = 250
    Dim TCP_read_timeout = 4000
    Dim LastConfig As New Device_data

    Sub New()
        ' Makes legacy code-page encodings available. STATUS_Read_Conf uses Chr to turn config
        ' bytes into characters, and Chr depends on the system ANSI code page for codes above 127.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)


    End Sub

    ''' <summary>
    ''' Writes one 32-bit word through COMM_WriteToFPGA. It returns False only when not connected,
    ''' because the result of the write itself is not checked.
    ''' </summary>
    Public Function COMM_WriteReg(ByVal value As UInt32, ByVal addr As UInt64) As Boolean

        Dim v(1) As UInt32

        If COMM_connesso Then

            v(0) = value
            COMM_WriteToFPGA(v, addr, 1)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the word as read, or -1 when not connected or when COMM_ReadFromFPGA fails. With no
    ''' declared return type, the result is an Object.
    ''' </summary>
    Public Function COMM_ReadReg(ByVal addr As UInt64)

        Dim v(1) As UInt32
        If COMM_connesso Then

            If COMM_ReadFromFPGA(v, addr, 1) = False Then Return -1
            Return v(0)
        Else
            Return -1
        End If

    End Function
    ''' <summary>
    ''' Sends a 12-byte header and then length 32-bit words from d to the board over TCP, without
    ''' waiting for a reply. The header is FF 00 AB F0, then the address as four big-endian bytes, a
    ''' zero byte, and length-1 as a 24-bit big-endian word count. length must be 1 to 16,777,216,
    ''' and d must hold at least length elements.
    ''' </summary>
    Public Function COMM_WriteToFPGA(ByRef d() As UInt32, ByVal addr As UInt64, ByVal length As Integer) As Boolean

        Const max_transfer_size As Integer = 65536
        ' Staging buffer. Buffer.BlockCopy works in bytes, so offset below is a byte offset into
        ' d.
        Dim data(max_transfer_size) As Byte
        Dim pkg(200) As Byte
        Dim len As Integer = length - 1
        Dim address As UInt64 = addr
        Dim cystime_start As DateTime
        Dim passato As TimeSpan
        If COMM_connesso = False Then
            Return False
        End If

        '------------------------------------------------------------------
        pkg(0) = &HFF
        pkg(1) = &H0
        pkg(2) = &HAB
        pkg(3) = &HF0 ' Scrittura su Modo8
        ' Each step takes the next base-256 digit and subtracts it out. For addr = &H12345678,
        ' pkg(4..7) become 12, 34, 56 and 78. Addresses above 32 bits do not fit in pkg(4).
        pkg(4) = Int(address / &H1000000) : address = address - CULng(pkg(4)) * 256 * 256 * 256
        pkg(5) = Int(address / &H10000) : address = address - CULng(pkg(5)) * 256 * 256
        pkg(6) = Int(address / &H100) : address = address - CULng(pkg(6)) * 256
        pkg(7) = address And &HFFS
        pkg(8) = 0
        ' Splits length-1 into three bytes. length = 300 gives len 299, so pkg(9..11) = 0, 1, 43.
        pkg(9) = Int(len / 65536)
        len = len - pkg(9) * 65536
        pkg(10) = Int(len / 256)
        len = len - pkg(10) * 256
        pkg(11) = len And &HFF

        Dim transfer_size As Double
        Dim total_xfer As Integer

        cystime_start = Date.Now
        Dim offset As Integer

        total_xfer = 0

        ' Turns the word count back into bytes. For pkg(9..11) = 0, 1, 43 this is 4 * (256 + 43 +
        ' 1) = 1200 bytes.
        transfer_size = 4 * ((Val(pkg(9)) << 16) + (Val(pkg(10)) << 8) + Val(pkg(11) + 1))
        stream.Write(pkg, 0, 12)
        total_xfer = 12

        If transfer_size > max_transfer_size Then

            'copio almeno 65536 byte intero 
            If pkg(8) > 0 Then
                ' Each pass sends four full 64 KiB blocks and advances offset after each one.
                For rep = 0 To pkg(8) - 1
                    Buffer.BlockCopy(d, offset, data, 0, max_transfer_size)
                    stream.Write(data, 0, max_transfer_size)
                    total_xfer = max_transfer_size
                    offset = offset + total_xfer

                    Buffer.BlockCopy(d, offset, data, 0, max_transfer_size)
                    stream.Write(data, 0, max_transfer_size)
                    total_xfer = max_transfer_size
                    offset = offset + total_xfer

                    Buffer.BlockCopy(d, offset, data, 0, max_transfer_size)
                    stream.Write(data, 0, max_transfer_size)
                    total_xfer = max_transfer_size
                    offset = offset + total_xfer


                    Buffer.BlockCopy(d, offset, data, 0, max_transfer_size)
                    stream.Write(data, 0, max_transfer_size)
                    total_xfer = max_transfer_size
                    offset = offset + total_xfer
                Next rep
            End If

            ' Splits the remaining bytes into whole 64 KiB blocks plus a tail. 200000 bytes gives
            ' y = 3 blocks (196608 bytes) and x = 3392.
            Dim total_bytes As Integer = CInt(transfer_size)
            Dim y As Integer = total_bytes \ max_transfer_size
            Dim x As Integer = total_bytes - (y * max_transfer_size)

            For rep = 0 To y - 1

                Buffer.BlockCopy(d, offset, data, 0, max_transfer_size)
                stream.Write(data, 0, max_transfer_size)
                total_xfer = max_transfer_size
                offset = offset + total_xfer

            Next

            Buffer.BlockCopy(d, offset, data, 0, x)
            stream.Write(data, 0, x)
            total_xfer = x
            offset = offset + total_xfer
        Else
            ' A transfer of up to 65536 bytes goes out in a single write.
            Buffer.BlockCopy(d, offset, data, 0, CType(transfer_size, Int32))
            stream.Write(data, 0, CType(transfer_size, Int32))
            total_xfer = CType(transfer_size, Int32)
            offset = offset + total_xfer
        End If
        passato = Date.Now - cystime_start
        ' offset counts only payload bytes, so the 12 header bytes are left out of the speed.
        LastWriteSpeed = offset / passato.TotalSeconds

        Return True
    End Function
    ''' <summary>
    ''' The first call opens the TCP link and waits at most one second for the connection. Later
    ''' calls rebuild the client only if it has dropped. It returns True only when a new connection
    ''' is made; if the existing client is still connected, it sets COMM_connesso but returns False.
    ''' COMM_get_status is the way to query the link.
    ''' </summary>
    Public Function COMM_OpenConnection(ByVal ipaddress As String, ByVal port As UInt32) As Boolean

        If COMM_client_esistente = False Then


            Try
                client = New TcpClient()

                ' BeginConnect plus WaitOne limits the connect attempt to one second. The port
                ' value is converted to Integer for the call.
                Dim result As IAsyncResult = client.BeginConnect(ipaddress, port, Nothing, 0)
                Dim success As Boolean = result.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(1))

                If success = False Then
                    client.Close()
                    COMM_connesso = False
                    COMM_client_esistente = False
                    Return False
                End If

            Catch e As Exception
                client.Close()
                COMM_connesso = False
                COMM_client_esistente = False
                Return False
            End Try

            Try
                stream = client.GetStream()
            Catch ex As Exception
                client.Close()
                COMM_connesso = False
                COMM_client_esistente = False
                Return False
            End Try
            COMM_client_esistente = True

            If client.Connected = True Then
                COMM_connesso = True
                Return True
            Else
                COMM_connesso = False
                Return False
            End If

        Else

            ' Reconnect branch, also reached after COMM_CloseConnection because that call leaves
            ' COMM_client_esistente True. This path uses the blocking TcpClient constructor, so it
            ' has no one-second limit.
            If client.Connected = False Then
                Try
                    client = New TcpClient(ipaddress, port)
                Catch ex As Exception
                    COMM_connesso = False
                    Return False
                End Try
                Try
                    stream = client.GetStream()
                Catch ex As Exception
                    COMM_connesso = False
                    Return False
                End Try

                COMM_connesso = True
                Return True
            Else
                COMM_connesso = True
                Return False
            End If
        End If

    End Function

    Public Sub COMM_CloseConnection()

        ' Closes the stream and client but leaves COMM_client_esistente set, so the next
        ' COMM_OpenConnection takes the reconnect branch.
        If COMM_client_esistente = True Then

            If client.Client IsNot Nothing Then
                stream.Close()
                client.Close()
                COMM_connesso = False
            End If

        End If
    End Sub
    ''' <summary>
    ''' Sends a read header with the same layout as COMM_WriteToFPGA but F1 as the fourth byte, then
    ''' receives length words into d. Each block is read in a loop because NetworkStream.Read may
    ''' return fewer bytes than asked. A zero return means the peer closed, and the method returns
    ''' False. A read timeout of TCP_read_timeout raises an exception that is not caught here.
    ''' </summary>
    Public Function COMM_ReadFromFPGA(ByRef d() As UInt32, ByVal addr As UInt64, ByVal length As Integer) As Boolean
        Dim len As Integer = length - 1
        Dim address As UInt64 = addr
        ' rxdata holds one 2 MiB block at a time. Received bytes are copied into d at byte offset
        ' c + bytes_received, so d must hold at least length words.
        Dim pkg(200), rxdata(2 * 1024 * 1024) As Byte

        Dim timestamp As DateTime
        Dim passato As TimeSpan

        If COMM_connesso = False Then
            Return False
        End If

        pkg(0) = &HFF
        pkg(1) = &H0
        pkg(2) = &HAB
        pkg(3) = &HF1
        pkg(4) = Int(address / &H1000000) : address = address - CULng(pkg(4)) * 256 * 256 * 256
        pkg(5) = Int(address / &H10000) : address = address - CULng(pkg(5)) * 256 * 256
        pkg(6) = Int(address / &H100) : address = address - CULng(pkg(6)) * 256
        pkg(7) = address
        pkg(8) = 0
        pkg(9) = Int(len / 65536)
        len = len - pkg(9) * 65536
        pkg(10) = Int(len / 256)
        len = len - pkg(10) * 256
        pkg(11) = len


        '------------------------------------------------------------------

        Dim c As Integer = 0
        Dim transfer_size As Double
        Dim bytes_received As UInt32
        Dim pos_received, leggihowtanti As UInt32
        Dim traf As Integer

        c = 0
        timestamp = Date.Now

        stream.ReadTimeout = TCP_read_timeout
        stream.Write(pkg, 0, 12)
        transfer_size = 4 * ((Val(pkg(9)) << 16) + (Val(pkg(10)) << 8) + Val(pkg(11) + 1))

        ' Above 2 MiB the data is read as whole 2 MiB blocks plus a remainder. 5,000,000 bytes
        ' gives x = 2 blocks and y = 805,696.
        If transfer_size > 2 * 1024 * 1024 Then
            'copio almeno 1024*1024 byte interi
            If pkg(8) > 0 Then
                ' Each pass reads four full 2 MiB blocks in a row, before the size-based split
                ' below.
                For rep = 0 To pkg(8) - 1
                    bytes_received = 0
                    pos_received = 2 * 1024 * 1024     'bytes to be read
                    leggihowtanti = pos_received
                    Do While bytes_received < pos_received

                        'read as many bytes as available between the remaining ones
                        traf = stream.Read(rxdata, 0, leggihowtanti)
                        If traf = 0 Then Return False
                        'copio quanto mi stato mandato
                        Buffer.BlockCopy(rxdata, 0, d, c + bytes_received, traf)
                        bytes_received = bytes_received + traf
                        leggihowtanti = leggihowtanti - traf
                    Loop

                    c = c + bytes_received
                    'copio il secondo megabyte 
                    bytes_received = 0
                    pos_received = 2 * 1024 * 1024    'bytes to be read
                    leggihowtanti = pos_received
                    Do While bytes_received < pos_received

                        'read as many bytes as available between the remaining ones
                        traf = stream.Read(rxdata, 0, leggihowtanti)
                        If traf = 0 Then Return False
                        'copio quanto mi stato mandato
                        Buffer.BlockCopy(rxdata, 0, d, c + bytes_received, traf)
                        bytes_received = bytes_received + traf
                        leggihowtanti = leggihowtanti - traf
                    Loop
                    c = c + bytes_received

                    'copio il terzo megabyte 
                    bytes_received = 0
                    pos_received = 2 * 1024 * 1024     'bytes to be read
                    leggihowtanti = pos_received
                    Do While bytes_received < pos_received

                        'read as many bytes as available between the remaining ones
                        traf = stream.Read(rxdata, 0, leggihowtanti)
                        If traf = 0 Then Return False
                        'copio quanto mi stato mandato
                        Buffer.BlockCopy(rxdata, 0, d, c + bytes_received, traf)
                        bytes_received = bytes_received + traf
                        leggihowtanti = leggihowtanti - traf
                    Loop
                    c = c + bytes_received

                    'copio il quarto megabyte 
                    bytes_received = 0
                    pos_received = 2 * 1024 * 1024     'bytes to be read
                    leggihowtanti = pos_received
                    Do While bytes_received < pos_received

                        'read as many bytes as available between the remaining ones
                        traf = stream.Read(rxdata, 0, leggihowtanti)
                        If traf = 0 Then Return False
                        'copio quanto mi stato mandato
                        Buffer.BlockCopy(rxdata, 0, d, c + bytes_received, traf)
                        bytes_received = bytes_received + traf
                        leggihowtanti = leggihowtanti - traf
                    Loop
                    c = c + bytes_received
                Next rep
            End If

            'quanti byte manca da leggere per andare a fine transfer?
            Dim left_bytes As Integer = CInt(transfer_size)
            Dim x As Integer = left_bytes \ (2 * 1024 * 1024)
            Dim y As Integer = left_bytes - (x * 2 * 1024 * 1024)

            For i1 = 0 To x - 1

                bytes_received = 0
                pos_received = 2 * 1024 * 1024
                leggihowtanti = pos_received
                Do While bytes_received < pos_received

                    'read as many bytes as available between the remaining ones
                    traf = stream.Read(rxdata, 0, leggihowtanti)
                    If traf = 0 Then Return False
                    'copio quanto mi stato mandato
                    Buffer.BlockCopy(rxdata, 0, d, c + bytes_received, traf)
                    bytes_received = bytes_received + traf
                    leggihowtanti = leggihowtanti - traf
                Loop
                c = c + bytes_received
            Next

            bytes_received = 0
            pos_received = y
            leggihowtanti = pos_received
            Do While bytes_received < pos_received

                'read as many bytes as available between the remaining ones
                traf = stream.Read(rxdata, 0, leggihowtanti)
                If traf = 0 Then Return False
                'copio quanto mi stato mandato
                Buffer.BlockCopy(rxdata, 0, d, c + bytes_received, traf)
                bytes_received = bytes_received + traf
                leggihowtanti = leggihowtanti - traf
            Loop
            c = c + bytes_received
        Else
            ' A transfer of up to 2 MiB is read as a single block.
            bytes_received = 0
            pos_received = CType(transfer_size, Int32)
            leggihowtanti = pos_received
            Do While bytes_received < pos_received

                'read as many bytes as available between the remaining ones
                traf = stream.Read(rxdata, 0, leggihowtanti)
                If traf = 0 Then Return False
                'copio quanto mi stato mandato
                Buffer.BlockCopy(rxdata, 0, d, c + bytes_received, traf)
                bytes_received = bytes_received + traf
                leggihowtanti = leggihowtanti - traf
            Loop
            c = c + bytes_received

        End If

        passato = Date.Now - timestamp
        ' c counts the payload bytes received, so the result is bytes per second.
        LastReadSpeed = c / passato.TotalSeconds
        Return True
    End Function
    ''' <summary>
    ''' Refreshes COMM_connesso from TcpClient.Connected. That property reflects the state after the
    ''' socket's last operation; it does not probe the link.
    ''' </summary>
    Public Function COMM_get_status() As Boolean

        If COMM_client_esistente = True Then
            If client.Connected = True Then

                COMM_connesso = True
                Return True
            Else
                COMM_connesso = False
                Return False

            End If
        Else
            COMM_connesso = False
            Return False
        End If
    End Function
    ''' <summary>
    ''' Creates a fresh UDP socket aimed at ipadd:port, replacing any previous one, and probes the
    ''' board with STATUS_Get_Version; it returns that probe's result. STATUS_connesso is set True
    ''' before the probe and stays True even if the board does not answer. IPAddress.Parse throws on
    ''' a malformed address.
    ''' </summary>
    Public Function STATUS_Open_Connection(ByVal ipadd As String, ByVal port As UInt32)

        Dim temp_ip, temp_version As String

        If STATUS_socket IsNot Nothing Then STATUS_socket.Close()
        STATUS_socket = New Sockets.Socket(Sockets.AddressFamily.InterNetwork, Sockets.SocketType.Dgram, Sockets.ProtocolType.Udp)
        Dim ip_addr As System.Net.IPAddress

        ip_addr = IPAddress.Parse(ipadd)
        temp_ip = "" : temp_version = ""
        STATUS_endpoint = New System.Net.IPEndPoint(ip_addr, port)
        STATUS_socket.ReceiveTimeout = UDP_standard_timeout
        STATUS_connesso = True
        ' The version strings are discarded; only whether the exchange succeeded is returned.
        Return STATUS_Get_Version(temp_ip, temp_version)


    End Function

    ''' <summary>
    ''' Sends GET_VERSION and reads one reply. The first four payload bytes select the description
    ''' placed in fw_string. The remaining bytes become version in dotted decimal, so payload bytes
    ''' 4..6 of 1, 2, 3 give "1.2.3". True means a valid GET_VERSION reply with a payload arrived,
    ''' even if no signature matched and the strings were left unchanged. A timeout or any exception
    ''' gives False.
    ''' </summary>
    Public Function STATUS_Get_Version(ByRef fw_string As String, ByRef version As String) As Boolean

        Dim old_command As Byte
        Dim temp_buf(30) As Byte
        Dim data(500), tmp_buf(500) As Byte
        Dim ricevuti As Byte
        Dim ret As Integer
        Dim tx_len As UInt16
        Dim i As UInt16

        temp_buf = STATUS_Create_TX_buf(GET_VERSION, tmp_buf, 0, ricevuti)
        STATUS_send_frame(temp_buf)
        Try
            ' ReceiveFrom takes the endpoint by reference and stores the sender's address in it,
            ' so STATUS_endpoint follows whichever host answered last.
            ret = STATUS_socket.ReceiveFrom(data, STATUS_endpoint)
            ricevuti = ret
            If STATUS_Parse_RX_buf(data, ricevuti, old_command, tmp_buf, tx_len) = True Then
                If old_command = GET_VERSION And (tx_len > 0) Then
                    If (tmp_buf(0) = &HB0) And (tmp_buf(1) = &HFC) Then
                        fw_string = "Northwind Equipment PIC32 Bootloader"
                        version = ""
                        For i = 4 To tx_len - 1
                            version = version + tmp_buf(i).ToString + "."
                        Next
                        ' Drops the trailing dot. With a payload of four bytes or fewer the string
                        ' is empty, Mid gets a negative length and throws, and the Catch below
                        ' turns that into False.
                        version = Mid(version, 1, version.Length - 1)
                    End If
                    If (tmp_buf(0) = &HF1) And (tmp_buf(1) = &HCA) And (tmp_buf(2) = &H60) And (tmp_buf(3) = &HD) Then
                        fw_string = "Northwind Equipment DPP Ethernet"
                        version = ""
                        For i = 4 To tx_len - 1
                            version = version + tmp_buf(i).ToString + "."
                        Next
                        version = Mid(version, 1, version.Length - 1)
                    End If
                    If (tmp_buf(0) = &HF1) And (tmp_buf(1) = &HCA) And (tmp_buf(2) = &HB) And (tmp_buf(3) = &HAD) Then
                        fw_string = "Northwind Equipment Emulatore Ethernet"
                        version = ""
                        For i = 4 To tx_len - 1
                            version = version + tmp_buf(i).ToString + "."
                        Next
                        version = Mid(version, 1, version.Length - 1)


                    End If
                    Return True
                End If
            End If
        Catch ex As Exception
            'timeout periodo
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Asks the bootloader to erase program flash. If no acknowledgement comes within the normal
    ''' timeout, it waits 5 s and listens once more. If that also fails, ricevuti stays 0 and
    ''' tmp_buf stays zeroed, STATUS_Parse_RX_buf finds no header, and the result is False.
    ''' </summary>
    Public Function STATUS_Erase_Flash() As Boolean
        Dim old_command As Byte
        Dim temp_buf(10), data(100), tmp_buf(100) As Byte
        Dim ricevuti As UInt16
        Dim ret As Integer
        Dim tx_len As UInt16

        If STATUS_connesso = True Then


            data = STATUS_Create_TX_buf(ERASE_FLASH, temp_buf, 0, tx_len)
            STATUS_send_frame(data)
            Try
                ret = STATUS_socket.ReceiveFrom(tmp_buf, STATUS_endpoint)
                ricevuti = ret

            Catch ex As Exception
                Thread.Sleep(5000)
                Try
                    ret = STATUS_socket.ReceiveFrom(tmp_buf, STATUS_endpoint)
                    ricevuti = ret

                Catch ex2 As Exception

                End Try

            End Try
            If STATUS_Parse_RX_buf(tmp_buf, ricevuti, old_command, temp_buf, tx_len) = True Then
                If old_command = ERASE_FLASH Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Streams a text firmware file to the bootloader as UPLOAD_FW frames of eleven lines each.
    ''' Each line loses its first character and the rest is read as hex pairs. The eleven lines
    ''' together must stay within 255 bytes, because STATUS_Create_TX_buf takes the length as a
    ''' Byte. For each frame it resends every 20 ms plus the 250 ms timeout, with no retry limit,
    ''' until any datagram comes back; the reply's content is not checked.
    ''' </summary>
    Public Function STATUS_Upload_FW(filename As String) As Boolean
        Dim data(64), fw_data_to_send(1000), fw_data(2000) As Byte
        Dim pos_riga As UInt16
        Dim ret As Integer
        Dim temp_ibuf As UInt16
        Dim righe As UInt16
        Dim irig, mex_riga As UInt16
        Using a As IO.StreamReader = New StreamReader(filename)
        Dim STATUS_FWUP_received_sn As UInt16 = 0
        Dim stringa, prec_stringa As String
        Dim mystringa As String
        STATUS_socket.ReceiveTimeout = UDP_FWUP_timeout
        While (a.EndOfStream = False)
            pos_riga = 0
            For mex_riga = 1 To 11

                stringa = a.ReadLine
                Try
                    ' Mid from position 2 skips the line's first character, so "X0102FF" decodes
                    ' to 01 02 FF with righe = 3.
                    stringa = Mid(stringa, 2)
                    righe = 0
                    irig = 1
                    Do While irig <= stringa.Length
                        mystringa = Mid(stringa, irig, 2)
                        data(righe) = Convert.ToByte(mystringa, 16)
                        righe = righe + 1
                        irig = irig + 2
                    Loop
                    Buffer.BlockCopy(data, 0, fw_data_to_send, pos_riga, righe)
                    pos_riga = pos_riga + righe
                    prec_stringa = stringa
                Catch ex As Exception
                    ' When a line fails to decode, the previous decoded line is decoded again and
                    ' appended in its place, so the frame still holds eleven lines' worth of data.
                    stringa = prec_stringa
                    righe = 0

                    irig = 1
                    Do While irig <= stringa.Length
                        mystringa = Mid(stringa, irig, 2)
                        data(righe) = Convert.ToByte(mystringa, 16)
                        righe = righe + 1
                        irig = irig + 2
                    Loop
                    Buffer.BlockCopy(data, 0, fw_data_to_send, pos_riga, righe)
                    pos_riga = pos_riga + righe
                End Try
            Next
            'accodo il blocco dati da mandare (fw_data_to_send)

            fw_data = STATUS_Create_TX_buf(UPLOAD_FW, fw_data_to_send, pos_riga, temp_ibuf)
            STATUS_FWUP_received_sn = 0
            Do While STATUS_FWUP_received_sn = 0
                STATUS_send_frame(fw_data)
                Thread.Sleep(20)

                Try
                    ' The reply overwrites the start of fw_data_to_send. The next block refills
                    ' that array from pos_riga 0 before it is sent.
                    ret = STATUS_socket.ReceiveFrom(fw_data_to_send, STATUS_endpoint)
                    STATUS_FWUP_received_sn = ret
                Catch ex As Exception
                    STATUS_FWUP_received_sn = 0
                End Try
            Loop
        End While

        End Using
        STATUS_socket.ReceiveTimeout = UDP_standard_timeout
        Return True
    End Function
    ''' <summary>
    ''' Start and Stop bracket an upload driven by the caller, so replies are awaited with the short
    ''' firmware timeout. STATUS_Send_FW_Chunk also sets and restores that timeout itself.
    ''' </summary>
    Public Sub STATUS_Start_FW_Upload()
        STATUS_socket.ReceiveTimeout = UDP_FWUP_timeout
    End Sub
    Public Sub STATUS_Stop_FW_Upload()
        STATUS_socket.ReceiveTimeout = UDP_standard_timeout
    End Sub
    ''' <summary>
    ''' Sends one chunk built by the caller, pos_riga payload bytes long, as an UPLOAD_FW frame. It
    ''' resends every 25 ms plus the receive timeout, with no retry limit, until any datagram comes
    ''' back. The reply is received into tmp_buf, which refers to the caller's array, so the
    ''' caller's array contents change. tx_len only receives the frame length from
    ''' STATUS_Create_TX_buf, and the function returns Nothing.
    ''' </summary>
    Public Function STATUS_Send_FW_Chunk(ByVal tmp_buf() As Byte, ByVal pos_riga As UInt16, ByVal tx_len As UInt16)
        Dim ret As Integer
        Dim STATUS_FWUP_received_sn As UInt16 = 0
        Dim temp_buf(2000) As Byte
        STATUS_socket.ReceiveTimeout = UDP_FWUP_timeout
        temp_buf = STATUS_Create_TX_buf(UPLOAD_FW, tmp_buf, pos_riga, tx_len)
        STATUS_FWUP_received_sn = 0
        Do While STATUS_FWUP_received_sn = 0
            STATUS_send_frame(temp_buf)
            Thread.Sleep(25)

            Try
                ret = STATUS_socket.ReceiveFrom(tmp_buf, STATUS_endpoint)
                STATUS_FWUP_received_sn = ret
            Catch ex As Exception
                STATUS_FWUP_received_sn = 0
            End Try
        Loop
        STATUS_socket.ReceiveTimeout = UDP_standard_timeout
    End Function
    ''' <summary>
    ''' Sixteen-entry lookup used by calc_crc, one entry for each 4-bit index.
    ''' </summary>
    Dim crc_table() As UInt16 = {&H0, &H1021, &H2042, &H3063, &H4084, &H50A5, &H60C6, &H70E7, _
                          &H8108, &H9129, &HA14A, &HB16B, &HC18C, &HD1AD, &HE1CE, &HF1EF}
    ''' <summary>
    ''' Computes a 16-bit CRC over the first len bytes of data, starting from 0 and processing each
    ''' byte as two 4-bit steps, high nibble first. Each step XORs the top four CRC bits with the
    ''' nibble, looks that index up in crc_table, and XORs the entry with the CRC shifted left four
    ''' bits. The shift on a UInt16 drops the bits pushed out of the top. STATUS_Create_TX_buf and
    ''' STATUS_Parse_RX_buf both run it over the command byte plus the unescaped payload, so both
    ''' ends compute the same value.
    ''' </summary>
    Private Function calc_crc(ByVal data() As Byte, ByVal len As UInt32) As UInt16

        Dim i, t_c As UInt32
        Dim j As UInt16
        Dim crc_value As UInt16 = 0
        Dim pdata As UInt32 = 0

        For i = 0 To len - 1


            j = crc_value >> 12
            t_c = j Xor (data(pdata) >> 4)
            crc_value = crc_table(t_c And &HF) Xor (crc_value << 4)

            j = crc_value >> 12
            ' Shifting by 0 keeps the whole byte, and the And &HF below keeps only its low nibble.
            t_c = j Xor (data(pdata) >> 0)
            crc_value = crc_table(t_c And &HF) Xor (crc_value << 4)
            pdata = pdata + 1

        Next

        calc_crc = crc_value And &HFFFF


    End Function
    ''' <summary>
    ''' Sends REBOOT_BOARD and returns as soon as the socket has sent the datagram; no reply is
    ''' awaited. tmp_buf can stay unallocated, because with a zero payload length
    ''' STATUS_Create_TX_buf never reads it.
    ''' </summary>
    Public Function STATUS_Reboot_Board() As Boolean
        Dim tx_len As Byte
        Dim temp_buf(30) As Byte
        Dim tmp_buf() As Byte

        If STATUS_connesso = True Then
            temp_buf = STATUS_Create_TX_buf(REBOOT_BOARD, tmp_buf, 0, tx_len)
            If STATUS_send_frame(temp_buf) = True Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends ERASE_CONFIG, waits 1.5 s for the board to finish, then reads one reply. Any reply
    ''' with a valid CRC counts as success, whatever its command byte. A timeout gives False.
    ''' </summary>
    Public Function STATUS_Erase_Conf()
        Dim old_command As Byte
        Dim temp_buf(30) As Byte
        Dim data(32), tmp_buf(32) As Byte
        Dim ricevuti As Byte
        Dim ret As Integer
        Dim tx_len As UInt16

        If STATUS_connesso = True Then

            temp_buf = STATUS_Create_TX_buf(ERASE_CONFIG, data, 0, ricevuti)

            If STATUS_send_frame(temp_buf) = True Then

                Try
                    Thread.Sleep(1500)
                    ret = STATUS_socket.ReceiveFrom(tmp_buf, STATUS_endpoint)
                    ricevuti = ret
                    If STATUS_Parse_RX_buf(tmp_buf, ricevuti, old_command, data, tx_len) = True Then
                        Return True
                    End If
                Catch ex As Exception
                    Return False
                End Try

            Else
                Return False
            End If

        Else
            Return False
        End If
        Return False
    End Function
    ''' <summary>
    ''' Writes the Board_ fields into a 4096-byte image, big-endian at fixed offsets, and sends it
    ''' as 32 WRITE_CONFIG frames of 128 bytes each. Each frame waits 400 ms and then reads one
    ''' reply, but replies and timeouts are ignored. The call therefore takes at least 32 * 400 ms =
    ''' 12.8 s and returns True whenever STATUS_connesso is set. The offsets must match the ones
    ''' STATUS_Read_Conf decodes.
    ''' </summary>
    Public Function STATUS_Write_Conf()
        '==============================================================================================================
        '   DIMENSION OF THE CONFIGURATION TABLE:  4096 BYTES
        '==============================================================================================================
        Dim i, j As UInt16
        Dim temp_buf(30) As Byte
        Dim data(512), tmp_data(32), data1(4096) As Byte
        Dim ricevuti, counter As UInt16
        Dim ret As Integer
        Dim tx_len As UInt16
        Dim old_command As Byte
        ' Gaps between fields, such as 22–25 and 432–1023, are sent as zeros.
        For counter = 0 To 4095
            data1(counter) = 0
        Next


        data1(0) = (Board_IP_Address >> 24) And &HFF
        data1(1) = (Board_IP_Address >> 16) And &HFF
        data1(2) = (Board_IP_Address >> 8) And &HFF
        data1(3) = (Board_IP_Address) And &HFF

        data1(4) = (Board_NetMask >> 24) And &HFF
        data1(5) = (Board_NetMask >> 16) And &HFF
        data1(6) = (Board_NetMask >> 8) And &HFF
        data1(7) = (Board_NetMask) And &HFF

        data1(8) = (Board_IP_Gateway >> 24) And &HFF
        data1(9) = (Board_IP_Gateway >> 16) And &HFF
        data1(10) = (Board_IP_Gateway >> 8) And &HFF
        data1(11) = (Board_IP_Gateway) And &HFF

        data1(12) = (Board_IP_PriDNS >> 24) And &HFF
        data1(13) = (Board_IP_PriDNS >> 16) And &HFF
        data1(14) = (Board_IP_PriDNS >> 8) And &HFF
        data1(15) = (Board_IP_PriDNS) And &HFF

        data1(16) = (Board_MAC_Address_1 >> 24) And &HFF
        data1(17) = (Board_MAC_Address_1 >> 16) And &HFF
        data1(18) = (Board_MAC_Address_1 >> 8) And &HFF
        data1(19) = (Board_MAC_Address_1) And &HFF

        data1(20) = (Board_MAC_Address_2 >> 24) And &HFF
        data1(21) = (Board_MAC_Address_2 >> 16) And &HFF


        data1(26) = (Board_UDP_Port >> 8) And &HFF
        data1(27) = (Board_UDP_Port) And &HFF

        data1(28) = (Board_HW_Code_Number >> 24) And &HFF
        data1(29) = (Board_HW_Code_Number >> 16) And &HFF
        data1(30) = (Board_HW_Code_Number >> 8) And &HFF
        data1(31) = (Board_HW_Code_Number) And &HFF

        ' Convert.ToByte(Char) throws for characters above code 255, so every text field must use
        ' one byte per character.
        For j = 0 To Company_Info.Length - 1
            data1(32 + j) = Convert.ToByte(Company_Info(j))
        Next

        For j = 0 To Board_Friendly_Name.Length - 1
            data1(288 + j) = Convert.ToByte(Board_Friendly_Name(j))
        Next

        data1(416) = (Board_HW_Revision >> 24) And &HFF
        data1(417) = (Board_HW_Revision >> 16) And &HFF
        data1(418) = (Board_HW_Revision >> 8) And &HFF
        data1(419) = (Board_HW_Revision) And &HFF
        'pagina 1
        data1(420) = (Board_Bootloader_Delay >> 24) And &HFF
        data1(421) = (Board_Bootloader_Delay >> 16) And &HFF
        data1(422) = (Board_Bootloader_Delay >> 8) And &HFF
        data1(423) = (Board_Bootloader_Delay) And &HFF

        data1(424) = (Board_HW_serial_number1 >> 24) And &HFF
        data1(425) = (Board_HW_serial_number1 >> 16) And &HFF
        data1(426) = (Board_HW_serial_number1 >> 8) And &HFF
        data1(427) = (Board_HW_serial_number1) And &HFF

        data1(428) = (Board_HW_serial_number2 >> 24) And &HFF
        data1(429) = (Board_HW_serial_number2 >> 16) And &HFF
        data1(430) = (Board_HW_serial_number2 >> 8) And &HFF
        data1(431) = (Board_HW_serial_number2) And &HFF

        data1(1024) = (Board_TCP_Port >> 24) And &HFF
        data1(1025) = (Board_TCP_Port >> 16) And &HFF
        data1(1026) = (Board_TCP_Port >> 8) And &HFF
        data1(1027) = (Board_TCP_Port) And &HFF

        'pagina 2
        data1(1264) = (Board_Activation_IP_address >> 24) And &HFF
        data1(1265) = (Board_Activation_IP_address >> 16) And &HFF
        data1(1266) = (Board_Activation_IP_address >> 8) And &HFF
        data1(1267) = (Board_Activation_IP_address) And &HFF

        data1(1268) = (Board_Activation_Date >> 24) And &HFF
        data1(1269) = (Board_Activation_Date >> 16) And &HFF
        data1(1270) = (Board_Activation_Date >> 8) And &HFF
        data1(1271) = (Board_Activation_Date) And &HFF


        data1(1272) = (Board_Activation_Time >> 24) And &HFF
        data1(1273) = (Board_Activation_Time >> 16) And &HFF
        data1(1274) = (Board_Activation_Time >> 8) And &HFF
        data1(1275) = (Board_Activation_Time) And &HFF

        For j = 0 To Board_Activation_User_Name.Length - 1
            data1(1280 + j) = Convert.ToByte(Board_Activation_User_Name(j))
        Next
        ' The URL region starts at 1408. Its length is whatever NI_getinfo_url holds, up to the
        ' end of the 4096-byte image.
        For j = 0 To NI_getinfo_url.Length - 1
            data1(1408 + j) = Convert.ToByte(NI_getinfo_url(j))
        Next

        data1(1028) = (Board_Default_IP_Address >> 24) And &HFF
        data1(1029) = (Board_Default_IP_Address >> 16) And &HFF
        data1(1030) = (Board_Default_IP_Address >> 8) And &HFF
        data1(1031) = (Board_Default_IP_Address) And &HFF

        data1(1276) = (Board_Activation_SW_version >> 24) And &HFF
        data1(1277) = (Board_Activation_SW_version >> 16) And &HFF
        data1(1278) = (Board_Activation_SW_version >> 8) And &HFF
        data1(1279) = (Board_Activation_SW_version) And &HFF


        For j = 0 To Board_Activation_SW_name.Length - 1
            data1(1152 + j) = Convert.ToByte(Board_Activation_SW_name(j))
        Next

        STATUS_socket.ReceiveTimeout = UDP_FWUP_timeout
        If STATUS_connesso = True Then
            ' Each payload is &H80, a big-endian byte offset, then 128 image bytes, 131 bytes in
            ' all. For i = 5, j = 640, so bytes 1–2 are 2 and &H80.
            For i = 0 To 31

                data(0) = &H80

                j = i * 128
                data(1) = (j >> 8) And &HFF
                data(2) = (j) And &HFF
                Buffer.BlockCopy(data1, j, data, 3, 128)
                temp_buf = STATUS_Create_TX_buf(WRITE_CONFIG, data, 131, tx_len)
                Try
                    If STATUS_send_frame(temp_buf) = True Then
                    Else

                    End If
                    ' The fixed pause gives the board time to store the chunk before its reply is
                    ' read.
                    Thread.Sleep(400)
                    ret = STATUS_socket.ReceiveFrom(tmp_data, STATUS_endpoint)
                    ricevuti = ret
                    If STATUS_Parse_RX_buf(tmp_data, ricevuti, Command, data, tx_len) = True Then
                        ricevuti = ricevuti
                    End If
                Catch ex As Exception
                    'di timeout non mi importa nulla
                End Try
            Next

            STATUS_socket.ReceiveTimeout = UDP_standard_timeout
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Sends one READ_CONFIG request and then expects 32 replies. Each reply carries a count byte,
    ''' a big-endian offset and that many table bytes, which are placed into tmp_data. It then
    ''' decodes the offsets STATUS_Write_Conf writes into the Board_ fields. The receive timeout is
    ''' raised to 5 s for this. A missing reply raises the socket timeout exception out of the
    ''' method and leaves the 5 s timeout in place.
    ''' </summary>
    Public Function STATUS_Read_Conf()
        '==============================================================================================================
        '   DIMENSION OF THE CONFIGURATION TABLE:  4096 BYTES
        '==============================================================================================================
        Dim tmp_data() As UInt32
        Dim ret As Integer
        Dim i As UInt32
        Dim old_command As UInt32
        Dim temp_buf(30) As Byte
        Dim tx_buf(512), rx_buf(512) As Byte
        Dim address As UInt32
        Dim tx_len As Byte
        Dim rxbuflen As UInt16
        Dim j1, j2 As UInt32
        j1 = 1024 * 4
        ReDim tmp_data(j1)
        If STATUS_connesso = True Then

            STATUS_socket.ReceiveTimeout = UDP_standard_timeout * 5
            temp_buf = STATUS_Create_TX_buf(READ_CONFIG, tx_buf, 0, tx_len)
            If STATUS_send_frame(temp_buf) = True Then
                For i = 0 To 31


                    ret = STATUS_socket.ReceiveFrom(rx_buf, STATUS_endpoint)
                    tx_len = ret
                    If STATUS_Parse_RX_buf(rx_buf, tx_len, old_command, tx_buf, rxbuflen) = True Then
                        If (old_command = READ_CONFIG) Then
                            ' Offset bytes &H01 and &H80 give 384. The bound check stops a chunk
                            ' from writing past the 4097-entry tmp_data.
                            address = (CUInt(tx_buf(1)) << 8) + CUInt(tx_buf(2))
                            If tx_buf(0) > 0 AndAlso address + CUInt(tx_buf(0)) <= tmp_data.Length Then
                                For j2 = 0 To CUInt(tx_buf(0) - 1)
                                    tmp_data(j2 + address) = tx_buf(3 + j2)
                                Next
                            End If
                        End If
                    End If
                Next

                ' Each byte was stored in its own UInt32 element, so the shifts and
                ' multiplications rebuild big-endian values. Bytes 0A 00 00 01 give &H0A000001.
                Board_IP_Address = (tmp_data(0) << 24) + (tmp_data(1) << 16) + (tmp_data(2) << 8) + tmp_data(3)
                Board_NetMask = (tmp_data(4) * &H1000000) + (tmp_data(5) * &H10000) + (tmp_data(6) * &H100) + tmp_data(7)
                Board_IP_Gateway = (tmp_data(8) * &H1000000) + (tmp_data(9) * &H10000) + (tmp_data(10) * &H100) + tmp_data(11)
                Board_IP_PriDNS = (tmp_data(12) * &H1000000) + (tmp_data(13) * &H10000) + (tmp_data(14) * &H100) + tmp_data(15)
                Board_MAC_Address_1 = (tmp_data(16) * &H1000000) + (tmp_data(17) * &H10000) + (tmp_data(18) * &H100) + tmp_data(19)
                ' Only the upper half of MAC_Address_2 comes back, matching the two bytes
                ' STATUS_Write_Conf stores.
                Board_MAC_Address_2 = (tmp_data(20) * &H1000000) + (tmp_data(21) * &H10000)
                Board_UDP_Port = (tmp_data(26) * &H100) + tmp_data(27)
                Board_HW_Code_Number = (tmp_data(28) * &H1000000) + (tmp_data(29) * &H10000) + (tmp_data(30) * &H100) + tmp_data(31)
                ' Company_Info and the friendly name are rebuilt at the full size of their
                ' regions, trailing zeros included, rather than stopping at the terminator.
                ReDim Company_Info(256)
                For i = 0 To 255

                    Company_Info(i) = Chr(tmp_data(32 + i))

                Next
                ReDim Board_Friendly_Name(128)
                For i = 0 To 127
                    Board_Friendly_Name(i) = Chr(tmp_data(288 + i))
                Next

                Board_HW_Revision = (tmp_data(416) * &H1000000) + (tmp_data(417) * &H10000) + (tmp_data(418) * &H100) + tmp_data(419)
                'pagina1
                Board_Bootloader_Delay = (tmp_data(420) * &H1000000) + (tmp_data(421) * &H10000) + (tmp_data(422) * &H100) + tmp_data(423)
                Board_HW_serial_number1 = (tmp_data(424) * &H1000000) + (tmp_data(425) * &H10000) + (tmp_data(426) * &H100) + tmp_data(427)
                Board_HW_serial_number2 = (tmp_data(428) * &H1000000) + (tmp_data(429) * &H10000) + (tmp_data(430) * &H100) + tmp_data(431)
                Board_SNString = Chr(tmp_data(424)) + Chr(tmp_data(425)) + Chr(tmp_data(426)) + Chr(tmp_data(427)) + Chr(tmp_data(428)) + Chr(tmp_data(429)) + Chr(tmp_data(430)) + Chr(tmp_data(431))
                Board_TCP_Port = (tmp_data(1024) * &H1000000) + (tmp_data(1025) * &H10000) + (tmp_data(1026) * &H100) + tmp_data(1027)
                Board_Activation_IP_address = (tmp_data(1264) * &H1000000) + (tmp_data(1265) * &H10000) + (tmp_data(1266) * &H100) + tmp_data(1267)
                Board_Activation_Date = (tmp_data(1268) * &H1000000) + (tmp_data(1269) * &H10000) + (tmp_data(1270) * &H100) + tmp_data(1271)
                Board_Activation_Time = (tmp_data(1272) * &H1000000) + (tmp_data(1273) * &H10000) + (tmp_data(1274) * &H100) + tmp_data(1275)
                ' Copies up to and including the first zero; characters after it keep their
                ' earlier values.
                For i = 0 To 63
                    Board_Activation_User_Name(i) = Chr(tmp_data(1280 + i))
                    If tmp_data(1280 + i) = 0 Then Exit For
                Next
                Board_Default_IP_Address = (tmp_data(1028) * &H1000000) + (tmp_data(1029) * &H10000) + (tmp_data(1030) * &H100) + tmp_data(1031)
                Board_Activation_SW_version = (tmp_data(1276) * &H1000000) + (tmp_data(1277) * &H10000) + (tmp_data(1278) * &H100) + tmp_data(1279)
                For i = 0 To 111
                    Board_Activation_SW_name(i) = Chr(tmp_data(1152 + i))
                    If tmp_data(1152 + i) = 0 Then Exit For
                Next

                STATUS_socket.ReceiveTimeout = UDP_standard_timeout
                Return True
            Else
                Return False

            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds a framed datagram: 1, the command, the payload, the CRC low byte then high byte, and
    ''' 4. Any byte 1, 16 or 4 inside the command, payload or CRC is preceded by 16, so the receiver
    ''' cannot mistake it for a frame marker. The CRC covers the unescaped command and payload. len
    ''' returns the index of the final 4, one less than the frame length. For GET_VERSION with no
    ''' payload the frame is 01 10 01, then the two CRC bytes (escaped if needed), then 04.
    ''' </summary>
    Private Function STATUS_Create_TX_buf(ByVal command As Byte, ByVal payload() As Byte, ByVal paylen As Byte, ByRef len As UInt16) As Byte()
        Dim temp_bufffer(1000), tx_bufffer(1000) As Byte
        Dim i, crcL, crcH As Byte
        Dim crc As UInt16
        len = 0
        temp_bufffer(0) = 1  'header
        len = 1

        If command = 1 Or command = 16 Or command = 4 Then
            temp_bufffer(len) = &H10
            temp_bufffer(len + 1) = command
            len = len + 2
        Else
            temp_bufffer(len) = command
            len = len + 1
        End If

        ' paylen is a Byte, so a payload is at most 255 bytes. Even fully escaped, the frame fits
        ' in the 1001-byte buffer.
        If paylen > 0 Then
            For i = 0 To paylen - 1
                If payload(i) = 1 Or payload(i) = 16 Or payload(i) = 4 Then
                    temp_bufffer(len) = &H10
                    temp_bufffer(len + 1) = payload(i)
                    len = len + 2
                Else
                    temp_bufffer(len) = payload(i)
                    len = len + 1
                End If
            Next
        End If

        tx_bufffer(0) = command
        If paylen > 0 Then
            Buffer.BlockCopy(payload, 0, tx_bufffer, 1, paylen)
        End If

        ' tx_bufffer holds the command plus the raw payload, so the CRC does not depend on
        ' escaping.
        crc = calc_crc(tx_bufffer, paylen + 1)

        crcL = crc And &HFF
        If crcL = 1 Or crcL = 16 Or crcL = 4 Then
            temp_bufffer(len) = &H10
            temp_bufffer(len + 1) = crcL
            len = len + 2
        Else
            temp_bufffer(len) = crcL
            len = len + 1
        End If

        crcH = (crc >> 8) And &HFF
        If crcH = 1 Or crcH = 16 Or crcH = 4 Then
            temp_bufffer(len) = &H10
            temp_bufffer(len + 1) = crcH
            len = len + 2
        Else
            temp_bufffer(len) = crcH
            len = len + 1
        End If

        temp_bufffer(len) = 4  'END OF TRANSMISSION

        ' Trims the frame so it ends at the 4, and SendTo sends exactly these bytes.
        ReDim Preserve temp_bufffer(len)

        Return temp_bufffer
    End Function

    ''' <summary>
    ''' Sends a frame to STATUS_endpoint. It returns False when not connected, when SendTo throws,
    ''' or when SendTo reports 0 bytes sent.
    ''' </summary>
    Private Function STATUS_send_frame(ByVal data() As Byte) As Boolean
        Dim ret As UInt16
        If STATUS_connesso = True Then
            Try
                ret = STATUS_socket.SendTo(data, STATUS_endpoint)

            Catch ex As Exception

                Return False
            End Try
            If ret <> 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reverses STATUS_Create_TX_buf. It checks for the leading 1 and reads the command, which may
    ''' be escaped. It then copies bytes into payload until a bare 4, taking the byte after each 16
    ''' literally. The last two bytes before that 4 are the received CRC low and high bytes; they
    ''' are cleared from payload and paylen drops by 2. The CRC is recomputed over command plus
    ''' payload and compared. It returns False for a missing header or a CRC mismatch. payload must
    ''' be large enough for the unescaped data.
    ''' </summary>
    Private Function STATUS_Parse_RX_buf(ByVal data() As Byte, ByVal len_input As UInt16, ByRef command As Byte, ByRef payload() As Byte, ByRef paylen As UInt16) As Boolean
        Dim temp_buffer(1000) As Byte
        Dim crc_low_rec, crc_high_rec As Byte
        Dim i As UInt16
        Dim crc_high, crc_low, crc As UInt16
        paylen = 0
        If data(0) = 1 Then 'it is an header

            If data(1) <> &H10 Then
                command = data(1)
                i = 2
            Else
                command = data(2)
                i = 3
            End If

            Do While (i < len_input)

                If data(i) = &H10 Then
                    payload(paylen) = data(i + 1)
                    ' Skips the escape byte; with the i + 1 below, the loop moves past both bytes.
                    i = i + 1
                    paylen = paylen + 1
                Else
                    If data(i) <> 4 Then
                        payload(paylen) = data(i)
                        paylen = paylen + 1
                    Else 'mi hanno mandato un 4 nudo e crudo
                        ' A bare 4 ends the frame. For a received 01 05 AA 3C 71 04, payload is
                        ' AA, the CRC low byte is 3C, the high byte is 71, and paylen becomes 1.
                        crc_low_rec = payload(paylen - 2)
                        crc_high_rec = payload(paylen - 1)
                        payload(paylen - 2) = &H0
                        payload(paylen - 1) = &H0
                        paylen = paylen - 2
                        GoTo explicit_end
                    End If
                End If
                i = i + 1
            Loop
explicit_end:
            temp_buffer(0) = command
            Buffer.BlockCopy(payload, 0, temp_buffer, 1, paylen)
            crc = calc_crc(temp_buffer, paylen + 1)


            crc_low = crc And &HFF
            crc_high = ((crc >> 8) And &HFF)

            If (crc_high = crc_high_rec) And (crc_low = crc_low_rec) Then
                Return True
            Else

                Return False
            End If
        End If
        Return False

    End Function

    Public Function Scan_NI_products() As NI_devices
        Dim temp As New NI_devices
        Dim nicCollection As NetworkInterface()
        Dim DESIRED_IP_FOUND As Boolean
        nicCollection = NetworkInterface.GetAllNetworkInterfaces()
        temp.initialize()

        DESIRED_IP_FOUND = False
        For Each nic As NetworkInterface In nicCollection
            If (nic.OperationalStatus = OperationalStatus.Up) Then

                If ((nic.NetworkInterfaceType = NetworkInterfaceType.Ethernet) Or (nic.NetworkInterfaceType = NetworkInterfaceType.Wireless80211)) Then
                    DESIRED_IP_FOUND = False
                    Dim HeyYou As New Net.IPEndPoint(IPAddress.Broadcast, 30303)
                    Dim ipProperties As IPInterfaceProperties = nic.GetIPProperties()
                    If ipProperties.UnicastAddresses.Count > 0 Then

                        For Each addrInfo As UnicastIPAddressInformation In ipProperties.UnicastAddresses
                            If DESIRED_IP_FOUND = False Then
                                If (addrInfo.Address.AddressFamily = Sockets.AddressFamily.InterNetwork) And (IsIPInRange(addrInfo.Address, Net.IPAddress.Parse("10.0.0.0"), Net.IPAddress.Parse("10.255.255.255")) Or IsIPInRange(addrInfo.Address, Net.IPAddress.Parse("192.168.0.0"), Net.IPAddress.Parse("192.168.255.255"))) Then

                                    Dim HeyYou_me As New Net.IPEndPoint(addrInfo.Address, 30303)
                                    Dim socket = New Sockets.UdpClient(HeyYou_me)
                                    Dim tmp_buf() As Byte
                                    Dim i1 As UInt16

                                    socket.EnableBroadcast = True
                                    socket.MulticastLoopback = True

                                    Dim data() As Byte = Text.Encoding.ASCII.GetBytes("Northwind Equipment Discovery Tool. Who is there?")
                                    socket.Send(data, data.Length, HeyYou)
                                    Thread.Sleep(1000)
                                    Do While socket.Available > 0
                                        tmp_buf = socket.Receive(HeyYou_me)

                                        ' Replies whose first byte is &H4E are not recorded. Each
                                        ' one adds a 1 s pause before the queue is checked again.
                                        If tmp_buf(0) <> &H4E Then
                                            ' Fixed reply layout: MAC at bytes 1–6, IP at 10–13,
                                            ' hardware code at 17–20, version at 21–22, UDP port
                                            ' at 26–27, TCP port at 31–32 and serial at 36–43. A
                                            ' reply must therefore be at least 44 bytes long.
                                            temp.devices(temp.number).initialize()
                                            DESIRED_IP_FOUND = True
                                            For i1 = 0 To 5
                                                temp.devices(temp.number).mac_address(i1) = tmp_buf(i1 + 1)
                                            Next

                                            For i1 = 0 To 3
                                                temp.devices(temp.number).ip_address(i1) = tmp_buf(i1 + 10)
                                            Next
                                            For i1 = 0 To 3
                                                temp.devices(temp.number).HW_code(i1) = tmp_buf(i1 + 17)
                                            Next

                                            temp.devices(temp.number).pic_version_high = tmp_buf(21)
                                            temp.devices(temp.number).pic_version_low = tmp_buf(22)

                                            ' Ports are big-endian: bytes &H18 and &H5A give 24 *
                                            ' 256 + 90 = 6234.
                                            temp.devices(temp.number).UDP_port = tmp_buf(26) * 256 + tmp_buf(27)
                                            temp.devices(temp.number).TCP_port = tmp_buf(31) * 256 + tmp_buf(32)

                                            For i1 = 0 To 7
                                                temp.devices(temp.number).serial_number(i1) = tmp_buf(i1 + 36)
                                            Next
                                            temp.number = temp.number + 1
                                        Else
                                            Thread.Sleep(1000)
                                        End If
                                    Loop
                                    socket.Close()
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Next

        Return temp

    End Function
    ''' <summary>
    ''' Broadcasts a reset request carrying the 8-byte serial_number to port 30303, from a socket
    ''' bound to any address on the same port. Nothing is awaited and the function returns Nothing.
    ''' serial_number must hold at least 8 bytes.
    ''' </summary>
    Public Function Reset_NI_product(ByVal serial_number() As Byte)
        Dim HeyYou As New Net.IPEndPoint(IPAddress.Broadcast, 30303)
        Dim i As UInt16

        Dim HeyYou_me As New Net.IPEndPoint(Net.IPAddress.Any, 30303)
        Dim socket = New Sockets.UdpClient(HeyYou_me)

        Dim data() As Byte
        socket.EnableBroadcast = True
        socket.MulticastLoopback = True

        data = Text.Encoding.ASCII.GetBytes("Northwind Equipment Reset Command")
        ' The message is 33 characters, indices 0–32. ReDim to upper bound 41 leaves room for the
        ' serial at 33–40 and one trailing zero byte.
        ReDim Preserve data(data.Length + 8)
        For i = 0 To 7
            data(33 + i) = serial_number(i + 0)
        Next
        socket.Send(data, data.Length, HeyYou)

        socket.Close()

    End Function
    Private Function IsIPInRange(ByVal ip As IPAddress, ByVal ipStart As IPAddress, ByVal ipEnd As IPAddress) As Boolean
        Dim ipBytes = ip.GetAddressBytes().Reverse().ToArray()
        Dim ipStartBytes = ipStart.GetAddressBytes().Reverse().ToArray()
        Dim ipEndBytes = ipEnd.GetAddressBytes().Reverse().ToArray()
        Dim ipVal As UInt32 = BitConverter.ToUInt32(ipBytes, 0)     '<-- convert byte array to UInteger
        Dim ipStartVal As UInt32 = BitConverter.ToUInt32(ipStartBytes, 0)
        Dim ipEndVal As UInt32 = BitConverter.ToUInt32(ipEndBytes, 0)
        Return (ipVal >= ipStartVal) And (ipVal <= ipEndVal)
    End Function


    ''' <summary>
    ''' Tells the bootloader to start the application. Like STATUS_Reboot_Board, it only sends and
    ''' does not wait for a reply.
    ''' </summary>
    Public Function STATUS_Start_App() As Boolean
        Dim tx_len As Byte
        Dim temp_buf(30) As Byte
        Dim tmp_buf() As Byte

        If STATUS_connesso = True Then
            temp_buf = STATUS_Create_TX_buf(RUN_APPLICATION, tmp_buf, 0, tx_len)
            If STATUS_send_frame(temp_buf) = True Then
                Return True
            Else

                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends sixteen address bytes, in the order IP, netmask, gateway, DNS, as a CHANGE_USER_IP
    ''' frame, then waits 500 ms and reads one reply. Each argument must be 0–255 to fit its byte.
    ''' Any reply with a valid CRC counts as success, and a timeout gives False.
    ''' </summary>
    Public Function STATUS_Change_User_IP(ByVal ip1 As UInt32, ByVal ip2 As UInt32, ByVal ip3 As UInt32, ByVal ip4 As UInt32, ByVal nm1 As UInt32, ByVal nm2 As UInt32, ByVal nm3 As UInt32, ByVal nm4 As UInt32, ByVal gw1 As UInt32, ByVal gw2 As UInt32, ByVal gw3 As UInt32, ByVal gw4 As UInt32, ByVal dns1 As UInt32, ByVal dns2 As UInt32, ByVal dns3 As UInt32, ByVal dns4 As UInt32)
        Dim temp_buf(30) As Byte
        Dim tmp_data(32), data1(512) As Byte
        Dim ricevuti As Byte
        Dim ret As Integer
        Dim tx_len As UInt16
        Dim old_command As Byte

        If STATUS_connesso = True Then


            data1(0) = ip1
            data1(1) = ip2
            data1(2) = ip3
            data1(3) = ip4

            data1(4) = nm1
            data1(5) = nm2
            data1(6) = nm3
            data1(7) = nm4

            data1(8) = gw1
            data1(9) = gw2
            data1(10) = gw3
            data1(11) = gw4

            data1(12) = dns1
            data1(13) = dns2
            data1(14) = dns3
            data1(15) = dns4
            temp_buf = STATUS_Create_TX_buf(CHANGE_USER_IP, data1, 16, ricevuti)
            If STATUS_send_frame(temp_buf) = True Then

                Try
                    Thread.Sleep(500)
                    ret = STATUS_socket.ReceiveFrom(tmp_data, STATUS_endpoint)
                    ricevuti = ret
                    If STATUS_Parse_RX_buf(tmp_data, ricevuti, old_command, data1, tx_len) = True Then
                        Return True
                    End If
                Catch ex As Exception
                    Return False
                End Try

            Else
                Return False
            End If

        Else
            Return False
        End If
        Return False

    End Function

    ''' <summary>
    ''' Sends STROBE_POWER_SUPPLY with no payload and returns True once the datagram is sent; no
    ''' reply is read.
    ''' </summary>
    Public Function STATUS_Strobe_FPGA_Power_Supply()
        Dim temp_buf(30) As Byte
        Dim data1(4096) As Byte
        Dim tx_len As UInt16

        If STATUS_connesso = True Then
            temp_buf = STATUS_Create_TX_buf(STROBE_POWER_SUPPLY, data1, 0, tx_len)
            If STATUS_send_frame(temp_buf) = True Then

                Try

                    Return True


                Catch ex As Exception

                    Return False
                End Try

            Else
                Return False
            End If

        Else
            Return False
        End If

    End Function
End Class

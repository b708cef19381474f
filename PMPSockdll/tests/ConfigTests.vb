' The configuration table jobs: STATUS_Write_Conf, STATUS_Read_Conf, STATUS_Erase_Conf, STATUS_Change_User_IP.
Public Class ConfigTests
    Inherits WithBoard

    ''' <summary>
    ''' Reading through a second Sock_PMP makes the values come from the board's table and not from
    ''' fields left set on pmp.
    ''' </summary>
    Private Function ReadBack() As Sock_PMP
        Dim reader As New Sock_PMP()
        Assert.True(reader.STATUS_Open_Connection("127.0.0.1", board.UdpPort))
        Assert.True(reader.STATUS_Read_Conf())
        Return reader
    End Function

    Private Shared Function Text(chars As Char()) As String
        ' The name arrays are padded with NULs, so the text is cut at the first one: "DPP23"
        ' followed by a NUL gives "DPP23".
        Return New String(chars).Split(ChrW(0))(0)
    End Function

    Private Shared Function Numbers(s As Sock_PMP) As UInt32()
        With s
            ' All 18 numeric fields are compared in order, so a field stored at the wrong place in
            ' the table fails the comparison.
            Return {.Board_IP_Address, .Board_NetMask, .Board_IP_Gateway, .Board_IP_PriDNS, .Board_MAC_Address_1,
                .Board_MAC_Address_2, .Board_UDP_Port, .Board_HW_Code_Number, .Board_HW_Revision, .Board_Bootloader_Delay,
                .Board_HW_serial_number1, .Board_HW_serial_number2, .Board_TCP_Port, .Board_Default_IP_Address,
                .Board_Activation_IP_address, .Board_Activation_Date, .Board_Activation_Time, .Board_Activation_SW_version}
        End With
    End Function

    <Fact>
    Public Sub WrittenTableReadsBackOnAnotherSockPmp()
        OpenManagement()
        With pmp
            .Board_IP_Address = &HC0A80A02UI : .Board_NetMask = &HFFFFFF00UI : .Board_IP_Gateway = &HC0A80A01UI
            .Board_IP_PriDNS = &H8080808UI : .Board_MAC_Address_1 = &H4212345UI : .Board_MAC_Address_2 = &H67890000UI
            .Board_UDP_Port = 7001 : .Board_HW_Code_Number = &HF1CA600DUI : .Board_HW_Revision = 3
            .Board_Bootloader_Delay = 5 : .Board_HW_serial_number1 = &H80A1B2C3UI : .Board_HW_serial_number2 = &HD4E5F6FFUI
            .Board_TCP_Port = 9001 : .Board_Default_IP_Address = &HC0A8017BUI : .Board_Activation_IP_address = &H5DB8D822UI
            .Board_Activation_Date = 20261214 : .Board_Activation_Time = 134500 : .Board_Activation_SW_version = &H1020304UI
            .Board_Friendly_Name = "Panel 7".ToCharArray()
            .Board_Activation_User_Name = "alice".ToCharArray()
            .Board_Activation_SW_name = "Acquire".ToCharArray()
        End With
        Assert.True(pmp.STATUS_Write_Conf())
        Dim r = ReadBack()
        Assert.Equal(Numbers(pmp), Numbers(r))
        Assert.Equal({"Panel 7", "alice", "Acquire"}, {Text(r.Board_Friendly_Name), Text(r.Board_Activation_User_Name), Text(r.Board_Activation_SW_name)})
        ' Board_SNString is also filled by STATUS_Read_Conf, with 8 characters.
        Assert.Equal(8, r.Board_SNString.Length)
    End Sub

    <Fact>
    Public Sub ChangedUserIpReadsBack()
        OpenManagement()
        Assert.True(pmp.STATUS_Change_User_IP(10, 1, 2, 3, 255, 255, 0, 0, 10, 1, 0, 1, 10, 1, 0, 53))
        Dim r = ReadBack()
        Assert.Equal({&HA010203UI, &HFFFF0000UI, &HA010001UI, &HA010035UI}, {r.Board_IP_Address, r.Board_NetMask, r.Board_IP_Gateway, r.Board_IP_PriDNS})
    End Sub

    <Fact>
    Public Sub ErasedTableReadsAllOnes()
        ' The board's table starts as all ones, so zeroing it first makes the all-ones readback
        ' prove that the erase happened.
        Array.Clear(board.Table)
        OpenManagement()
        Assert.True(pmp.STATUS_Erase_Conf())
        Assert.Equal(&HFFFFFFFFUI, ReadBack().Board_IP_Address)
    End Sub

    <Fact>
    Public Sub FriendlyNameInABlockWithEscapedCrcReadsBack()
        OpenManagement()
        ' The trailing NUL ends the name in the table, and Text cuts the readback there.
        pmp.Board_Friendly_Name = ("DPP23" & ChrW(0)).ToCharArray()
        Assert.True(pmp.STATUS_Write_Conf())
        Assert.Equal("DPP23", Text(ReadBack().Board_Friendly_Name))
    End Sub
End Class

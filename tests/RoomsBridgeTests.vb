Imports System.Net.Sockets

Public Class RoomsBridgeTests
    Private Const SOH As String = ChrW(1)
    Private Const STX As String = ChrW(2)
    Private Const ETX As String = ChrW(3)
    Private Const EOT As String = ChrW(4)

    <Fact>
    Public Sub GuestEnquiryGivesTheGuestOrTheError()
        ' Runs Form1 with the Rooms interface on the serial line named by IPBRIDGE_COMPORT.
        Using objRunner As New cFormRunner()
            Dim objFound As cPoslinkRoomsPacket.cGuestEnquiry = objRunner.GuestEnquiry("101")
            Assert.False(objFound.m_bError)
            Assert.Single(objFound.m_arrRoomInfo)
            Assert.Equal("1", objFound.m_arrRoomInfo(0).m_szFolioID)
            Assert.Equal("John Smith", objFound.m_arrRoomInfo(0).m_szName)

            Dim objUnknown As cPoslinkRoomsPacket.cGuestEnquiry = objRunner.GuestEnquiry("999")
            Assert.True(objUnknown.m_bError)
            Assert.Equal("Invalid Room Number", objUnknown.m_szError)
            ' An error answer leaves m_arrRoomInfo as Nothing, not as an empty array.
            Assert.Null(objUnknown.m_arrRoomInfo)
        End Using
    End Sub

    <Fact>
    Public Sub RoomChargeGivesACheckNumberWithinTheCreditLimit()
        Using objRunner As New cFormRunner()
            ' RoomCharge sends 11.50 of items plus 0.50 tax and 0.50 service, 12.50 in all. The
            ' answer carries a six-digit check number and echoes the transaction number.
            Dim objCharged As cPoslinkRoomsPacket.cRoomCharge = objRunner.RoomCharge("101", 12.5, 42)
            Assert.False(objCharged.m_bError)
            Assert.Matches("^\d{6}$", objCharged.m_szCheckNo)
            Assert.Equal(42L, objCharged.m_lTransNo)

            ' Room 105 charged 60 is answered with the No Credit status and its text.
            Dim objRefused As cPoslinkRoomsPacket.cRoomCharge = objRunner.RoomCharge("105", 60, 43)
            Assert.True(objRefused.m_bError)
            Assert.Equal("No Credit", objRefused.m_szError)
        End Using
    End Sub

    <Fact>
    Public Sub HeartBeatGivesLinkAlive()
        Using objRunner As New cFormRunner()
            Dim objAnswer As cPoslinkRoomsPacket.cHeartBeatEnq = objRunner.HeartBeat()
            Assert.False(objAnswer.m_bError)
            Assert.Equal("Link Alive", objAnswer.m_szError)

            ' Two packets that arrive in one read each get their answer.
            Dim objBeat As New cPoslinkRoomsPacket.cHeartBeatEnq()
            objBeat.m_iTimeOutSeconds = 5
            Using objClient As New TcpClient("127.0.0.1", cFormRunner.LISTEN_PORT)
                ' Both packets go in one write, each ended by vbLf, so the form must split what it
                ' reads at vbLf and answer each in turn.
                Dim arrPackets() As Byte = Text.Encoding.Default.GetBytes(objBeat.PosLinkSendString() & vbLf & objBeat.PosLinkSendString() & vbLf)
                objClient.ReceiveTimeout = 10000
                objClient.GetStream().Write(arrPackets, 0, arrPackets.Length)
                Dim objReader As New IO.StreamReader(objClient.GetStream(), Text.Encoding.Default)
                For i As Integer = 1 To 2
                    objAnswer = New cPoslinkRoomsPacket.cHeartBeatEnq()
                    ' Each answer is one line, so ReadLine takes exactly one.
                    objAnswer.DecodeResponseToPosLink(objReader.ReadLine())
                    Assert.Equal("Link Alive", objAnswer.m_szError)
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownTagGetsNoAnswer()
        Using objRunner As New cFormRunner()
            ' The tag is what comes before ETX. An unknown tag gets no answer, so Send gives
            ' Nothing after its 2 s timeout, and the form shows a status line instead.
            Assert.Null(objRunner.Send("X" & ETX & "101", 2000))
            Assert.NotNull(objRunner.WaitForStatus("Unknown Packet Tag: X"))
        End Using
    End Sub

    <Fact>
    Public Sub ASerialLineThatCannotBeOpenedStillAnswersThePos()
        ' A port name that cannot exist makes opening the serial line fail.
        Using objRunner As New cFormRunner("/dev/ipbridge-no-such-port")
            Dim objAnswer As cPoslinkRoomsPacket.cGuestEnquiry = objRunner.GuestEnquiry("101")
            Assert.True(objAnswer.m_bError)
            Assert.NotEmpty(objAnswer.m_szError)
            ' The POS gets the same error text that follows the port name in the form's status
            ' line.
            Assert.Equal("Failed To Connect To /dev/ipbridge-no-such-port: " & objAnswer.m_szError, objRunner.WaitForStatus("Failed To Connect"))
        End Using
    End Sub

    <Fact>
    Public Sub RoomsDataStringFramesEachRequestWithItsCheckSum()
        Dim objEnq As New cPoslinkRoomsPacket.cGuestEnquiry()
        objEnq.m_szRoomNo = "101"
        objEnq.m_iEcrNo = 2
        objEnq.m_iPortNo = 1
        Dim szEnq As String = objEnq.RoomsDataString()
        ' Fields are fixed width, padded with spaces or zeros, and framed by SOH, STX, ETX,
        ' checksum and EOT. The length check catches any field that changes width.
        Assert.Equal(SOH & "012000ID#2        " & STX & "01 101 " & Space(12) & "0001" & ETX & "067F" & EOT, szEnq)
        Assert.Equal(49, szEnq.Length)

        Dim objCharge As New cPoslinkRoomsPacket.cRoomCharge()
        objCharge.m_szRoomNo = "101"
        objCharge.m_iEcrNo = 2
        objCharge.m_iPortNo = 1
        objCharge.m_bRetry = True
        objCharge.m_lTransNo = 42
        objCharge.m_iGuestNumber = 3
        objCharge.m_dCatTotal1 = 10
        objCharge.m_dCatTotal2 = 2.5
        objCharge.m_dCalcServiceCharge = 1.25
        objCharge.m_dTaxTotal = 0.75
        Dim szCharge As String = objCharge.RoomsDataString()
        ' Amounts are in hundredths over eight digits: 10 is 00001000, 2.5 is 00000250, a zero
        ' field is 00000000, service 1.25 is 00000125 and tax 0.75 is 00000075.
        Assert.Equal(SOH & "012000ID#2        " & STX & "02R001000042001016101 " & Space(18) & "00003000" &
                     "00001000000002500000000000000125" & "00000075" & New String("0"c, 43) & "N 000042" & ETX & "1C53" & EOT, szCharge)
        Assert.Equal(165, szCharge.Length)

        ' A heart beat with nothing set carries only a blank header and its message type.
        Assert.Equal(SOH & Space(18) & STX & "09" & ETX & "02AF" & EOT, New cPoslinkRoomsPacket.cHeartBeatEnq().RoomsDataString())
    End Sub

    <Fact>
    Public Sub GuestEnquiryDecodesEveryInterfaceStatus()
        ' Each case gives the message type, the status and the expected text. A reply whose type
        ' is not the enquiry's own 01 gives Invalid Msg Type. A status with no known text gives
        ' Unknown Status with its code.
        For Each arrCase As String() In {({"01", "02", "Invalid Room Number"}), ({"01", "03", "Vacant Room"}), ({"01", "04", "Occupied but checked out"}),
                                         ({"01", "05", "No Credit"}), ({"01", "07", "Unknown Status 07"}), ({"02", "01", "Invalid Msg Type 02"})}
            Dim objEnq As New cPoslinkRoomsPacket.cGuestEnquiry()
            objEnq.DecodeInterfaceResponse(STX & arrCase(0) & arrCase(1) & ETX)
            Assert.True(objEnq.m_bError)
            Assert.Equal(arrCase(2), objEnq.m_szError)
        Next
    End Sub

    <Fact>
    Public Sub RoomChargeDecodesEveryInterfaceStatus()
        For Each arrCase As String() In {({"02", "02", "Invalid Room Number"}), ({"02", "03", "Vacant Room"}), ({"02", "04", "Occupied but checked out"}),
                                         ({"02", "05", "No Credit"}), ({"02", "07", "Unknown Status 07"}), ({"01", "01", "Invalid Msg Type 01"})}
            Dim objCharge As New cPoslinkRoomsPacket.cRoomCharge()
            ' The check number after the status is not kept when the reply is an error.
            objCharge.DecodeInterfaceResponse(STX & arrCase(0) & arrCase(1) & "000123" & ETX)
            Assert.True(objCharge.m_bError)
            Assert.Equal(arrCase(2), objCharge.m_szError)
            Assert.Equal(String.Empty, objCharge.m_szCheckNo)
        Next
    End Sub

    <Fact>
    Public Sub HeartBeatDecodesEveryInterfaceStatus()
        ' For heart beats, each listed status, even a request from the interface, is reported with
        ' m_bError set.
        For Each arrCase As String() In {({"09", "01", "Request room update"}), ({"09", "02", "Perform a catch-up posting sequence"}),
                                         ({"09", "09", "Go Off-line"}), ({"09", "07", "Unknown Status 07"}), ({"01", "00", "Invalid Msg Type 01"})}
            Dim objBeat As New cPoslinkRoomsPacket.cHeartBeatEnq()
            objBeat.DecodeInterfaceResponse(STX & arrCase(0) & arrCase(1) & ETX)
            Assert.True(objBeat.m_bError)
            Assert.Equal(arrCase(2), objBeat.m_szError)
        Next
    End Sub
End Class

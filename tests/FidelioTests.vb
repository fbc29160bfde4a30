''' <summary>
''' Checks the Fidelio side of the bridge in two ways. First, Form1 runs under cFormRunner with
''' InterfaceType set to Fidelio, and guest enquiries, room charges and heart beats go from a TCP
''' client to the interface and back. Second, the tests call cFidelioCommand directly, checking how
''' it builds and reads pipe-separated records and their XML form. Decode stores each segment as a
''' two-character code plus a value, and lookups by code ignore case. Both "fidelio" and "Fidelio"
''' are expected to select this interface.
''' </summary>
Public Class FidelioTests
    Private Const STX As String = ChrW(2)
    Private Const ETX As String = ChrW(3)

    <Fact>
    Public Sub HeartBeatIsLinkAliveAfterTheLinkStarts()
        Using objRunner As New cFormRunner(szInterfaceType:="fidelio")
            ' The heart beat is only sent once the form reports the link as alive.
            Assert.NotNull(objRunner.WaitForStatus("Fidelio Link Alive"))
            Dim objAnswer As cPoslinkRoomsPacket.cHeartBeatEnq = objRunner.HeartBeat()
            Assert.False(objAnswer.m_bError)
            Assert.Equal("Link Alive", objAnswer.m_szError)
        End Using
    End Sub

    <Fact>
    Public Sub GuestEnquiryGivesEachGuestOfTheRoomOrTheError()
        Using objRunner As New cFormRunner(szInterfaceType:="Fidelio")
            Dim objFound As cPoslinkRoomsPacket.cGuestEnquiry = objRunner.GuestEnquiry("102")
            Assert.False(objFound.m_bError)
            ' Room 102 has two folios, and they must come back in this order.
            Assert.Equal({"2:Mary Jones", "3:Peter Jones"}, objFound.m_arrRoomInfo.Select(Function(r) r.m_szFolioID & ":" & r.m_szName))

            Dim objUnknown As cPoslinkRoomsPacket.cGuestEnquiry = objRunner.GuestEnquiry("999")
            Assert.True(objUnknown.m_bError)
            Assert.Equal("Invalid Room Number", objUnknown.m_szError)
        End Using
    End Sub

    <Fact>
    Public Sub RoomChargeIsPostedWithinTheCreditLimit()
        Using objRunner As New cFormRunner(szInterfaceType:="Fidelio")
            Dim objCharged As cPoslinkRoomsPacket.cRoomCharge = objRunner.RoomCharge("101", 12.5, 77)
            Assert.False(objCharged.m_bError)
            Assert.Equal("77", objCharged.m_szCheckNo)

            Dim objRefused As cPoslinkRoomsPacket.cRoomCharge = objRunner.RoomCharge("105", 60, 78)
            Assert.True(objRefused.m_bError)
            Assert.Equal("No Credit", objRefused.m_szError)
        End Using
    End Sub

    <Fact>
    Public Sub SendStringFramesTheRecordWithItsBcc()
        Dim objCmd As New cFidelioCommand()
        objCmd.InitLinkRecordMsg(3)
        ' SendString frames the record with STX and ETX and puts its BCC character after ETX.
        Assert.Equal(STX & "LR|RIPA|FLRNASDATICTSOWSP#|" & ETX & ChrW(11), objCmd.SendString())
    End Sub

    <Fact>
    Public Sub DecodeSplitsFieldsAndDropsShortSegments()
        Dim objCmd As New cFidelioCommand()
        objCmd.Decode("PL|RN101|G#1|X||GNAnn|")
        ' Of the six segments, "X" and the empty one are dropped, while "PL" is kept with an empty
        ' value.
        Assert.Equal({"PL", "RN", "G#", "GN"}, {"PL", "RN", "G#", "GN", "X"}.Where(Function(c) objCmd.GetStringArray(c).Count > 0))
        Assert.Equal("101", objCmd.GetString("rn"))
        Assert.Equal("Ann", objCmd.GetString("GN"))
        Assert.Equal(String.Empty, objCmd.GetString("PL"))
    End Sub

    <Fact>
    Public Sub GetArrayStringCountsOnlyMatchingCodesIgnoringCase()
        Dim objCmd As New cFidelioCommand()
        objCmd.Decode("PL|gnAnn|G#1|GNBob|")
        Assert.Equal("Ann", objCmd.GetArrayString("GN", 0))
        Assert.Equal("Bob", objCmd.GetArrayString("gn", 1))
        ' The index counts only segments with a matching code, so G#1 between them does not push
        ' "Bob" to index 2. Asking past the last match gives an empty string.
        Assert.Equal(String.Empty, objCmd.GetArrayString("GN", 2))
    End Sub

    <Fact>
    Public Sub XMLSendStringTakesOnlyFieldsWithAnXMLName()
        Dim objCmd As New cFidelioCommand()
        objCmd.AddCommand("RN", "101", "RoomNum")
        ' An empty XML name keeps PT out of the XML form only; it still goes into the pipe record.
        objCmd.AddCommand("PT", "C", String.Empty)
        objCmd.AddCommand("G#", "1", "GuestNum")
        Assert.Equal(STX & "<PostRequest RoomNum=""101"" GuestNum=""1""/>" & ETX, objCmd.XMLSendString("PostRequest"))

        ' A quote, angle bracket or ampersand from the POS stays inside its attribute.
        objCmd.AddCommand("GN", "O""Neil <& Co>", "GuestName")
        Dim szXML As String = objCmd.XMLSendString("PostRequest")
        Dim objDecoded As New cFidelioCommand()
        ' Substring strips the STX and ETX before decoding.
        objDecoded.DecodeXML(szXML.Substring(1, szXML.Length - 2))
        Assert.Equal({"101", "1", "O""Neil <& Co>"}, {objDecoded.GetString("RoomNum"), objDecoded.GetString("GuestNum"), objDecoded.GetString("GuestName")})
    End Sub

    <Fact>
    Public Sub DecodeXMLReadsTopLevelAndChildAttributes()
        Dim objCmd As New cFidelioCommand()
        objCmd.DecodeXML("<LinkAlive Date=""261216""><Child Time=""120000""><Deeper Depth=""2""/></Child></LinkAlive>")
        Assert.Equal("261216", objCmd.GetString("Date"))
        Assert.Equal("120000", objCmd.GetString("Time"))
        ' Only attributes of the root and its direct children are read, so Depth on the grandchild
        ' is not found.
        Assert.Equal(String.Empty, objCmd.GetString("Depth"))
    End Sub

    <Fact>
    Public Sub InitPostingEnquiryLeavesOutZeroSubTotalsAndNoCheckNumber()
        Dim arrItems As New SortedList()
        arrItems.Add(1, New cFidelioCommand.cRoomChargeItem(1, 10))
        arrItems.Add(2, New cFidelioCommand.cRoomChargeItem(2, 0))
        arrItems.Add(3, New cFidelioCommand.cRoomChargeItem(3, 2.5))
        Dim objCmd As New cFidelioCommand()
        ' Items 1 to 3 total 10 + 0 + 2.5 = 12.50, written as TA1250, and S2 is left out because
        ' it is zero. The site ID "SITE12" is expected to be cut to five characters, and
        ' workstation 120 to appear as 99. Check number 0 leaves out C#.
        objCmd.InitPostingEnquiry("SITE12", 120, 5, "1", "101", 0, arrItems)
        Dim szRecord As String = objCmd.SendString()
        Assert.Contains("|SOSITE1|WS99|", szRecord)
        Assert.Contains("|TA1250|S11000|S3250|PTC|", szRecord)
        Assert.DoesNotContain("|S2", szRecord)
        Assert.DoesNotContain("|C#", szRecord)

        objCmd.InitPostingEnquiry("SITE1", 1, 5, "1", "101", 8, arrItems)
        ' A non-zero check number appears as C# right after the total.
        Assert.Contains("|TA1250|C#8|S1", objCmd.SendString())
    End Sub
End Class

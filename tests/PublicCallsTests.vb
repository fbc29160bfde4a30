Imports System.Globalization
Imports System.Net.Sockets

Public Class PublicCallsTests
    <Fact>
    Public Sub ASingleSessionAnswersOnePacketWithAckAndCloses()
        Dim objServer As New cSimpleTCPServer()
        Dim szReceived As String = Nothing
        objServer.Terminator = vbLf
        ' With LoopUntilDisconnect off, the session handles one packet ending in Terminator and
        ' then closes the connection.
        objServer.LoopUntilDisconnect = False
        ' e.Data holds the packet without its terminator.
        AddHandler objServer.OnPacketsReceived, Sub(sender, e) szReceived = e.Data
        ' This port is next to Form1's and used only by this server.
        Assert.True(objServer.Start(cFormRunner.LISTEN_PORT + 1))
        Try
            Using objClient As New TcpClient("127.0.0.1", cFormRunner.LISTEN_PORT + 1)
                Dim arrPacket() As Byte = Text.Encoding.Default.GetBytes("PING" & vbLf)
                objClient.ReceiveTimeout = 10000
                objClient.GetStream().Write(arrPacket, 0, arrPacket.Length)
                ' ReadToEnd returns once the session has closed the connection.
                Assert.Equal(ChrW(6) & vbLf, New IO.StreamReader(objClient.GetStream(), Text.Encoding.Default).ReadToEnd())
            End Using
            Assert.Equal("PING", szReceived)
        Finally
            ' Stopping frees the port for later tests even when an assert fails.
            objServer.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub StartFullScreenTakesTheFormsMenuAndBoxesAway()
        Using objForm As New Form()
            objForm.Menu = New MainMenu()
            NativeMethods.StartFullScreen(objForm)
            Assert.Null(objForm.Menu)
            Assert.False(objForm.MinimizeBox)
            Assert.False(objForm.MaximizeBox)
            Assert.False(objForm.ControlBox)
        End Using
    End Sub

    <Fact>
    Public Sub ShortestTimeoutIntervalIs27WithoutAPowerKey()
        Assert.Equal(27, NativeMethods.ShortestTimeoutInterval())
    End Sub

    <Fact>
    Public Sub ResourceLoadersGiveTheBytesOrNothing()
        Dim objAssembly As Reflection.Assembly = GetType(PublicCallsTests).Assembly
        ' The embedded resource is named by default namespace and file name and holds the ASCII
        ' text "IPBridge". An unknown name gives Nothing rather than an exception.
        Assert.Equal(Text.Encoding.ASCII.GetBytes("IPBridge"), NativeMethods.LoadFromEmbeddedResourceAsByteArray("IPBridge.Tests.TestResource.txt", objAssembly))
        Assert.Null(NativeMethods.LoadFromEmbeddedResourceAsByteArray("IPBridge.Tests.Missing.txt", objAssembly))
        ' An empty item name and a Nothing culture each give Nothing.
        Assert.Null(NativeMethods.LoadFromResourceAsByteArray("IPBridge.Tests.Resources", String.Empty, objAssembly, CultureInfo.InvariantCulture))
        Assert.Null(NativeMethods.LoadFromResourceAsByteArray("IPBridge.Tests.Resources", "Item", objAssembly, Nothing))
    End Sub

    <Fact>
    Public Sub NativeCallsWithoutTheirDllsFailQuietly()
        ' Where these system libraries are absent, each call must return its failure value or do
        ' nothing rather than throw. DeleteObject must also leave the handle it was given
        ' unchanged.
        Dim hObject As New IntPtr(1234)
        Assert.False(NativeMethods.DeleteObject(hObject))
        Assert.Equal(New IntPtr(1234), hObject)
        Assert.Equal(0, NativeMethods.WakeUpScreen())
        Assert.Equal(0, NativeMethods.TurnoffScreen())
        NativeMethods.HideTaskbar()
        NativeMethods.ShowTaskbar()
        NativeMethods.HideStartButton()
        NativeMethods.ShowStartButton()
        Assert.Equal(String.Empty, NativeMethods.GetPlatformType())
    End Sub

    <Fact>
    Public Sub AddItemAddsToTheCategoryOfItsPostingCode()
        Dim objCharge As New cPoslinkRoomsPacket.cRoomCharge()
        ' The posting code, the last argument, picks the category. Cake has 1 as its first
        ' argument yet goes to category 3. The unknown code "9" adds its 8 to category 1, giving 1
        ' + 8 = 9 there, and category 4 stays 0.
        objCharge.AddItem(1, 1, 1D, "Soup", "1")
        objCharge.AddItem(2, 1, 2D, "Wine", "2")
        objCharge.AddItem(1, 1, 4D, "Cake", "3")
        objCharge.AddItem(1, 1, 8D, "Other", "9")
        Assert.Equal({9.0, 2.0, 4.0, 0.0}, {objCharge.m_dCatTotal1, objCharge.m_dCatTotal2, objCharge.m_dCatTotal3, objCharge.m_dCatTotal4})
    End Sub

    <Fact>
    Public Sub RoomChargePacketCarriesEveryField()
        Dim objCharge As New cPoslinkRoomsPacket.cRoomCharge()
        objCharge.m_szRoomNo = "101"
        objCharge.m_iEcrNo = 2
        objCharge.m_iPortNo = 3
        objCharge.m_bRetry = True
        objCharge.m_szSiteID = "SITE1"
        objCharge.m_szAreaID = "BAR"
        objCharge.m_lClerkID = 4
        objCharge.m_iTimeOutSeconds = 5
        objCharge.m_lTransNo = 6
        objCharge.m_iGuestNumber = 7
        objCharge.m_dCatTotal1 = 8.5
        objCharge.m_dCatTotal2 = 9.25
        objCharge.m_dCatTotal3 = 10.75
        objCharge.m_dTaxTotal = 11.5
        objCharge.m_dCalcServiceCharge = 12.5
        objCharge.m_iCheckNo = 13
        objCharge.m_iTenderKey = 14
        objCharge.m_dMediaTotal = 15.5
        objCharge.m_szExpDate = "1227"
        objCharge.m_szFolioData = "folio"
        objCharge.m_dDiscTotal = 16.5
        Dim objDecoded As New cPoslinkRoomsPacket.cRoomCharge()
        ' Comparing the two send strings shows every field survived the round trip. Retry and one
        ' category total are also checked on their own.
        objDecoded.DecodePacketFromPosLink(objCharge.PosLinkSendString())
        Assert.Equal(objCharge.PosLinkSendString(), objDecoded.PosLinkSendString())
        Assert.True(objDecoded.m_bRetry)
        Assert.Equal(10.75, objDecoded.m_dCatTotal3)
    End Sub

    <Fact>
    Public Sub GuestEnquiryAnswerWithTwoRoomsIsAppendedOnEachDecode()
        Dim objBridge As New cPoslinkRoomsPacket.cGuestEnquiry()
        objBridge.m_szError = String.Empty
        ' The bridge side fills m_szError and m_arrRoomInfo, and ResponseToPosLink turns them into
        ' the line sent to the POS.
        objBridge.m_arrRoomInfo = {New cPoslinkRoomsPacket.cGuestEnquiry.cRoomInfo(), New cPoslinkRoomsPacket.cGuestEnquiry.cRoomInfo()}
        objBridge.m_arrRoomInfo(0).m_szFolioID = "2"
        objBridge.m_arrRoomInfo(0).m_szName = "Mary Jones"
        objBridge.m_arrRoomInfo(1).m_szFolioID = "3"
        objBridge.m_arrRoomInfo(1).m_szName = "Peter Jones"
        Dim objPos As New cPoslinkRoomsPacket.cGuestEnquiry()
        objPos.DecodeResponseToPosLink(objBridge.ResponseToPosLink)
        Assert.Equal({"2:Mary Jones", "3:Peter Jones"}, objPos.m_arrRoomInfo.Select(Function(r) r.m_szFolioID & ":" & r.m_szName))
        ' DecodeResponseToPosLink appends to m_arrRoomInfo instead of replacing it, so a second
        ' decode of two rooms gives four. Each answer therefore needs a fresh object to hold only
        ' its own rooms.
        objPos.DecodeResponseToPosLink(objBridge.ResponseToPosLink)
        Assert.Equal(4, objPos.m_arrRoomInfo.Length)
        Assert.Equal("Peter Jones", objPos.m_arrRoomInfo(3).m_szName)
    End Sub
End Class

Imports System.IO.Ports

''' <summary>
''' The main window. It listens for POS terminals, bridges each packet to the PMS over the
''' serial link, as Rooms frames or as Fidelio records, and shows every step as a status line.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' STX and ETX frame every reply that GetReply waits for. ETX also splits the tag off the front
    ''' of a POS packet.
    ''' </summary>
    Private Const STX As String = ChrW(2)
    Private Const ETX As String = ChrW(3)
    ''' <summary>
    ''' Used only for the alive exchange at startup. Requests use the timeout carried by their own
    ''' packet.
    ''' </summary>
    Private Const LINK_TIMEOUT_SECONDS As Integer = 5

    ''' <summary>
    ''' WithEvents lets the Handles clauses bind the server's events. Those events can arrive off
    ''' the UI thread, since accepted clients are served from the listen thread the server starts.
    ''' </summary>
    Private WithEvents m_objServer As cSimpleTCPServer
    Private m_objController As cController
    ' Requests from several POS sessions take turns on the one serial line.
    Private ReadOnly m_objSerialLock As New Object
    ''' <summary>
    ''' Read once at load, case-insensitively. For each request it chooses between the Rooms frame
    ''' path and the Fidelio record path.
    ''' </summary>
    Private m_bFidelio As Boolean
    ''' <summary>
    ''' Incremented only inside FidelioGuestEnquiry, under the serial lock. It starts at 0 each run,
    ''' so the first enquiry sends 1.
    ''' </summary>
    Private m_iPostingNo As Integer
    ''' <summary>
    ''' Always ends in exactly one backslash: "C:\App" and "C:\App\" both become "C:\App\".
    ''' </summary>
    Private m_szAppPath As String

    ''' <summary>
    ''' The controller is created and connected before the TCP server starts, so no POS request can
    ''' reach a Nothing m_objController. A failed connect still starts the server; later sends then
    ''' try Exchange's reconnect.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        m_szAppPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "\"
        cLog.LogToIP = My.Settings.LogToIP
        Call cLog.ClearOldLogFiles(m_szAppPath)
        m_bFidelio = String.Equals(My.Settings.InterfaceType, "Fidelio", StringComparison.OrdinalIgnoreCase)

        m_objController = New cSerialController()
        Dim connectres As cController.cConnectResult = m_objController.Connect(My.Settings.ComPort, My.Settings.BaudRate, StopBits.One)
        If connectres.m_bConnected Then
            Call ShowStatus("Connected To " & My.Settings.ComPort & " (" & My.Settings.InterfaceType & ")")
            ' Runs on the UI thread, so loading blocks while it waits for the alive reply, up to
            ' LINK_TIMEOUT_SECONDS.
            If m_bFidelio Then Call StartFidelioLink()
        Else
            Call ShowStatus("Failed To Connect To " & My.Settings.ComPort & ": " & connectres.m_szError)
        End If

        m_objServer = New cSimpleTCPServer()
        ' Set before Start because Listen copies Terminator and LoopUntilDisconnect into each
        ' session as it is accepted.
        m_objServer.Terminator = vbLf
        ' True makes each session answer with the e.ReplyData that m_objServer_OnPacketsReceived
        ' fills in.
        m_objServer.LoopUntilDisconnect = True
        Call m_objServer.Start(My.Settings.ListenPort)
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Stopping the server first keeps new sessions out. The lock then waits for a running
        ' exchange before the link is shut.
        Call m_objServer.Stop()
        SyncLock m_objSerialLock
            If m_bFidelio Then
                Dim objCmd As New cFidelioCommand()
                objCmd.InitLinkStopCommand()
                ' The link-stop record is sent without waiting for a reply, and its result is
                ' ignored.
                Call m_objController.SendData(objCmd.SendString())
            End If
            Call m_objController.Disconnect()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Logs the line and adds it to the list without waiting for the window.
    ''' </summary>
    Private Sub ShowStatus(ByVal szLine As String)
        ' The log write is done synchronously on the caller's thread. Only the list update is
        ' posted to the window.
        Call cLog.Log(m_szAppPath, cLog.eLogType.eIPBridge, szLine)
        Try
            ' BeginInvoke throws when the window handle does not exist, for example while closing.
            ' The catch then drops only the list line, and the log still holds it.
            Me.BeginInvoke(New Action(Of String)(AddressOf AddStatusLine), szLine)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AddStatusLine(ByVal szLine As String)
        lstStatus.Items.Add(szLine)
        ' Scrolls so that the newest line is visible.
        lstStatus.TopIndex = lstStatus.Items.Count - 1
    End Sub

    ''' <summary>
    ''' One handler serves both events, because each carries its message text in e.Data.
    ''' </summary>
    Private Sub m_objServer_Status(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs) Handles m_objServer.Status, m_objServer.OnDisconnect
        Call ShowStatus(e.Data)
    End Sub

    ''' <summary>
    ''' The session answers with e.ReplyData, so this handler must set it before returning.
    ''' </summary>
    Private Sub m_objServer_OnPacketsReceived(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs) Handles m_objServer.OnPacketsReceived
        Dim objPacket As Object
        ' The tag is the text before the first ETX, so "G" & ETX & "..." gives "G". A packet with
        ' no ETX becomes a tag in full and normally falls to Case Else.
        Dim szTag As String = e.Data.Split(ETX.Chars(0))(0)

        Call cLog.Log(m_szAppPath, cLog.eLogType.eFromPos, e.Data)
        Call ShowStatus("Request From " & e.ClientIP & ": " & e.Data)
        Select Case szTag
            Case "G"
                objPacket = New cPoslinkRoomsPacket.cGuestEnquiry()
            Case "C"
                objPacket = New cPoslinkRoomsPacket.cRoomCharge()
            Case "H"
                objPacket = New cPoslinkRoomsPacket.cHeartBeatEnq()
            ' Exits without setting ReplyData, which stays at its empty default.
            Case Else
                Call ShowStatus("Unknown Packet Tag: " & szTag)
                Exit Sub
        End Select
        ' Decoding happens outside the lock, so only the serial traffic is serialised between
        ' sessions.
        objPacket.DecodePacketFromPosLink(e.Data)

        SyncLock m_objSerialLock
            If Not m_bFidelio Then
                ' Rooms replies carry 4 checksum characters after ETX. On failure the packet takes
                ' the link's error text instead of a decoded reply.
                Dim res As cController.cGetReplyResult = Exchange(objPacket.RoomsDataString(), objPacket.m_iTimeOutSeconds, 4)
                If res.m_bError Then
                    objPacket.m_bError = True
                    objPacket.m_szError = res.m_szError
                Else
                    objPacket.DecodeInterfaceResponse(res.m_szDataBlock)
                End If
            ElseIf szTag = "G" Then
                Call FidelioGuestEnquiry(DirectCast(objPacket, cPoslinkRoomsPacket.cGuestEnquiry))
            ElseIf szTag = "C" Then
                Call FidelioRoomCharge(DirectCast(objPacket, cPoslinkRoomsPacket.cRoomCharge))
            Else
                Call FidelioHeartBeat(DirectCast(objPacket, cPoslinkRoomsPacket.cHeartBeatEnq))
            End If
        End SyncLock

        ' The ReplyData setter turns Nothing into an empty string.
        e.ReplyData = objPacket.ResponseToPosLink
        Call ShowStatus("Answer To " & e.ClientIP & ": " & e.ReplyData)
    End Sub

    ''' <summary>
    ''' Sends szData, reconnecting once where it cannot be sent, and reads the reply. A link that
    ''' fails comes back as m_bError with its text.
    ''' </summary>
    Private Function Exchange(ByVal szData As String, ByVal iTimeoutSeconds As Integer, ByVal iCheckSumBytes As Integer) As cController.cGetReplyResult
        ' Gives one retry. A failed send leads to Reconnect and a single resend, and a second
        ' failure is returned as is.
        Dim sendres As cController.cSendDataResult = m_objController.SendData(szData)
        If Not sendres.m_bSent Then
            Call ShowStatus("Send Failed: " & sendres.m_szError & ", Reconnecting")
            Dim connectres As cController.cConnectResult = m_objController.Reconnect()
            If connectres.m_bConnected Then
                sendres = m_objController.SendData(szData)
            Else
                ' The connect error replaces the send error, so the caller sees why the reconnect
                ' failed.
                sendres.m_szError = connectres.m_szError
            End If
        End If
        If Not sendres.m_bSent Then
            ' A send failure comes back as a reply result, so callers handle send and receive
            ' failures the same way.
            Dim failres As New cController.cGetReplyResult()
            failres.m_bError = True
            failres.m_szError = sendres.m_szError
            Return failres
        End If

        Dim replyres As cController.cGetReplyResult = m_objController.GetReply(iTimeoutSeconds, STX, ETX, iCheckSumBytes)
        ' Any error text counts as an error, whatever m_bError the controller returned.
        If replyres.m_szError.Length > 0 Then replyres.m_bError = True
        Return replyres
    End Function

    ''' <summary>
    ''' Sends objCmd in the pipe form and decodes the answer into it. Returns the answer's record
    ''' type, or empty where the link fails; szError then holds the link's error, and otherwise a
    ''' text naming the record type for a caller that did not expect it.
    ''' </summary>
    Private Function FidelioExchange(ByVal objCmd As cFidelioCommand, ByVal iTimeoutSeconds As Integer, ByRef szError As String) As String
        ' Fidelio records end with one check character after ETX, hence 1.
        Dim res As cController.cGetReplyResult = Exchange(objCmd.SendString(), iTimeoutSeconds, 1)
        If res.m_bError Then
            szError = res.m_szError
            Return String.Empty
        End If
        ' Decode does not strip STX and ETX itself.
        Call objCmd.Decode(Mid(res.m_szDataBlock, 2, res.m_szDataBlock.Length - 2))
        ' The two characters after STX are the record type, for example "PA".
        Dim szType As String = cUtilities.GetString(res.m_szDataBlock, 2, 2)
        ' This is set even when the exchange succeeds. Callers read it only when the type is not
        ' the one they wanted.
        szError = "Unexpected Record " & szType
        Return szType
    End Function

    Private Sub StartFidelioLink()
        Dim objCmd As New cFidelioCommand()
        Dim szError As String = String.Empty

        ' The link-start, description and three record messages are sent without reading replies.
        ' Only the alive message below waits for an answer.
        objCmd.InitLinkStartCommand()
        Call m_objController.SendData(objCmd.SendString())
        objCmd.InitLinkDescriptionMsg()
        Call m_objController.SendData(objCmd.SendString())
        For iSeq As Integer = 1 To 3
            objCmd.InitLinkRecordMsg(iSeq)
            Call m_objController.SendData(objCmd.SendString())
        Next
        objCmd.InitLinkAliveMsg()
        ' The link counts as alive only when the answer's record type is "LA". Otherwise szError
        ' holds the link error or the unexpected type.
        If FidelioExchange(objCmd, LINK_TIMEOUT_SECONDS, szError) = "LA" Then
            Call ShowStatus("Fidelio Link Alive")
        Else
            Call ShowStatus("Fidelio Link: " & szError)
        End If
    End Sub

    Private Sub FidelioHeartBeat(ByVal objPacket As cPoslinkRoomsPacket.cHeartBeatEnq)
        Dim objCmd As New cFidelioCommand()
        Dim szError As String = String.Empty

        objCmd.InitLinkAliveMsg()
        ' The packet is in error unless the reply is "LA". On success its text becomes "Link
        ' Alive".
        objPacket.m_bError = FidelioExchange(objCmd, objPacket.m_iTimeOutSeconds, szError) <> "LA"
        objPacket.m_szError = If(objPacket.m_bError, szError, "Link Alive")
    End Sub

    Private Sub FidelioGuestEnquiry(ByVal objPacket As cPoslinkRoomsPacket.cGuestEnquiry)
        Dim objCmd As New cFidelioCommand()
        Dim szError As String = String.Empty

        m_iPostingNo += 1
        objCmd.InitRoomEnquiry(objPacket.m_szSiteID, objPacket.m_iEcrNo, m_iPostingNo, objPacket.m_szRoomNo)
        ' Starts as an error, and only a "PL" answer clears it.
        objPacket.m_bError = True
        Select Case FidelioExchange(objCmd, objPacket.m_iTimeOutSeconds, szError)
            Case "PL"
                ' Folio IDs come from the G# fields, and the GN field at the same index gives that
                ' guest's name.
                Dim arrFolio As ArrayList = objCmd.GetStringArray("G#")
                ' With no G# fields this makes an empty array, and the answer still counts as
                ' success.
                ReDim objPacket.m_arrRoomInfo(arrFolio.Count - 1)
                For i As Integer = 0 To arrFolio.Count - 1
                    objPacket.m_arrRoomInfo(i) = New cPoslinkRoomsPacket.cGuestEnquiry.cRoomInfo()
                    objPacket.m_arrRoomInfo(i).m_szFolioID = CStr(arrFolio(i))
                    objPacket.m_arrRoomInfo(i).m_szName = objCmd.GetArrayString("GN", i)
                Next
                objPacket.m_bError = False
                objPacket.m_szError = String.Empty
            ' A "PA" answer to an enquiry is a refusal, and CT carries its text.
            Case "PA"
                objPacket.m_szError = objCmd.GetString("CT")
            Case Else
                objPacket.m_szError = szError
        End Select
    End Sub

    Private Sub FidelioRoomCharge(ByVal objPacket As cPoslinkRoomsPacket.cRoomCharge)
        Dim objCmd As New cFidelioCommand()
        Dim szError As String = String.Empty
        ' The SortedList is keyed by item number, so items stay in order 1, 2, 3.
        Dim arrItems As New SortedList()
        Dim objItem1 As New cFidelioCommand.cRoomChargeItem(1, objPacket.m_dCatTotal1)

        ' Tax and service go with item 1, so that TA is the whole charge.
        objItem1.AddValue(objPacket.m_dTaxTotal)
        objItem1.AddValue(objPacket.m_dCalcServiceCharge)
        arrItems.Add(1, objItem1)
        arrItems.Add(2, New cFidelioCommand.cRoomChargeItem(2, objPacket.m_dCatTotal2))
        arrItems.Add(3, New cFidelioCommand.cRoomChargeItem(3, objPacket.m_dCatTotal3))
        objCmd.InitPostingEnquiry(objPacket.m_szSiteID, objPacket.m_iEcrNo, objPacket.m_lTransNo, CStr(objPacket.m_iGuestNumber), objPacket.m_szRoomNo, objPacket.m_iCheckNo, arrItems)
        objPacket.m_bError = True
        ' Success needs a "PA" record with AS equal to "OK". A "PA" with any other AS reports CT.
        ' Anything else reports the link error or the unexpected type.
        If FidelioExchange(objCmd, objPacket.m_iTimeOutSeconds, szError) <> "PA" Then
            objPacket.m_szError = szError
        ElseIf objCmd.GetString("AS") <> "OK" Then
            objPacket.m_szError = objCmd.GetString("CT")
        Else
            objPacket.m_bError = False
            objPacket.m_szError = String.Empty
            ' The P# field of the answer becomes the packet's check number.
            objPacket.m_szCheckNo = objCmd.GetString("P#")
        End If
    End Sub
End Class

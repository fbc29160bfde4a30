Option Strict On

Imports Microsoft.VisualBasic.Strings
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Threading
Imports System.Text

Public Class cSimpleTCPSession

    ''' <summary>
    ''' Collects the bytes of one incoming packet for a single GetClientPacket call, holding the
    ''' decoded text, any bytes read past the end, and the connection and error flags the caller
    ''' checks. Only the terminator, data, byte buffers, completion and connection and error members
    ''' are used by the session code shown here.
    ''' </summary>
    Private Class cGetClientPacketResult
        Private m_szTerminator As String
        Public m_bError As Boolean
        Public m_szError As String
        Public m_bConnected As Boolean

        Private m_szData As String
        Public m_arrBytes() As Byte
        Public m_arrRest() As Byte
        Public m_dValue As Double

        Public m_eTransType As eTransType
        Public m_bPromptForCashBack As Boolean
        Public m_bPromptForGratuity As Boolean
        Public m_dCashBackValue As Double

        Public m_bCustomerNotPresent As Boolean
        Private m_bPrintEnabled As Boolean = True

        Private m_bPacketComplete As Boolean
        Private m_szCurrencyCode As String = "826"

        Private m_dPwcbValue As Double
        Private m_szTerminalID As String
        Private m_eTerminalType As eTerminalType
        Private m_szPortName As String
        Private m_eGetReportType As eGetReportType

        Public Enum eTerminalType
            Ingenico_TLV_16 = 0
            Ingenico_CA_005 = 1
            Ingenico_CA_005_RemoteSettle = 2
            Spire_EFT_16_1 = 3
        End Enum

        Public Enum eGetReportType
            eBanking
            eEod
            eXbal
            eZbal
        End Enum


        Enum eJobCode
            eNone
            eSendTransaction
            eGetReport
            eCancelTrans
            eDISCONNECT
        End Enum


        Enum eTransType
            Sale
            refund
            Void
            Duplicate
            CashAdvance
            PWCB
            PreAuth
            Completion
            VerifyCardHolder
            VerifyAccount
            Reversal
            CancelCurrentTransaction
        End Enum

        ''' <summary>
        ''' Only the first character of this string is matched in AddData; an empty terminator means
        ''' a packet can end only by timing out in GetClientPacket.
        ''' </summary>
        Public Property Terminator() As String
            Get
                If (m_szTerminator Is Nothing) Then Return String.Empty
                Return m_szTerminator
            End Get
            Set(ByVal value As String)
                m_szTerminator = value
            End Set
        End Property

        ''' <summary>
        ''' Used when there is no terminator and the line has gone quiet: the whole buffer becomes
        ''' the packet text. The caller checks that m_arrBytes is not Nothing before calling, since
        ''' the Length read here would fail on Nothing.
        ''' </summary>
        Public Sub SetNoTerminateComplete()
            m_bPacketComplete = True
            m_szData = Encoding.Default.GetString(m_arrBytes, 0, m_arrBytes.Length)
        End Sub

        Public Property DataString() As String
            Get
                If (m_szData Is Nothing) Then Return String.Empty
                Return m_szData
            End Get
            Set(ByVal value As String)
                m_szData = value
            End Set
        End Property

        Public Property PrintEnabled() As Boolean
            Get
                Return m_bPrintEnabled
            End Get
            Set(ByVal value As Boolean)
                m_bPrintEnabled = value
            End Set
        End Property

        Public Property PortName() As String
            Get
                If (m_szPortName Is Nothing) Then Return String.Empty
                Return m_szPortName
            End Get
            Set(ByVal value As String)
                m_szPortName = value
            End Set
        End Property
        Public Property GetReportType() As eGetReportType
            Get
                Return m_eGetReportType
            End Get
            Set(ByVal value As eGetReportType)
                m_eGetReportType = value
            End Set
        End Property
        Public Property TerminalID() As String
            Get
                If (m_szTerminalID Is Nothing) Then Return String.Empty
                Return m_szTerminalID
            End Get
            Set(ByVal value As String)
                m_szTerminalID = value
            End Set
        End Property

        Public Property TerminalType() As eTerminalType
            Get
                Return m_eTerminalType
            End Get
            Set(ByVal value As eTerminalType)
                m_eTerminalType = value
            End Set
        End Property


        Public Property PwcbValue() As Double
            Get
                Return m_dPwcbValue
            End Get
            Set(ByVal value As Double)
                m_dPwcbValue = value
            End Set
        End Property


        Public Property CurrencyCode() As String
            Get
                If (m_szCurrencyCode Is Nothing) Then Return String.Empty
                Return m_szCurrencyCode
            End Get
            Set(ByVal value As String)
                m_szCurrencyCode = value
            End Set
        End Property


        ''' <summary>
        ''' Appends the new bytes, then rescans the whole buffer from index 0 for the terminator
        ''' byte. A scan from the start still finds the first terminator even when it arrived in an
        ''' earlier chunk, at the cost of rescanning old bytes on every call.
        ''' </summary>
        Public Sub AddData(ByVal arrBytes() As Byte, ByVal lBytesToAdd As Integer)
            AddToArray(arrBytes, m_arrBytes, lBytesToAdd)
            If (Not (m_arrBytes Is Nothing)) Then
                If (m_arrBytes.Length > 0) Then
                    Dim lTerminatorPosn As Integer = -1
                    Dim lPosn As Integer
                    For lPosn = 0 To m_arrBytes.Length - 1
                        If (Terminator.Length > 0) Then
                            If (m_arrBytes(lPosn) = Asc(Terminator)) Then
                                m_bPacketComplete = True
                                lTerminatorPosn = lPosn
                                Exit For
                            End If
                        End If
                    Next lPosn
                    If (lTerminatorPosn <> -1) Then
                        ' The text excludes the terminator itself. For a buffer "AB", LF, "CD" (5
                        ' bytes) with an LF terminator, the terminator is at index 2 and the text
                        ' is "AB".
                        m_szData = Encoding.Default.GetString(m_arrBytes, 0, lTerminatorPosn)
                        ' What follows the terminator is the start of the next packet.
                        m_arrRest = New Byte(m_arrBytes.Length - lTerminatorPosn - 2) {}
                        Array.Copy(m_arrBytes, lTerminatorPosn + 1, m_arrRest, 0, m_arrRest.Length)
                    End If
                End If
            End If
        End Sub

        Public ReadOnly Property PacketComplete() As Boolean
            Get
                Return m_bPacketComplete
            End Get
        End Property

        ''' <summary>
        ''' Grows arrMain with ReDim Preserve and copies the first lBytesToAdd bytes of arrToAdd
        ''' after the old contents. The receive buffer is larger than most reads, so only the
        ''' counted bytes are copied and not the whole buffer. When arrMain is Nothing, lOldLen
        ''' stays 0 and a new array is made.
        ''' </summary>
        Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)
            Dim lOldLen As Long
            If (Not (arrMain Is Nothing)) Then
                lOldLen = arrMain.Length
                ReDim Preserve arrMain(CInt(lOldLen + lBytesToAdd - 1))
            Else
                ReDim arrMain(CInt(lBytesToAdd - 1))
            End If
            Array.Copy(arrToAdd, 0L, arrMain, lOldLen, lBytesToAdd)
        End Sub
    End Class

    ''' <summary>
    ''' Shared by every session in the process. Setting it makes every running work loop and any
    ''' wait inside GetClientPacket stop and close its connection.
    ''' </summary>
    Public Shared Property AbortSessions() As Boolean
        Get
            Return m_bEndSessions
        End Get
        Set(ByVal value As Boolean)
            m_bEndSessions = value
        End Set
    End Property

    Private Shared m_bEndSessions As Boolean
    Private m_objClient As cSimpleTCPClient
    Private m_objDoWorkThread As System.Threading.Thread
    Private m_lThreadID As Integer
    Private m_szTerminator As String
    Private m_bLoopUntilDisconnect As Boolean
    ''' <summary>
    ''' Bytes that arrived after the previous packet's terminator. They are carried into the next
    ''' GetClientPacket call, so packets that share one read are not lost.
    ''' </summary>
    Private m_arrLeftOver() As Byte

    Private Const FIELD_SEP As Char = Chr(4)


    Public Event Status(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    Public Event OnDisconnect(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    Public Event OnPacketsReceived(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)

    Public Property Terminator() As String
        Get
            If (m_szTerminator Is Nothing) Then Return String.Empty
            Return m_szTerminator
        End Get
        Set(ByVal value As String)
            m_szTerminator = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the session on its own thread. With bLoopUntilDisconnect the thread serves packets
    ''' until the peer leaves; otherwise it handles exactly one complete packet and then closes.
    ''' Returns False only if starting the thread threw.
    ''' </summary>
    Public Function Start(ByVal bLoopUntilDisconnect As Boolean) As Boolean
        m_bLoopUntilDisconnect = bLoopUntilDisconnect
        If (m_bLoopUntilDisconnect) Then
            m_objDoWorkThread = New Thread(AddressOf DoWorkUntilDisconnect)
        Else
            m_objDoWorkThread = New Thread(AddressOf DoWork)
        End If
        m_objDoWorkThread.Name = "TCPSession Start"
        Try
            m_objDoWorkThread.Start()
        Catch ex As Exception
            m_objDoWorkThread = Nothing
        End Try
        If (Not m_objDoWorkThread Is Nothing) Then
            Return True
        End If
        Return False
    End Function

    Public ReadOnly Property ClientIP() As String
        Get
            Dim szIP As String = "0.0.0.0"
            If (Not m_objClient Is Nothing) Then
                Try
                    szIP = m_objClient.IPAddress
                Catch ex As Exception

                End Try
            End If
            Return szIP
        End Get
    End Property

    ''' <summary>
    ''' Single-exchange mode. Incomplete results from timeouts just retry while the peer stays
    ''' connected. The first complete packet is passed to OnPacketsReceived, answered with ChrW(6)
    ''' (the ASCII ACK control character), and the connection is then closed.
    ''' </summary>
    Private Sub DoWork()
        m_lThreadID = Thread.CurrentThread.ManagedThreadId
        RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "New Client Connected: " + ClientIP, False))
        While (Not m_bEndSessions)
            Dim PacketRes As cGetClientPacketResult
            PacketRes = GetClientPacket(60)
            If (PacketRes.PacketComplete) Then
                RaiseEvent OnPacketsReceived(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, PacketRes.DataString, False))
                SendReply(ChrW(6), False)
                Exit While
            Else
                If (Not PacketRes.m_bConnected) Then Exit While
            End If
        End While
        CloseConnection()
    End Sub


    ''' <summary>
    ''' Continuous mode. Each complete packet is raised to the handler, which can fill e.ReplyData;
    ''' an empty reply sends nothing. The loop ends when AbortSessions is set or the peer
    ''' disconnects, and timeouts without data simply loop again.
    ''' </summary>
    Private Sub DoWorkUntilDisconnect()
        Dim bExit As Boolean

        m_lThreadID = Thread.CurrentThread.ManagedThreadId
        RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "New Client Connected: " + ClientIP, False))
        bExit = False
        While (Not bExit)
            Dim PacketRes As cGetClientPacketResult

            PacketRes = GetClientPacket(60)
            If (PacketRes.PacketComplete) Then
                Dim e As New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, PacketRes.DataString, False)
                RaiseEvent OnPacketsReceived(Me, e)
                If (e.ReplyData.Length > 0) Then
                    SendReply(e.ReplyData, False)
                End If
            End If

            If (m_bEndSessions) Then bExit = True

            If (Not PacketRes.m_bConnected) Then bExit = True
            If (bExit) Then Exit While

        End While
        CloseConnection()
    End Sub

    Private Sub CloseConnection()
        RaiseEvent OnDisconnect(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Disconnect: " + ClientIP, False))
        If (Not (m_objClient Is Nothing)) Then
            m_objClient.Close()
            m_objClient = Nothing
        End If
    End Sub


    ''' <summary>
    ''' A line feed is appended to every reply, so the length check counts that extra character.
    ''' With bWaitForACK, the call succeeds only if the next packet read within 60 seconds is
    ''' exactly ChrW(6).
    ''' </summary>
    Public Function SendReply(ByVal szData As String, ByVal bWaitForACK As Boolean) As Boolean
        szData = szData + vbLf
        Dim lSentLen As Integer = 0
        lSentLen = m_objClient.Send(szData)
        If (lSentLen = szData.Length) Then
            If (bWaitForACK) Then
                Dim PacketRes As cSimpleTCPClient.cGetPacketResult
                PacketRes = m_objClient.GetPacket(60)
                If (PacketRes.Data = ChrW(6)) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Else
            RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "FAILED TO SEND " & szData.Length & " Bytes", True))
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when there is no client, instead of reading from Nothing.
    ''' </summary>
    Private ReadOnly Property BytesAvailable() As Integer
        Get
            Dim lLen As Integer = 0
            If (Not (m_objClient Is Nothing)) Then
                lLen = m_objClient.Available
            End If
            Return lLen
        End Get
    End Property

    ''' <summary>
    ''' Reading Available is used as a probe: if it throws, the connection is treated as gone even
    ''' when Connected reported True. A Nothing client also ends up False through the caught
    ''' exception.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Dim bConnected As Boolean = False
            Try
                bConnected = m_objClient.Connected
            Catch ex As Exception
                bConnected = False
            End Try
            If (bConnected) Then
                Try
                    Dim lAvail As Integer = m_objClient.Available
                Catch ex As Exception
                    bConnected = False
                End Try
            End If
            Return bConnected
        End Get
    End Property

    ''' <summary>
    ''' Same probe as IsConnected, but it starts from the client's SocketConnected check.
    ''' GetClientPacket uses this property at the top of each pass.
    ''' </summary>
    Public ReadOnly Property SocketConnected() As Boolean
        Get
            Dim bConnected As Boolean = False
            Try
                bConnected = m_objClient.SocketConnected()
            Catch ex As Exception
                bConnected = False
            End Try
            If (bConnected) Then
                Try
                    Dim lAvail As Integer = m_objClient.Available
                Catch ex As Exception
                    bConnected = False
                End Try
            End If
            Return bConnected
        End Get
    End Property
    ''' <summary>
    ''' Reads until AddData sees the terminator. With no terminator, the packet ends when the line
    ''' stays quiet: after the first read the wait drops from iTimeOutSecs to 1 second, so 60
    ''' seconds to get started, then 1 second of silence completes the packet. Early returns leave
    ''' the result incomplete with m_bConnected showing why, and they do not touch m_arrLeftOver,
    ''' which was already cleared.
    ''' </summary>
    Private Function GetClientPacket(ByVal iTimeOutSecs As Integer) As cGetClientPacketResult
        Dim PacketRes As New cGetClientPacketResult
        Dim lReadLen As Integer = 0
        Dim TimeOut As New cWaitTimer(0)
        Dim lTotalRead As Long = 0
        Dim arrBytes(1024) As Byte
        PacketRes.DataString = String.Empty
        PacketRes.m_szError = String.Empty


        ' Copied on every call, so changing Terminator takes effect from the next packet.
        PacketRes.Terminator = Terminator
        ' Bytes that came after the last packet's terminator begin this packet.
        If (Not (m_arrLeftOver Is Nothing)) Then
            PacketRes.AddData(m_arrLeftOver, m_arrLeftOver.Length)
            ' Leftover bytes may complete the packet on their own, so the read loop never runs.
            ' Without this line m_bConnected would stay False and DoWorkUntilDisconnect would end
            ' the session.
            PacketRes.m_bConnected = True
            m_arrLeftOver = Nothing
        End If

        While (Not PacketRes.PacketComplete)
            PacketRes.m_bConnected = SocketConnected
            If (Not PacketRes.m_bConnected) Then
                RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (1)", True))
                Return PacketRes
            End If

            ' Reassigned on every pass, so once iTimeOutSecs has been lowered to 1, each later
            ' wait uses the shorter limit.
            TimeOut.TimeOutSeconds = iTimeOutSecs
            m_objClient.ReceiveTimeOut = 10

            lReadLen = -1

            arrBytes.Initialize()
            ' Polls every 10 ms and stops when bytes are available, the peer drops, AbortSessions
            ' is set, or the timer is due.
            While ((lReadLen < 1) AndAlso (Not TimeOut.TimerNowDue))
                lReadLen = m_objClient.Available
                If (lReadLen >= 1) Then
                    Exit While
                Else
                    PacketRes.m_bConnected = m_objClient.SocketConnected()
                    If (Not PacketRes.m_bConnected) Then
                        RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (2)", True))
                        Return PacketRes
                    Else
                        Thread.Sleep(10)
                    End If
                End If
                If (m_bEndSessions) Then
                    RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Any Bytes - End Sessions", True))
                    Return PacketRes
                End If
            End While
            ' Nothing arrived before the deadline. Only the case with no terminator and some bytes
            ' already buffered counts as a finished packet; every other case reports a timeout and
            ' returns an incomplete result.
            If (lReadLen < 1) Then
                If (PacketRes.Terminator.Length = 0) Then
                    If (Not (PacketRes.m_arrBytes Is Nothing)) Then
                        If (PacketRes.m_arrBytes.Length > 0) Then
                            PacketRes.SetNoTerminateComplete()
                            Return PacketRes
                        Else
                            RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Bytes - TimeOut In GetClientPacket Total Bytes Read = " & lTotalRead, True))
                            Return PacketRes
                        End If
                    Else
                        RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Bytes - TimeOut In GetClientPacket Total Bytes Read = " & lTotalRead, True))
                        Return PacketRes
                    End If
                Else
                    RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Bytes - TimeOut In GetClientPacket Total Bytes Read = " & lTotalRead, True))
                    Return PacketRes
                End If
            Else
                arrBytes.Initialize()

                Try
                    lReadLen = m_objClient.Receive(arrBytes)
                Catch ex As Exception
                    lReadLen = -1
                    PacketRes.m_bError = True
                    Exit While
                End Try
                If (lReadLen <> -1) Then
                    lTotalRead = lTotalRead + lReadLen
                    If (PacketRes.Terminator.Length = 0) Then
                        iTimeOutSecs = 1 ' Wait for Any More
                    End If
                    PacketRes.AddData(arrBytes, lReadLen)
                    If (PacketRes.PacketComplete) Then Exit While
                End If
            End If
        End While
        ' Hands bytes past the terminator to the next call. This is Nothing when no terminator was
        ' found.
        m_arrLeftOver = PacketRes.m_arrRest
        Return PacketRes
    End Function


    ''' <summary>
    ''' Takes an already connected client. Set Terminator and attach the event handlers before
    ''' calling Start, because the work thread raises Status at once and reads packets right away.
    ''' </summary>
    Public Sub New(ByVal objClient As cSimpleTCPClient)
        m_objClient = objClient
    End Sub

End Class

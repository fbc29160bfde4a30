Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Listens on a TCP port and runs a cSimpleTCPSession for each client, raising the sessions'
''' events as its own.
''' </summary>
Public Class cSimpleTCPServer

    ''' <summary>
    ''' Each event gets its own instance. The OnPacketsReceived handler writes the answer into
    ''' ReplyData.
    ''' </summary>
    Public Class TCPServerEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Holds the managed thread ID of whoever built the args.
        ''' </summary>
        Private m_iThreadID As Integer
        Private m_szClientIP As String
        Private m_szData As String
        Private m_bError As Boolean
        ''' <summary>
        ''' Starts empty, so a handler that sets nothing leaves an empty reply rather than Nothing.
        ''' </summary>
        Private m_szReplyData As String = String.Empty

        Public ReadOnly Property ThreadID() As Integer
            Get
                Return m_iThreadID
            End Get
        End Property

        Public ReadOnly Property ClientIP() As String
            Get
                Return m_szClientIP
            End Get
        End Property

        ''' <summary>
        ''' The packet, or the status or disconnect message.
        ''' </summary>
        Public ReadOnly Property Data() As String
            Get
                Return m_szData
            End Get
        End Property

        Public ReadOnly Property IsError() As Boolean
            Get
                Return m_bError
            End Get
        End Property

        Public Property ReplyData() As String
            Get
                Return m_szReplyData
            End Get
            Set(ByVal value As String)
                ' Nothing becomes an empty string, so ReplyData never returns Nothing.
                m_szReplyData = cUtilities.StringtoString(value)
            End Set
        End Property

        Public Sub New(ByVal iThreadID As Integer, ByVal szClientIP As String, ByVal szData As String, ByVal bError As Boolean)
            m_iThreadID = iThreadID
            m_szClientIP = szClientIP
            m_szData = szData
            m_bError = bError
        End Sub
    End Class

    ''' <summary>
    ''' Raised from the thread that called Start, from the listen thread, or from whatever threads
    ''' the sessions raise on. Handlers that touch a window must marshal.
    ''' </summary>
    Public Event Status(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Event OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Event OnPacketsReceived(ByVal sender As Object, ByVal e As TCPServerEventArgs)

    Private m_objListener As TcpListener
    Private m_objListenThread As Thread
    ''' <summary>
    ''' Listen reads this once for each session as it is accepted, so a change affects only later
    ''' sessions.
    ''' </summary>
    Private m_szTerminator As String
    Private m_bLoopUntilDisconnect As Boolean

    Public Property Terminator() As String
        Get
            If m_szTerminator Is Nothing Then Return String.Empty
            Return m_szTerminator
        End Get
        Set(ByVal value As String)
            m_szTerminator = value
        End Set
    End Property

    ''' <summary>
    ''' True: each session answers every packet with ReplyData until the client leaves. False:
    ''' each session takes one packet, answers ACK and closes.
    ''' </summary>
    Public Property LoopUntilDisconnect() As Boolean
        Get
            Return m_bLoopUntilDisconnect
        End Get
        Set(ByVal value As Boolean)
            m_bLoopUntilDisconnect = value
        End Set
    End Property

    Public Function Start(ByVal iPort As Integer) As Boolean
        ' The flag is reset on the session type before listening, so a server stopped earlier can
        ' be started again.
        cSimpleTCPSession.AbortSessions = False
        Try
            m_objListener = New TcpListener(Net.IPAddress.Any, iPort)
            m_objListener.Start()
        Catch ex As Exception
            ' On failure Status is raised with IsError True and Start returns False. No listen
            ' thread is started.
            RaiseEvent Status(Me, New TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, String.Empty, "Failed To Listen On Port " & iPort & ": " & ex.Message, True))
            Return False
        End Try
        m_objListenThread = New Thread(AddressOf Listen)
        m_objListenThread.Name = "TCPServer Listen"
        ' As a background thread, the listener does not keep the process alive.
        m_objListenThread.IsBackground = True
        m_objListenThread.Start()
        RaiseEvent Status(Me, New TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, String.Empty, "Listening On Port " & iPort, False))
        Return True
    End Function

    Public Sub [Stop]()
        ' The abort flag is set first. Stopping the listener then makes AcceptSocket throw, which
        ' ends Listen.
        cSimpleTCPSession.AbortSessions = True
        Try
            m_objListener.Stop()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Listen()
        While True
            Dim objSession As cSimpleTCPSession
            Try
                ' AcceptSocket blocks until a client connects. An exception, including one from a
                ' stopped listener, ends the loop.
                objSession = New cSimpleTCPSession(New cSimpleTCPClient(m_objListener.AcceptSocket()))
            Catch ex As Exception
                Exit While
            End Try
            objSession.Terminator = Terminator
            ' The handlers are attached before Start, so the session's first events are not
            ' missed.
            AddHandler objSession.Status, AddressOf Session_Status
            AddHandler objSession.OnPacketsReceived, AddressOf Session_OnPacketsReceived
            AddHandler objSession.OnDisconnect, AddressOf Session_OnDisconnect
            ' Passes the current LoopUntilDisconnect, read at accept time.
            Call objSession.Start(m_bLoopUntilDisconnect)
        End While
    End Sub

    Private Sub Session_Status(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        ' The session is passed on as sender, so handlers see which session raised the event.
        RaiseEvent Status(sender, e)
    End Sub

    Private Sub Session_OnPacketsReceived(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent OnPacketsReceived(sender, e)
    End Sub

    Private Sub Session_OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent OnDisconnect(sender, e)
    End Sub
End Class

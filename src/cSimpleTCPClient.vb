Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Wraps one accepted socket for a cSimpleTCPSession.
''' </summary>
Public Class cSimpleTCPClient

    Public Class cGetPacketResult
        Public m_bError As Boolean
        ''' <summary>
        ''' Data never returns Nothing: an unset value reads as an empty string.
        ''' </summary>
        Private m_szData As String

        Public Property Data() As String
            Get
                If m_szData Is Nothing Then Return String.Empty
                Return m_szData
            End Get
            Set(ByVal value As String)
                m_szData = value
            End Set
        End Property
    End Class

    Private m_objSocket As Socket

    Public ReadOnly Property IPAddress() As String
        Get
            ' Returns the remote address only, without the port.
            Return CType(m_objSocket.RemoteEndPoint, IPEndPoint).Address.ToString
        End Get
    End Property

    Public ReadOnly Property Available() As Integer
        Get
            Return m_objSocket.Available
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get
            Return m_objSocket.Connected
        End Get
    End Property

    ''' <summary>
    ''' False once the peer has closed: the socket then reads as ready with nothing to read.
    ''' </summary>
    Public Function SocketConnected() As Boolean
        Try
            ' Poll reports readable for pending data and for a closed connection, so readable with
            ' no bytes available means closed. Any exception also counts as closed.
            Return Not (m_objSocket.Poll(0, SelectMode.SelectRead) AndAlso m_objSocket.Available = 0)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Property ReceiveTimeOut() As Integer
        Get
            Return m_objSocket.ReceiveTimeout
        End Get
        Set(ByVal value As Integer)
            m_objSocket.ReceiveTimeout = value
        End Set
    End Property

    Public Function Receive(ByVal arrBytes() As Byte) As Integer
        Return m_objSocket.Receive(arrBytes)
    End Function

    ''' <summary>
    ''' Returns the number of characters of szData that were sent.
    ''' </summary>
    Public Function Send(ByVal szData As String) As Integer
        ' A string fully sent returns szData.Length. A partial send returns the number of
        ' characters its sent bytes decode to. A socket exception returns 0.
        Dim arrBytes() As Byte = Encoding.Default.GetBytes(szData)
        Dim iSent As Integer
        Try
            iSent = m_objSocket.Send(arrBytes)
        Catch ex As Exception
            Return 0
        End Try
        If iSent = arrBytes.Length Then Return szData.Length
        Return Encoding.Default.GetCharCount(arrBytes, 0, iSent)
    End Function

    ''' <summary>
    ''' Waits up to iTimeOutSecs for data and returns what has arrived.
    ''' </summary>
    Public Function GetPacket(ByVal iTimeOutSecs As Integer) As cGetPacketResult
        Dim res As New cGetPacketResult
        Dim objTimer As New cWaitTimer(iTimeOutSecs)
        Try
            While m_objSocket.Available = 0 AndAlso Not objTimer.TimerNowDue
                System.Threading.Thread.Sleep(10)
            End While
            ' Reads only what is available at this moment, so a packet arriving in pieces may come
            ' back partly.
            Dim arrBytes(m_objSocket.Available - 1) As Byte
            Dim iRead As Integer = m_objSocket.Receive(arrBytes)
            res.Data = Encoding.Default.GetString(arrBytes, 0, iRead)
        Catch ex As Exception
            ' Any socket error sets m_bError and leaves Data empty.
            res.m_bError = True
        End Try
        Return res
    End Function

    Public Sub Close()
        Try
            ' Shutdown and Close have separate Try blocks, so a failed shutdown still closes the
            ' socket.
            m_objSocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        Try
            m_objSocket.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New(ByVal objSocket As Socket)
        m_objSocket = objSocket
    End Sub
End Class

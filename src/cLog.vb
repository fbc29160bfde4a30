''' <summary>
''' Appends timestamped, single-line messages to per-day log files in a LogFiles folder under the
''' given application path, and can also send each message as a UDP datagram to a configured IP
''' address. Log is the entry point: it rejects empty input, writes the line while holding one
''' shared lock, then, when LogToIP is set, sends the message on the calling thread while holding a
''' second lock. The file-name suffix for each log type comes from a shared table that InitLogFiles
''' fills on the first call that finds it empty. Log, ClearOldLogFiles and the constructor all reach
''' that table through InitLogFiles. ClearOldLogFiles uses the same suffixes to build wildcard
''' patterns for deletion.
''' </summary>
Public Class cLog

#Region "Enums"
    Public Enum eLogType As Byte
        eNONE = 0
        eIPBridge = 1
        eFromPos = 2
    End Enum
#End Region

#Region "Properties"

    ''' <summary>
    ''' An empty value turns off the network copy in Log. Any other value is parsed as an IP address
    ''' at send time, and if parsing fails no datagram is sent.
    ''' </summary>
    Private Shared m_szLogToIP As String = String.Empty
    Public Shared Property LogToIP() As String
        Get
            Return m_szLogToIP
        End Get
        Set(ByVal Value As String)
            m_szLogToIP = Value
        End Set
    End Property

#End Region

#Region "Public Shared Methods. These can be called from Anywhere in the Program"

    Public Shared Sub ClearOldLogFiles(ByVal szAppPath As String)
        Dim itm As DictionaryEntry

        Call InitLogFiles(szAppPath)

        ' Each registered type yields a pattern such as "*IPBridge.Log". It matches every dated
        ' file of that type because the date prefix comes before the suffix. The 40 is passed
        ' through unchanged.
        For Each itm In m_arrLogFiles
            Dim clType As cLogFileType = DirectCast(itm.Value, cLogFileType)
            Dim szWcFileName As String = "*" & clType.FileName & ".Log"
            Call cUtilities.DeleteFilesFromFolder(szAppPath & "LogFiles\", szWcFileName, 40)
        Next
    End Sub

#End Region

#Region "Private Shared Methods"
    ''' <summary>
    ''' ASCIIEncoding turns characters outside the ASCII range into '?', so the datagram can differ
    ''' from the logged text.
    ''' </summary>
    Private Shared Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Return (New System.Text.ASCIIEncoding).GetBytes(stringToConvert)
    End Function

    Private Shared Function GetLogFileName(ByVal szAppPath As String, ByVal eLogFile As eLogType) As String
        Dim clType As cLogFileType = Nothing
        Call InitLogFiles(szAppPath)
        ' Unregistered types, including eNONE, give an empty suffix, so such a file would be named
        ' by its date alone.
        If m_arrLogFiles.ContainsKey(eLogFile) Then clType = DirectCast(m_arrLogFiles.Item(eLogFile), cLogFileType)
        If clType IsNot Nothing Then
            Return clType.FileName
        Else
            Return String.Empty
        End If
    End Function

    Private Shared Sub LogFileItem(ByVal szAppPath As String, ByVal dtDate As Date, ByVal szMessage As String, ByVal eLogFile As eLogType)
        Dim f As System.IO.StreamWriter = Nothing
        Dim iThreadID As Integer
        Dim szFileName As String = String.Empty
        Dim szLine As String = String.Empty

        iThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId
        ' The name is year, two-digit month and two-digit day, then the suffix. Month 3 and day 5
        ' pad to "03" and "05", so an IPBridge line lands in a file ending "0305IPBridge.Log",
        ' which gives one file per type per day.
        szFileName = dtDate.Year & dtDate.Month.ToString.PadLeft(2, "0"c) & dtDate.Day.ToString.PadLeft(2, "0"c) & GetLogFileName(szAppPath, eLogFile) & ".Log"
        Try
            ' Append mode creates the file if it is absent. If opening fails, for example because
            ' the folder is missing or the file is locked, the exception is swallowed and the
            ' message is silently dropped.
            f = New System.IO.StreamWriter(szAppPath & "LogFiles\" & szFileName, True, System.Text.Encoding.Default)
        Catch Ex As Exception
            f = Nothing
        End Try
        If f IsNot Nothing Then
            ' Stripping line feeds and carriage returns keeps each message on exactly one line, so
            ' the pipe-separated layout stays intact.
            szMessage = szMessage.Replace(Chr(10), "")
            szMessage = szMessage.Replace(Chr(13), "")
            ' The layout is date|hh:mm:ss.ffff|thread|message. The date follows the current
            ' culture's short format, and milliseconds pad to four digits, so 7 ms prints as 0007.
            szLine = szLine & dtDate.ToShortDateString & "|" & dtDate.Hour.ToString.PadLeft(2, "0"c) & ":" & dtDate.Minute.ToString.PadLeft(2, "0"c) _
            & ":" & dtDate.Second.ToString.PadLeft(2, "0"c) & "." & dtDate.Millisecond.ToString.PadLeft(4, "0"c) & "|"
            ' Padding to ten digits turns thread 42 into 0000000042, keeping the column
            ' fixed-width so interleaved threads are easy to tell apart.
            szLine = szLine & iThreadID.ToString.PadLeft(10, "0"c) & "|"
            szLine = szLine & szMessage
            Try
                f.WriteLine(szLine)
            Catch ex As Exception
            End Try
            ' Close and Dispose each have their own guard, so a failure in one still lets the
            ' other run.
            If f IsNot Nothing Then
                Try
                    f.Close()
                Catch ex As Exception
                End Try
                Try
                    f.Dispose()
                Catch ex As Exception
                End Try
                f = Nothing
            End If
        End If
    End Sub

    Private Class cLogToIP
        Private m_szMessage As String
        Private m_szIP As String
        ''' <summary>
        ''' Sends szText as one UDP datagram to port 6000 on the given address. It returns True only
        ''' when SendTo reports more than zero bytes. A failure at any step (encoding, socket
        ''' creation, address parsing or sending) is caught and leads to False.
        ''' </summary>
        Private Function DataTransmit(ByVal szText As String, ByVal IP As String) As Boolean
            Dim l_isent As Integer
            Dim l_ioutlen As Integer = 0
            Dim l_port As Integer = 6000
            Dim l_localport As Integer = 6001
            Dim send_buf() As Byte
            Dim l_oendpoint As System.Net.IPEndPoint

            Try
                send_buf = cLog.ConvertStringToByteArray(szText)
            Catch iE_Ex As Exception
                send_buf = Nothing
            End Try
            If send_buf IsNot Nothing Then
                'Connectionless Winsock Client:
                Dim SocketClient As System.Net.Sockets.Socket
                Try
                    SocketClient = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp)
                    ' With two-second timeouts, a stalled send gives up instead of holding
                    ' m_objIPLock indefinitely.
                    SocketClient.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.ReceiveTimeout, 2000)
                    SocketClient.SetSocketOption(System.Net.Sockets.SocketOptionLevel.Socket, System.Net.Sockets.SocketOptionName.SendTimeout, 2000)
                Catch iCE_ex As Exception
                    SocketClient = Nothing
                End Try
                If SocketClient IsNot Nothing Then
                    If l_localport > 0 Then
                        'allow broadcasts
                        SocketClient.EnableBroadcast = True
                        ' A buffer of this size lets a message near the UDP datagram limit go out
                        ' in a single send.
                        SocketClient.SendBufferSize = 65010
                        SocketClient.ReceiveBufferSize = 65010

                        ' Demand requisite permission for connection to host.
                        Try
                            Dim l_osocketpermission As System.Net.SocketPermission = New System.Net.SocketPermission(System.Security.Permissions.PermissionState.Unrestricted)
                            ' A failed permission demand is ignored, so the send is attempted
                            ' anyway.
                            l_osocketpermission.Demand()    'check access allowed
                        Catch iSPE_Ex As Exception
                        End Try
                        Try
                            l_oendpoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(IP), l_port)
                        Catch iIE_Ex As Exception
                            l_oendpoint = Nothing
                        End Try
                        If l_oendpoint IsNot Nothing Then
                            ' Send the datagram to the host.
                            Try
                                ' A datagram socket needs no prior connect for SendTo. The value
                                ' -99 marks a failure and leaves l_ioutlen at zero.
                                l_isent = SocketClient.SendTo(send_buf, 0, send_buf.Length, System.Net.Sockets.SocketFlags.None, l_oendpoint)
                            Catch oSt_Ex As Exception
                                l_isent = -99
                            End Try
                            If l_isent > 0 Then l_ioutlen += l_isent
                        End If
                    End If
                    Try
                        SocketClient.Close()
                    Catch oc_Ex As Exception
                    End Try
                End If
            End If

            If l_ioutlen > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' The transmission runs synchronously on the caller's thread, so Log does not return until
        ''' the send completes or times out.
        ''' </summary>
        Public Sub Start()
            Call DoWork()
        End Sub

        Private Sub DoWork()
            ' This lock is separate from m_objLock, so other threads can keep writing files while
            ' one thread waits on the network.
            SyncLock cLog.m_objIPLock
                Try
                    Call DataTransmit(m_szMessage, m_szIP)
                Catch ex As Exception
                End Try
            End SyncLock
        End Sub

        Public Sub New(ByVal szMessage As String, ByVal szIP As String)
            m_szMessage = szMessage
            m_szIP = szIP
        End Sub
    End Class
#End Region

#Region "Private Shared Fields"
    ''' <summary>
    ''' Maps each eLogType to its cLogFileType. Only InitLogFiles adds entries, through AddLogFile.
    ''' </summary>
    Private Shared m_arrLogFiles As New Collections.Hashtable()
    Private Shared ReadOnly m_objLock As New Object
    Private Shared ReadOnly m_objIPLock As New Object
#End Region

#Region "Private Shared Classes"

    Private Class cLogFileType
        Private m_szFileName As String
        Private m_eLogID As eLogType
        Public ReadOnly Property FileName() As String
            Get
                ' Returning an empty string instead of Nothing keeps the file-name and wildcard
                ' concatenations well defined.
                If m_szFileName Is Nothing Then Return String.Empty
                Return m_szFileName
            End Get
        End Property
        Public Sub New(ByVal szFileName As String, ByVal eLogfileType As eLogType)
            Me.m_szFileName = szFileName
            Me.m_eLogID = eLogfileType
        End Sub
    End Class

#End Region

#Region "Private Shared Methods"

    Private Shared Sub AddLogFile(ByVal szFileName As String, ByVal eType As eLogType)
        ' The first registration of a type wins. Without this check, Hashtable.Add would throw on
        ' a duplicate key.
        If Not m_arrLogFiles.ContainsKey(eType) Then
            m_arrLogFiles.Add(eType, New cLogFileType(szFileName, eType))
        End If
    End Sub

    Public Shared Sub InitLogFiles(ByVal szAppPath As String)
        ' An empty table doubles as the "not yet initialised" flag. Only that first call registers
        ' the two types and creates the folder, so later calls with a different path create no
        ' folder there.
        If m_arrLogFiles.Count = 0 Then
            Call AddLogFile("IPBridge", eLogType.eIPBridge)
            Call AddLogFile("FromPOS", eLogType.eFromPos)
            Call cUtilities.CreateFolder(szAppPath & "LogFiles")
        End If
    End Sub

#End Region

#Region "Public Shared Methods. These can be called from Anywhere in the Program"

    Public Shared Sub Log(ByVal szAppPath As String, ByVal eLogFile As eLogType, ByVal szMessage As String)
        Dim dt As DateTime
        ' A missing or empty path or message, or eNONE, makes the call a no-op, so nothing is
        ' written and nothing is sent.
        If eLogFile = eLogType.eNONE OrElse szAppPath Is Nothing OrElse szAppPath.Length = 0 OrElse szMessage Is Nothing OrElse szMessage.Length = 0 Then Exit Sub
        ' The time is taken before waiting on the lock. Under contention, a later caller can win
        ' the lock first, so lines in a file may be slightly out of time order.
        dt = DateTime.Now
        SyncLock m_objLock
            Try
                ' Swallowing exceptions here means logging never throws into the caller.
                LogFileItem(szAppPath, dt, szMessage, eLogFile)
            Catch ex As Exception
            End Try
        End SyncLock
        ' The copy to another machine goes once the line is written.
        If LogToIP.Length > 0 Then
            Call New cLogToIP(szMessage, LogToIP).Start()
        End If
    End Sub

#End Region

    '*********************************************************************************************
    ' Constructors
    '*********************************************************************************************

    Public Sub New(ByVal szAppPath As String)
        MyBase.New()

        ' All state is shared, so constructing an instance only ensures the type table is filled
        ' and the folder exists.
        Call InitLogFiles(szAppPath)
    End Sub

End Class

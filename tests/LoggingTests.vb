Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Public Class LoggingTests
    ' The program's folder, as Form1 hands it to cLog.
    Private Shared ReadOnly m_szFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)
    ''' <summary>
    ''' The path form that cLog.Log and ClearOldLogFiles take, with the trailing backslash.
    ''' </summary>
    Private Shared ReadOnly m_szAppPath As String = m_szFolder & "\"

    Private Shared Function LogFile(ByVal szType As String) As String
        ' One file per log type and day, named by today's date as yyyyMMdd followed by the type
        ' name.
        Return Path.Combine(m_szFolder, "LogFiles", Date.Now.ToString("yyyyMMdd") & szType & ".Log")
    End Function

    Private Shared Function LogLines(ByVal szType As String) As String()
        ' A missing file reads as no lines, so callers can count lines without checking for it
        ' first.
        If Not File.Exists(LogFile(szType)) Then Return New String() {}
        Return File.ReadAllLines(LogFile(szType))
    End Function

    ''' <summary>
    ''' What the listener receives until a second passes with nothing.
    ''' </summary>
    Private Shared Function Received(ByVal objListener As UdpClient) As List(Of String)
        Dim arrReceived As New List(Of String)
        Dim objFrom As IPEndPoint = Nothing
        objListener.Client.ReceiveTimeout = 1000
        Try
            While True
                arrReceived.Add(Text.Encoding.ASCII.GetString(objListener.Receive(objFrom)))
            End While
        Catch ex As SocketException
        End Try
        Return arrReceived
    End Function

    <Fact>
    Public Sub LogWritesOneLineInItsLayoutAndNothingWithoutTypePathOrMessage()
        ' A unique message lets its line be found among lines that earlier runs left in the same
        ' day's file.
        Dim szMessage As String = "Log test " & Guid.NewGuid().ToString()
        Call cLog.ClearOldLogFiles(m_szAppPath)
        Call cLog.Log(m_szAppPath, cLog.eLogType.eIPBridge, szMessage & vbCrLf & "!")
        ' Pipes separate four fields: the short date, the time with four fractional digits, the
        ' writing thread's ID padded to ten digits, and the message with its line break removed.
        Assert.Matches("^" & Regex.Escape(Date.Now.ToShortDateString()) & "\|\d{2}:\d{2}:\d{2}\.\d{4}\|" &
                       Threading.Thread.CurrentThread.ManagedThreadId.ToString("D10") & "\|" & Regex.Escape(szMessage & "!") & "$",
                       LogLines("IPBridge").Single(Function(l) l.Contains(szMessage)))

        Call cLog.Log(m_szAppPath, cLog.eLogType.eNONE, szMessage)
        Call cLog.Log(String.Empty, cLog.eLogType.eIPBridge, szMessage)
        Call cLog.Log(m_szAppPath, cLog.eLogType.eIPBridge, String.Empty)
        ' The calls without a type, a path or a message add nothing, so the message still appears
        ' once and no file lacking a type name is made.
        Assert.Equal(1, LogLines("IPBridge").Count(Function(l) l.Contains(szMessage)))
        Assert.False(File.Exists(LogFile(String.Empty)))
    End Sub

    <Fact>
    Public Sub ClearOldLogFilesKeepsFortyDays()
        Dim szFolder As String = Path.Combine(m_szFolder, "LogFiles")
        Dim szOld As String = Path.Combine(szFolder, "20000101IPBridge.Log")
        Dim szNewer As String = Path.Combine(szFolder, "20000102IPBridge.Log")
        Directory.CreateDirectory(szFolder)
        File.WriteAllText(szOld, "old")
        File.WriteAllText(szNewer, "newer")
        ' One file is just past forty days old and one just within it. Both names carry old dates,
        ' so the file that survives shows that age is judged by last write time.
        File.SetLastWriteTime(szOld, Date.Now.AddDays(-41))
        File.SetLastWriteTime(szNewer, Date.Now.AddDays(-39))
        Try
            Call cLog.ClearOldLogFiles(m_szAppPath)
            Assert.False(File.Exists(szOld))
            Assert.True(File.Exists(szNewer))
        Finally
            ' Otherwise the kept file would stay in the log folder.
            File.Delete(szNewer)
        End Try
    End Sub

    <Fact>
    Public Sub LogToIPSendsEachLineByUdpToPort6000()
        ' Port 6000 on loopback is where cLog sends its UDP copies.
        Using objListener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 6000))
            Try
                cLog.LogToIP = "127.0.0.1"
                Call cLog.Log(m_szAppPath, cLog.eLogType.eIPBridge, "UDP copy")
                Assert.Contains("UDP copy", Received(objListener))

                ' An address that does not parse sends nothing and lets no exception out of Log.
                cLog.LogToIP = "no address"
                Call cLog.Log(m_szAppPath, cLog.eLogType.eIPBridge, "not sent")
                Assert.DoesNotContain("not sent", Received(objListener))
            Finally
                ' LogToIP is shared, so it is cleared for the tests that follow.
                cLog.LogToIP = String.Empty
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub APosPacketGoesToTheFromPosLog()
        Dim objBeat As New cPoslinkRoomsPacket.cHeartBeatEnq()
        ' A unique area ID makes this packet's log line tell apart from earlier ones.
        objBeat.m_szAreaID = Guid.NewGuid().ToString()
        objBeat.m_iTimeOutSeconds = 5
        Using objRunner As New cFormRunner()
            Assert.NotNull(objRunner.Send(objBeat.PosLinkSendString()))
        End Using
        ' Each FromPOS line ends with a pipe and the packet exactly as sent, without its vbLf.
        Assert.Contains(LogLines("FromPOS"), Function(l) l.EndsWith("|" & objBeat.PosLinkSendString()))
    End Sub
End Class

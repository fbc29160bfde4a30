Imports System.IO.Ports
Imports System.Text

''' <summary>
''' The serial link to the PMS on a SerialPort: 8 data bits, no parity.
''' </summary>
Public Class cSerialController
    Inherits cController

    ''' <summary>
    ''' Nothing until the first Connect, and each Connect builds a new SerialPort.
    ''' </summary>
    Private m_objPort As SerialPort
    ''' <summary>
    ''' Kept alongside the base class's port and baud so that Reconnect reopens with the same
    ''' settings.
    ''' </summary>
    Private m_eStopBits As StopBits

    Public Overrides Function Connect(ByVal szPort As String, ByVal iBaud As Integer, ByVal eStopBits As StopBits) As cConnectResult
        Dim connectres As New cConnectResult()
        ' The settings are stored before opening, so Reconnect repeats them even after a failed
        ' open.
        m_szPort = szPort
        m_iBaud = iBaud
        m_eStopBits = eStopBits
        Try
            m_objPort = New SerialPort(szPort, iBaud, Parity.None, 8, eStopBits)
            ' Characters map to bytes through the system default code page. GetReply uses the same
            ' encoding to rebuild m_arrBytes.
            m_objPort.Encoding = Encoding.Default
            m_objPort.Open()
            connectres.m_bConnected = True
        Catch ex As Exception
            ' Never throws. A failure comes back as m_bConnected False with the exception text.
            connectres.m_szError = ex.Message
        End Try
        Return connectres
    End Function

    Public Overrides Function Reconnect() As cConnectResult
        Call Disconnect()
        Return Connect(m_szPort, m_iBaud, m_eStopBits)
    End Function

    Public Overrides Sub Disconnect()
        ' Calling Disconnect before any Connect does nothing.
        If m_objPort Is Nothing Then Exit Sub
        Try
            m_objPort.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Drops what is left of an earlier reply, then writes szData and the Terminator.
    ''' </summary>
    Public Overrides Function SendData(ByVal szData As String) As cSendDataResult
        Dim res As New cSendDataResult()
        Try
            m_objPort.DiscardInBuffer()
            m_objPort.Write(szData & Terminator)
            res.m_bSent = True
        Catch ex As Exception
            ' A closed or missing port ends up here as m_bSent False, which leads Exchange to
            ' reconnect.
            res.m_szError = ex.Message
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Reads until the start marker, the end marker and iCheckSumBytes more characters have come,
    ''' or the timeout has passed.
    ''' </summary>
    Public Overrides Function GetReply(ByVal iTimeoutSeconds As Integer, ByVal szStartMarker As String, ByVal szEndMarker As String, ByVal iCheckSumBytes As Integer) As cGetReplyResult
        Dim res As New cGetReplyResult()
        Dim objTimer As New cWaitTimer(iTimeoutSeconds)
        Dim bComplete As Boolean = False
        Do
            Try
                If m_objPort.BytesToRead > 0 Then
                    res.m_szData &= m_objPort.ReadExisting()
                Else
                    ' Waits 10 ms between polls.
                    System.Threading.Thread.Sleep(10)
                End If
            Catch ex As Exception
                res.m_bError = True
                res.m_szError = ex.Message
                Exit Do
            End Try
            Dim iStart As Integer = InStr(res.m_szData, szStartMarker)
            If iStart > 0 Then
                Dim iEnd As Integer = InStr(iStart + Len(szStartMarker), res.m_szData, szEndMarker)
                ' Complete needs the end marker plus iCheckSumBytes further characters. For STX
                ' "AB" ETX and 4 checksum characters, iStart is 1 and iEnd is 4, so the length
                ' must be at least 4 + 1 - 1 + 4 = 8.
                bComplete = iEnd > 0 AndAlso res.m_szData.Length >= iEnd + Len(szEndMarker) - 1 + iCheckSumBytes
            End If
            ' The timeout is checked only while the reply is incomplete, so a reply finishing on
            ' the last poll still succeeds.
            If Not bComplete AndAlso objTimer.TimerNowDue Then
                res.m_bError = True
                res.m_szError = "Timeout waiting for reply"
            End If
        Loop Until bComplete OrElse res.m_bError
        ' The block runs from STX through ETX and leaves out the checksum. It is empty when either
        ' marker never arrived.
        res.m_szDataBlock = cUtilities.GetDataBlock(res.m_szData, szStartMarker, szEndMarker)
        res.m_arrBytes = Encoding.Default.GetBytes(res.m_szData)
        Return res
    End Function
End Class

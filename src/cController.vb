' Defines a base serial-link controller whose Connect, Reconnect, SendData, GetReply and
' Disconnect methods are all overridable. Here each function only returns a result object with its
' success flag left False and the error text "Not Implemented", and Disconnect does nothing. So a
' caller that checks the flag sees a failure unless a derived class overrides the call. Results
' come back in small nested classes whose error and data strings start empty rather than Nothing.
' The base class never assigns port, baud or terminator; the Terminator property is the only code
' here that touches one of them.
Imports System.IO.Ports

Public Class cController

       Public m_szPort As String
       Public m_iBaud As Integer
       Public m_szTerminator As String

       Public Class cConnectResult
           Public m_bConnected As Boolean
           Public m_szError As String = String.Empty
       End Class

       Public Class cSendDataResult
           Public m_bSent As Boolean
           Public m_szError As String = String.Empty
       End Class

       Public Class cGetReplyResult
           Public m_bError As Boolean
           Public m_szError As String = String.Empty
           Public m_szData As String = String.Empty
           Public m_szDataBlock As String = String.Empty
           Public m_arrBytes() As Byte
       End Class


       Public Overridable Function Reconnect() As cConnectResult
           Dim connectres As New cConnectResult() 'create blank result
           connectres.m_szError = "Not Implemented"
           Return connectres
       End Function

       ''' <summary>
       ''' Reading never yields Nothing: an unset terminator reads back as an empty string, so
       ''' callers can append or compare it without a null check.
       ''' </summary>
       Public Property Terminator() As String
           Get
               If m_szTerminator Is Nothing Then Return String.Empty
               Return m_szTerminator
           End Get
           Set(ByVal value As String)
               m_szTerminator = value
           End Set
       End Property

       Public Overridable Function SendData(ByVal szData As String) As cSendDataResult
           Dim res As New cSendDataResult()
           res.m_szError = "Not Implemented"
           Return res
       End Function

       Public Overridable Function GetReply(ByVal iTimeoutSeconds As Integer, ByVal szStartMarker As String, ByVal szEndMarker As String, ByVal iCheckSumBytes As Integer) As cGetReplyResult
           Dim res As New cGetReplyResult()
           res.m_szError = "Not Implemented"
           Return res
       End Function

       Public Overridable Sub Disconnect()

       End Sub

       Public Overridable Function Connect(ByVal szPort As String, ByVal iBaud As Integer, ByVal eStopBits As IO.Ports.StopBits) As cConnectResult
           Dim connectres As New cConnectResult() 'create blank result
           connectres.m_szError = "Not Implemented"
           Return connectres
       End Function
End Class

Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

' Tests that share the listen port or the serial line must not run side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Form1 as the program does, on a thread of its own with a message loop, and talks to it
''' as a POS terminal does.
''' </summary>
Public Class cFormRunner
    Implements IDisposable

    ''' <summary>
    ''' Written into the ListenPort setting before each form starts, and the port every test client
    ''' connects to.
    ''' </summary>
    Public Const LISTEN_PORT As Integer = 15000
    Public m_objForm As Form1
    Private m_objThread As Thread

    ''' <summary>
    ''' IPBridge's end of the serial line that stubs/standins.sh sets up.
    ''' </summary>
    Public Shared ReadOnly Property StandInComPort() As String
        Get
            Return Environment.GetEnvironmentVariable("IPBRIDGE_COMPORT")
        End Get
    End Property

    Public Sub New(Optional ByVal szComPort As String = Nothing, Optional ByVal szInterfaceType As String = "Rooms")
        Dim objShown As New ManualResetEvent(False)
        ' The settings are written before the form's thread starts. When szComPort is Nothing, the
        ' port comes from the environment variable.
        Global.IPBridge.My.MySettings.Default("ListenPort") = LISTEN_PORT
        Global.IPBridge.My.MySettings.Default("ComPort") = If(szComPort, StandInComPort)
        Global.IPBridge.My.MySettings.Default("InterfaceType") = szInterfaceType
        m_objThread = New Thread(Sub()
                                     m_objForm = New Form1()
                                     AddHandler m_objForm.Shown, Sub() objShown.Set()
                                     Application.Run(m_objForm)
                                 End Sub)
        ' Windows Forms needs a single-threaded apartment for its message loop.
        m_objThread.SetApartmentState(ApartmentState.STA)
        m_objThread.Start()
        ' Shown fires once the form is up and its message loop is running, so Invoke and TCP calls
        ' can follow. 30 s is the longest wait.
        Assert.True(objShown.WaitOne(30000), "Form1 did not start")
    End Sub

    ''' <summary>
    ''' Sends one packet and returns the answer up to vbLf, or Nothing where none comes in time.
    ''' </summary>
    Public Function Send(ByVal szPacket As String, Optional ByVal iTimeoutMs As Integer = 30000) As String
        Using objClient As New TcpClient("127.0.0.1", LISTEN_PORT)
            Dim objStream As NetworkStream = objClient.GetStream()
            ' vbLf ends the packet for the form, and Encoding.Default is used for both sending and
            ' reading.
            Dim arrPacket() As Byte = Encoding.Default.GetBytes(szPacket & vbLf)
            Dim objAnswer As New IO.MemoryStream()
            objClient.ReceiveTimeout = iTimeoutMs
            objStream.Write(arrPacket, 0, arrPacket.Length)
            Try
                ' Reading stops at byte 10 (vbLf), which is not kept, or at end of stream, which
                ' returns whatever came so far.
                Dim iByte As Integer = objStream.ReadByte()
                While iByte >= 0 AndAlso iByte <> 10
                    objAnswer.WriteByte(CByte(iByte))
                    iByte = objStream.ReadByte()
                End While
            Catch ex As IO.IOException
                Return Nothing
            End Try
            Return Encoding.Default.GetString(objAnswer.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' The request uses fixed ECR 2, port 1 and site SITE1. The answer goes into a fresh object
    ''' because decoding appends rooms.
    ''' </summary>
    Public Function GuestEnquiry(ByVal szRoom As String) As cPoslinkRoomsPacket.cGuestEnquiry
        Dim objEnq As New cPoslinkRoomsPacket.cGuestEnquiry()
        objEnq.m_szRoomNo = szRoom
        objEnq.m_iEcrNo = 2
        objEnq.m_iPortNo = 1
        objEnq.m_szSiteID = "SITE1"
        objEnq.m_iTimeOutSeconds = 5
        Dim objAnswer As New cPoslinkRoomsPacket.cGuestEnquiry()
        objAnswer.DecodeResponseToPosLink(Send(objEnq.PosLinkSendString()))
        Return objAnswer
    End Function

    Public Function RoomCharge(ByVal szRoom As String, ByVal dAmount As Double, ByVal lTransNo As Long) As cPoslinkRoomsPacket.cRoomCharge
        Dim objCharge As New cPoslinkRoomsPacket.cRoomCharge()
        objCharge.m_szRoomNo = szRoom
        objCharge.m_iEcrNo = 2
        objCharge.m_iPortNo = 1
        objCharge.m_szSiteID = "SITE1"
        objCharge.m_iTimeOutSeconds = 5
        objCharge.m_lTransNo = lTransNo
        objCharge.m_iGuestNumber = 1
        ' The item is dAmount less 1, and tax and service add 0.50 each, so the total is dAmount:
        ' 12.5 gives 11.5 + 0.5 + 0.5.
        objCharge.AddItem(1, 1, CDec(dAmount - 1), "Dinner", "1")
        objCharge.m_dTaxTotal = 0.5
        objCharge.m_dCalcServiceCharge = 0.5
        Dim objAnswer As New cPoslinkRoomsPacket.cRoomCharge()
        objAnswer.DecodeResponseToPosLink(Send(objCharge.PosLinkSendString()))
        Return objAnswer
    End Function

    Public Function HeartBeat() As cPoslinkRoomsPacket.cHeartBeatEnq
        Dim objBeat As New cPoslinkRoomsPacket.cHeartBeatEnq()
        objBeat.m_iTimeOutSeconds = 5
        Dim objAnswer As New cPoslinkRoomsPacket.cHeartBeatEnq()
        objAnswer.DecodeResponseToPosLink(Send(objBeat.PosLinkSendString()))
        Return objAnswer
    End Function

    Public Function StatusLines() As String()
        ' The list box belongs to the form's thread, so it is read through Invoke.
        Return DirectCast(m_objForm.Invoke(Function() m_objForm.lstStatus.Items.Cast(Of String)().ToArray()), String())
    End Function

    ''' <summary>
    ''' Waits up to ten seconds for a status line that starts with szStart.
    ''' </summary>
    Public Function WaitForStatus(ByVal szStart As String) As String
        ' Polls 100 times at 100 ms apart, then gives Nothing if no line has matched.
        For i As Integer = 1 To 100
            Dim szLine As String = StatusLines().FirstOrDefault(Function(l) l.StartsWith(szStart))
            If szLine IsNot Nothing Then Return szLine
            Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the form on its own thread ends Application.Run and lets that thread finish.
        ' Join then waits up to 30 s.
        m_objForm.Invoke(Sub() m_objForm.Close())
        m_objThread.Join(30000)
    End Sub
End Class

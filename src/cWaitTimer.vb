''' <summary>
''' A timeout that falls due a number of seconds after it was last set.
''' </summary>
Public Class cWaitTimer
    Private m_iTimeOutSeconds As Integer
    Private m_dtStart As DateTime

    Public Property TimeOutSeconds() As Integer
        Get
            Return m_iTimeOutSeconds
        End Get
        Set(ByVal value As Integer)
            ' Setting the timeout starts the wait again from now.
            m_iTimeOutSeconds = value
            m_dtStart = DateTime.UtcNow
        End Set
    End Property

    Public ReadOnly Property TimerNowDue() As Boolean
        Get
            Return DateTime.UtcNow >= m_dtStart.AddSeconds(m_iTimeOutSeconds)
        End Get
    End Property

    Public Sub New(ByVal iSeconds As Integer)
        TimeOutSeconds = iSeconds
    End Sub
End Class

' Stand-in for the hotel's property management system (PMS), a host program that cannot be had
' here. It sits on the far end of the serial line and answers IPBridge's Rooms frames and
' Fidelio records from its own small guest table (guests.txt), keeping each room's balance and
' a check number counter in memory. It prints each request and answer.
' Usage: PmsStandIn.exe <serial port> <guest table>
Imports System.Globalization
Imports System.IO.Ports
Imports System.Text

Module PmsStandIn
    Private Const SOH As Char = ChrW(1)
    Private Const STX As Char = ChrW(2)
    Private Const ETX As Char = ChrW(3)
    Private Const EOT As Char = ChrW(4)

    Private Class cGuest
        Public m_szRoom As String
        Public m_szFolioID As String
        Public m_szName As String
        Public m_szState As String
        Public m_dCreditLimit As Double
    End Class

    Private m_arrGuests As New List(Of cGuest)
    Private m_arrBalances As New Dictionary(Of String, Double)
    Private m_iCheckNo As Integer

    Sub Main(ByVal args() As String)
        For Each szLine As String In IO.File.ReadAllLines(args(1))
            Dim arrFields() As String = szLine.Split("|"c)
            If szLine.StartsWith("#") OrElse arrFields.Length < 5 Then Continue For
            Dim objGuest As New cGuest
            objGuest.m_szRoom = arrFields(0)
            objGuest.m_szFolioID = arrFields(1)
            objGuest.m_szName = arrFields(2)
            objGuest.m_szState = arrFields(3)
            objGuest.m_dCreditLimit = Double.Parse(arrFields(4), CultureInfo.InvariantCulture)
            m_arrGuests.Add(objGuest)
        Next

        Dim objPort As New SerialPort(args(0), 9600, Parity.None, 8, StopBits.One)
        objPort.Encoding = Encoding.Default
        objPort.Open()
        Console.WriteLine("PMS stand-in on " & args(0) & ", " & m_arrGuests.Count & " guests")
        While True
            Dim cFirst As Char = ChrW(objPort.ReadChar())
            Dim szRequest As String = cFirst
            Dim szAnswer As String
            If cFirst = SOH Then
                Do
                    szRequest &= ChrW(objPort.ReadChar())
                Loop Until szRequest.EndsWith(EOT)
                szAnswer = RoomsAnswer(szRequest)
            ElseIf cFirst = STX Then
                Do
                    szRequest &= ChrW(objPort.ReadChar())
                Loop Until szRequest.EndsWith(ETX)
                szRequest &= ChrW(objPort.ReadChar())
                szAnswer = FidelioAnswer(szRequest)
            Else
                Continue While
            End If
            Console.WriteLine("request: " & Visible(szRequest))
            Console.WriteLine("answer:  " & Visible(szAnswer))
            If szAnswer.Length > 0 Then objPort.Write(szAnswer)
        End While
    End Sub

    Private Function Visible(ByVal szData As String) As String
        Dim szOut As String = String.Empty
        For Each c As Char In szData
            If AscW(c) < 32 Then szOut &= "<" & AscW(c).ToString("X2") & ">" Else szOut &= c
        Next
        Return szOut
    End Function

    ''' <summary>
    ''' The guests of a room; a room the table does not hold has none.
    ''' </summary>
    Private Function Guests(ByVal szRoom As String) As List(Of cGuest)
        Return m_arrGuests.FindAll(Function(g) g.m_szRoom = szRoom.Trim())
    End Function

    ''' <summary>
    ''' The Rooms status of a request for the room: 01 occupied, 02 unknown, 03 vacant, 04 checked
    ''' out, and 05 where dCharge takes the balance past the credit limit; an accepted charge is
    ''' added to the balance.
    ''' </summary>
    Private Function RoomStatus(ByVal szRoom As String, ByVal dCharge As Double) As String
        Dim arrGuests As List(Of cGuest) = Guests(szRoom)
        If arrGuests.Count = 0 Then Return "02"
        If arrGuests(0).m_szState = "vacant" Then Return "03"
        If arrGuests(0).m_szState = "checkedout" Then Return "04"
        Dim dBalance As Double = 0
        m_arrBalances.TryGetValue(arrGuests(0).m_szRoom, dBalance)
        If dBalance + dCharge > arrGuests(0).m_dCreditLimit Then Return "05"
        m_arrBalances(arrGuests(0).m_szRoom) = dBalance + dCharge
        Return "01"
    End Function

    Private Function ErrorText(ByVal szStatus As String) As String
        Select Case szStatus
            Case "02" : Return "Invalid Room Number"
            Case "03" : Return "Vacant Room"
            Case "04" : Return "Occupied but checked out"
            Case Else : Return "No Credit"
        End Select
    End Function

    Private Function CheckSum(ByVal szData As String) As String
        Dim lSum As Long = 0
        For Each c As Char In szData
            lSum += AscW(c)
        Next
        Return (lSum And &HFFFF).ToString("X4")
    End Function

    Private Function Amount(ByVal szBody As String, ByVal iStart As Integer) As Double
        Return Long.Parse(szBody.Substring(iStart, 8), CultureInfo.InvariantCulture) / 100
    End Function

    ''' <summary>
    ''' Answers a Rooms frame: SOH, 18-character header, STX, type, status, data, ETX, checksum,
    ''' EOT, with the request's header. A frame with a wrong checksum gets no answer.
    ''' </summary>
    Private Function RoomsAnswer(ByVal szFrame As String) As String
        Dim iEtx As Integer = szFrame.IndexOf(ETX)
        If iEtx < 20 OrElse szFrame.Substring(iEtx + 1, 4) <> CheckSum(szFrame.Substring(0, iEtx + 1)) Then Return String.Empty
        Dim szBody As String = szFrame.Substring(20, iEtx - 20)
        Dim szType As String = szBody.Substring(0, 2)
        Dim szData As String
        Select Case szType
            Case "01"
                szData = RoomStatus(szBody.Substring(3, 4), 0)
                If szData = "01" Then
                    Dim objGuest As cGuest = Guests(szBody.Substring(3, 4))(0)
                    szData &= objGuest.m_szFolioID.PadRight(1).Substring(0, 1) & objGuest.m_szName.PadRight(23).Substring(0, 23)
                End If
            Case "02"
                Dim dCharge As Double = 0
                For iStart As Integer = 48 To 80 Step 8
                    dCharge += Amount(szBody, iStart)
                Next
                szData = RoomStatus(szBody.Substring(18, 4), dCharge)
                If szData = "01" Then
                    m_iCheckNo += 1
                    szData &= m_iCheckNo.ToString("000000")
                End If
            Case Else
                szData = "00"
        End Select
        Dim szAnswer As String = szFrame.Substring(0, 20) & szType & szData & ETX
        Return szAnswer & CheckSum(szAnswer) & EOT
    End Function

    Private Function BCC(ByVal szData As String) As Char
        Dim iBCC As Integer = 0
        For Each b As Byte In Encoding.Default.GetBytes(szData)
            iBCC = iBCC Xor b
        Next
        Return ChrW(iBCC)
    End Function

    Private Function FidelioRecord(ByVal szType As String, ByVal szFields As String) As String
        Dim szRecord As String = szType & "|" & szFields & ETX
        Return STX & szRecord & BCC(szRecord)
    End Function

    ''' <summary>
    ''' Answers a Fidelio record, STX, type, "|", code and data and "|" for each field, ETX and
    ''' the BCC. LS, LD, LR and LE, and a record with a wrong BCC, get no answer.
    ''' </summary>
    Private Function FidelioAnswer(ByVal szFrame As String) As String
        Dim szRecord As String = szFrame.Substring(1, szFrame.Length - 2)
        If BCC(szRecord) <> szFrame.Chars(szFrame.Length - 1) Then Return String.Empty
        Dim arrFields As New Dictionary(Of String, String)
        For Each szField As String In szRecord.TrimEnd(ETX).Split("|"c)
            If szField.Length >= 2 Then arrFields(szField.Substring(0, 2)) = szField.Substring(2)
        Next
        Dim szType As String = szRecord.Substring(0, 2)
        If szType = "LA" Then Return FidelioRecord("LA", "DA" & Date.Now.ToString("yyMMdd") & "|TI" & Date.Now.ToString("HHmmss") & "|")
        If szType <> "PR" Then Return String.Empty

        Dim szPosting As String = "P#" & arrFields("P#") & "|WS" & arrFields("WS") & "|"
        Dim szRoom As String
        Dim szStatus As String
        If arrFields.ContainsKey("PI") Then
            szRoom = arrFields("PI")
            szStatus = RoomStatus(szRoom, 0)
            If szStatus = "01" Then
                Dim szGuests As String = String.Empty
                For Each objGuest As cGuest In Guests(szRoom)
                    szGuests &= "RN" & szRoom & "|G#" & objGuest.m_szFolioID & "|GN" & objGuest.m_szName & "|"
                Next
                Return FidelioRecord("PL", szPosting & szGuests)
            End If
        Else
            szRoom = arrFields("RN")
            szStatus = RoomStatus(szRoom, Long.Parse(arrFields("TA"), CultureInfo.InvariantCulture) / 100)
            If szStatus = "01" Then Return FidelioRecord("PA", "RN" & szRoom & "|ASOK|" & szPosting)
        End If
        Return FidelioRecord("PA", "RN" & szRoom & "|AS" & "NG" & szStatus & "|CT" & ErrorText(szStatus) & "|" & szPosting)
    End Function
End Module

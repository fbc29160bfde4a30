' Builds and parses messages held as an ordered list of two-character codes with data values. An
' Init method clears the list, sets the message type and adds fixed entries. SendString frames the
' list as pipe-separated fields with STX, ETX and an XOR check character, while XMLSendString
' renders the same list as attributes of one XML element. Decode and DecodeXML refill the list
' from a reply, after which GetString, GetStringArray and GetArrayString look values up by code.
Imports System.Xml

Public Class cFidelioCommand

    ''' <summary>
    ''' One entry holds the code used in the pipe form, its data, and the attribute name used in the
    ''' XML form. An empty attribute name keeps the entry out of the XML form.
    ''' </summary>
    Private Class cFidelioCommandItem
        Public m_szCommand As String = String.Empty
        Public m_szData As String = String.Empty
        Public m_szXMLField As String = String.Empty

        Public Sub New(ByVal szCommand As String, ByVal szData As String, ByVal szXMLField As String)
            m_szCommand = szCommand
            m_szData = szData
            m_szXMLField = szXMLField
        End Sub
    End Class

    ''' <summary>
    ''' Entries keep insertion order, which is the order they are written out, and duplicate codes
    ''' are all kept.
    ''' </summary>
    Private m_arrCommands As New ArrayList()

    Private m_szMessageType As String = String.Empty

    Public Sub AddCommand(ByVal szCmd As String, ByVal szData As String, ByVal szXMLField As String)
        Dim itm As New cFidelioCommandItem(szCmd, szData, szXMLField)
        m_arrCommands.Add(itm)
    End Sub

    Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Return (System.Text.Encoding.Default.GetBytes(stringToConvert))
    End Function

    ''' <summary>
    ''' XORs every byte of the string after encoding it with the system default code page; for "LA"
    ''' that is 76 Xor 65 = 13. An empty string gives 0.
    ''' </summary>
    Private Function CalcBCC(ByVal szData As String) As Integer
        Dim btes() As Byte = ConvertStringToByteArray(szData)

        Dim iBCC As Integer = 0
        For c As Integer = 0 To btes.Length - 1
            iBCC = iBCC Xor btes(c)
        Next

        Return iBCC
    End Function

    ''' <summary>
    ''' Turns the XOR result, which stays within 0 to 255, into the single character appended after
    ''' ETX. If the conversion throws, no check character is sent.
    ''' </summary>
    Private Function CalcCheckSum(ByVal szSendString As String) As String
        Dim iVal As Integer = 0

        iVal = CalcBCC(szSendString)

        Dim szVal As String = String.Empty

        Try
            szVal = Chr(iVal)
        Catch ex As Exception
        End Try

        Return szVal
    End Function

    Public Function XMLSendString(ByVal szXMLHeader As String) As String
        Dim szBuild As String = String.Empty

        szBuild &= "<"
        szBuild &= szXMLHeader

        For Each fidcmd As cFidelioCommandItem In m_arrCommands
            If fidcmd.m_szXMLField.Length > 0 Then
                If szBuild.Length > 0 Then szBuild &= " "
                ' Values are escaped, so quotes, ampersands and angle brackets in the data cannot
                ' break the attribute.
                szBuild &= fidcmd.m_szXMLField & "=" & Chr(34) & System.Security.SecurityElement.Escape(fidcmd.m_szData) & Chr(34)
            End If
        Next

        szBuild &= "/>"

        ' The XML form is framed by STX and ETX but carries no check character.
        Return Chr(ASCII.STX) & szBuild & Chr(ASCII.ETX)
    End Function

    ''' <summary>
    ''' Type "LA" with one entry "XX" = "1" gives STX, then "LA|XX1|", then ETX, then the check
    ''' character.
    ''' </summary>
    Public Function SendString() As String
        Dim szBuild As String = String.Empty
        szBuild &= m_szMessageType
        szBuild &= Chr(ASCII.FS)

        For Each fidcmd As cFidelioCommandItem In m_arrCommands
            szBuild &= fidcmd.m_szCommand
            szBuild &= fidcmd.m_szData
            szBuild &= Chr(ASCII.FS)
        Next

        szBuild &= Chr(ASCII.ETX)

        ' The check covers everything from the message type through ETX, but not the leading STX.
        Dim sCheckSum As String = CalcCheckSum(szBuild)

        Return Chr(ASCII.STX) & szBuild & sCheckSum
    End Function

    Public Enum ASCII As Byte
        STX = 2
        ETX = 3
        FS = 124
    End Enum

    Private Function SmallDate() As String
        ' The year is the current year minus 2000, padded, giving a six-digit yymmdd string.
        Dim szYear As String = (Date.Now.Year - 2000).ToString.PadLeft(2, "0"c)
        Dim szMonth As String = Date.Now.Month.ToString.PadLeft(2, "0"c)
        Dim szDay As String = Date.Now.Day.ToString.PadLeft(2, "0"c)

        Return szYear & szMonth & szDay
    End Function

    ''' <summary>
    ''' Builds a six-digit hhmmss string from the local clock in 24-hour time.
    ''' </summary>
    Private Function SmallTime() As String
        Dim szHour As String = Date.Now.Hour.ToString.PadLeft(2, "0"c)
        Dim szMin As String = Date.Now.Minute.ToString.PadLeft(2, "0"c)
        Dim szSec As String = Date.Now.Second.ToString.PadLeft(2, "0"c)

        Return szHour & szMin & szSec
    End Function

    Public Sub InitLinkDescriptionMsg()
        m_arrCommands.Clear()
        m_szMessageType = "LD"

        AddCommand("DA", SmallDate(), "Date")
        AddCommand("TI", SmallTime(), "Time")
        AddCommand("V#", "1.0", "VerNum")
        AddCommand("IF", "PO", "InterfaceFamily")
    End Sub

    Public Sub InitLinkAliveMsg()
        m_arrCommands.Clear()
        m_szMessageType = "LA"

        AddCommand("DA", SmallDate(), "Date")
        AddCommand("TI", SmallTime(), "Time")
    End Sub

    ''' <summary>
    ''' Any iSeq other than 1, 2 or 3 leaves an LR message with no entries. These entries have no
    ''' XML names, so they appear only in SendString output.
    ''' </summary>
    Public Sub InitLinkRecordMsg(ByVal iSeq As Integer)
        m_arrCommands.Clear()
        m_szMessageType = "LR"

        Select Case iSeq
            Case 1
                AddCommand("RI", "PR", String.Empty)
                AddCommand("FL", "SOWSIDPIDATIP#PMSTRNG#GNTAC#CVS1S2S3S4S5S6S7S8S9T1T2T3T4T5T6T7T8T9D1D2D3D4D5D6D7D8D9SCTPT#", String.Empty)
            Case 2
                AddCommand("RI", "PL", String.Empty)
                AddCommand("FL", "SOWSIDPIDATIP#RNG#GNCLNP", String.Empty)
            Case 3
                AddCommand("RI", "PA", String.Empty)
                AddCommand("FL", "RNASDATICTSOWSP#", String.Empty)
        End Select
    End Sub

    ''' <summary>
    ''' Amounts are kept as whole hundredths, so 12.5 is stored as 1250; CLng rounds any fraction
    ''' that remains after scaling.
    ''' </summary>
    Public Class cRoomChargeItem
        Public m_lTotal As Long
        Public m_lSubNo As Integer

        Public Sub AddValue(dVal As Double)
            Dim lVal As Long = CLng(dVal * 100)
            m_lTotal += lVal
        End Sub

        Public Sub New(ByVal iSubNo As Integer, ByVal dVal As Double)
            m_lTotal = CLng(dVal * 100)
            m_lSubNo = iSubNo
        End Sub
    End Class

    Public Sub InitPostingEnquiry(ByVal szSiteID As String, ByVal iEcrNo As Integer, ByVal iPostingNo As Integer, ByVal szGuestNo As String, ByVal szRoomNo As String, ByVal lCheckNo As Long, ByVal arrRoomItems As SortedList)
        m_arrCommands.Clear()
        m_szMessageType = "PR"

        ' Workstation numbers above 99 are capped so the padded WS value stays two digits; 7
        ' becomes "07".
        If iEcrNo > 99 Then iEcrNo = 99

        ' The total sums every item, including zero or negative ones left out of the subtotal
        ' entries below. Items of 1250 and 0 give TA 1250 and a single S entry.
        Dim totalVal As Long = 0
        For Each rmitm As DictionaryEntry In arrRoomItems
            Dim rmCharge As cRoomChargeItem = CType(rmitm.Value, cRoomChargeItem)
            totalVal += rmCharge.m_lTotal
        Next

        ' The outlet is cut to its first five characters, and Nothing becomes empty.
        If Not (szSiteID Is Nothing) Then
            If szSiteID.Length > 5 Then
                szSiteID = Mid(szSiteID, 1, 5)
            End If
        Else
            szSiteID = String.Empty
        End If

        AddCommand("DA", SmallDate(), "Date")
        AddCommand("TI", SmallTime(), "Time")
        AddCommand("SO", szSiteID, "SalesOutlet")
        AddCommand("WS", iEcrNo.ToString.PadLeft(2, "0"c), "WSNum")
        AddCommand("ST", "2", "ServingTime")
        AddCommand("ID", "0", "UserID")
        AddCommand("P#", CStr(iPostingNo), "PostNum")
        AddCommand("RN", szRoomNo, "RoomNum")
        AddCommand("G#", szGuestNo, "GuestNum")
        AddCommand("TA", CStr(totalVal), "TotalAmount")
        If lCheckNo > 0 Then AddCommand("C#", CStr(lCheckNo), "CheckNum")

        For Each rmitm As DictionaryEntry In arrRoomItems
            Dim rmCharge As cRoomChargeItem = CType(rmitm.Value, cRoomChargeItem)
            If rmCharge.m_lTotal > 0 Then
                ' The code is built from the sub-number, so sub-number 3 yields "S3" with the
                ' attribute "Subtotal3".
                AddCommand("S" & rmCharge.m_lSubNo, CStr(rmCharge.m_lTotal), "Subtotal" & rmCharge.m_lSubNo)
            End If
        Next

        ' This entry has no XML name, so it is sent only in the pipe form.
        AddCommand("PT", "C", String.Empty)

    End Sub

    Public Sub InitRoomEnquiry(ByVal szSiteID As String, ByVal iEcrNo As Integer, ByVal iPostingNo As Integer, ByVal szRoomNo As String)
        m_arrCommands.Clear()

        If iEcrNo > 99 Then iEcrNo = 99

        If Not (szSiteID Is Nothing) Then
            If szSiteID.Length > 5 Then
                szSiteID = Mid(szSiteID, 1, 5)
            End If
        Else
            szSiteID = String.Empty
        End If

        m_szMessageType = "PR"
        AddCommand("DA", SmallDate(), "Date")
        AddCommand("TI", SmallTime(), "Time")
        ' The attribute name is empty, so the outlet is left out of the XML form of a room
        ' enquiry.
        AddCommand("SO", szSiteID, "")
        AddCommand("WS", iEcrNo.ToString.PadLeft(2, "0"c), "WSNum")
        AddCommand("ST", "2", "ServingTime")
        AddCommand("ID", "0", "UserID")
        AddCommand("P#", CStr(iPostingNo), "PostNum")
        AddCommand("PI", szRoomNo, "PostInformation")
        AddCommand("PM", "ROOM", "PaymentMethod")

    End Sub

    Public Sub InitLinkStartCommand()
        m_arrCommands.Clear()
        m_szMessageType = "LS"
        AddCommand("DA", SmallDate(), "Date")
        AddCommand("TA", SmallTime(), "Time")
    End Sub

    Public Sub InitLinkStopCommand()
        m_arrCommands.Clear()
        m_szMessageType = "LE"
        AddCommand("DA", SmallDate(), "Date")
        AddCommand("TA", SmallTime(), "Time")
    End Sub

    ''' <summary>
    ''' Returns the data of the iArrPos-th entry, counted from zero, whose code matches szCmd
    ''' ignoring case. Returns empty if there are fewer matches.
    ''' </summary>
    Public Function GetArrayString(ByVal szCmd As String, ByVal iArrPos As Integer) As String
        Dim i As Integer

        For Each fidcmd As cFidelioCommandItem In m_arrCommands
            If fidcmd.m_szCommand.ToLower = szCmd.ToLower Then
                If i = iArrPos Then Return fidcmd.m_szData
                i += 1
            End If
        Next

        Return String.Empty
    End Function

    Public Function GetStringArray(ByVal szCmd As String) As ArrayList
        Dim arrFound As New ArrayList()
        For Each fidcmd As cFidelioCommandItem In m_arrCommands
            If fidcmd.m_szCommand.ToLower = szCmd.ToLower Then
                arrFound.Add(fidcmd.m_szData)
            End If
        Next

        Return arrFound
    End Function

    ''' <summary>
    ''' Only the first match counts; an absent code and an empty value both give an empty string.
    ''' </summary>
    Public Function GetString(ByVal szCmd As String) As String
        For Each fidcmd As cFidelioCommandItem In m_arrCommands
            If fidcmd.m_szCommand.ToLower = szCmd.ToLower Then Return fidcmd.m_szData
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Each attribute of the top-level nodes and of their direct children becomes an entry named
    ''' after the attribute. If the text does not parse, the exception is swallowed and the list
    ''' stays empty.
    ''' </summary>
    Public Sub DecodeXML(ByVal szXML As String)
        m_arrCommands.Clear()

        Dim xmldoc As New XmlDocument()
        xmldoc.XmlResolver = Nothing
        Try
            xmldoc.LoadXml(szXML)
        Catch ex As Exception

        End Try

        For Each node As XmlNode In xmldoc.ChildNodes
            If node.Attributes IsNot Nothing Then
                For Each nodeAttribute As XmlAttribute In node.Attributes
                    AddCommand(nodeAttribute.Name, nodeAttribute.InnerText, String.Empty)
                Next
            End If

            For Each childNode As XmlNode In node.ChildNodes
                If childNode.Attributes IsNot Nothing Then
                    For Each nodeAttribute As XmlAttribute In childNode.Attributes
                        AddCommand(nodeAttribute.Name, nodeAttribute.InnerText, String.Empty)
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Splits on "|". Each piece of two or more characters gives a two-character code and the rest
    ''' as data, so "RN101" gives RN = "101". Shorter pieces, such as the empty one after a trailing
    ''' separator, are dropped. Framing characters left in szData stay in the first and last pieces.
    ''' </summary>
    Public Sub Decode(ByVal szData As String)
        m_arrCommands.Clear()

        Dim sSplit() As String = szData.Split("|"c)

        For Each szCmd As String In sSplit
            If Not (szCmd Is Nothing) Then
                Dim szVal As String = String.Empty
                Dim szCmdHead As String = String.Empty
                If szCmd.Length >= 2 Then
                    szCmdHead = Mid(szCmd, 1, 2)
                    If szCmd.Length >= 3 Then szVal = Mid(szCmd, 3)

                    AddCommand(szCmdHead, szVal, String.Empty)
                End If
            End If
        Next
    End Sub
End Class

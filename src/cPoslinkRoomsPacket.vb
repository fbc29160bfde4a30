''' <summary>
''' Builds and parses the packets for rooms postings, with one nested class per message: heartbeat,
''' guest enquiry and room charge. PosLinkSendString and DecodePacketFromPosLink turn the request
''' fields into an ETX-separated text record led by a one-letter type, and decoding matches fields
''' by position. RoomsDataString builds a fixed-width SOH/STX/ETX/EOT frame ending in a checksum.
''' DecodeInterfaceResponse reads the type and status from a fixed-width reply and sets m_bError and
''' m_szError, which ResponseToPosLink and DecodeResponseToPosLink carry back as another ETX record.
''' The public fields of each instance are the shared state: decoders fill them and builders read
''' them, so fields must be decoded or assigned before the matching build.
''' </summary>
Public Class cPoslinkRoomsPacket
	''' <summary>
	''' These are ASCII control codes used as delimiters. ETX separates fields in the text records,
	''' EOT separates room entries and ends frames, ENQ joins a folio ID to its name, and SOH, STX
	''' and ETX bound the header and body of the fixed-width frames.
	''' </summary>
	Const SOH As Integer = &H1
	Const STX As Integer = &H2
	Const ETX As Integer = &H3
	Const EOT As Integer = &H4
	Const ENQ As Integer = &H5
	Const ACK As Integer = &H6
	Const CR As Integer = &HD
	Const DC1 As Integer = &H11
	Const NAK As Integer = &H15
	Const FS As Integer = &H7C

	''' <summary>
	''' Heartbeat message. Only m_bError and m_szError travel in its reply record, and its frame is
	''' built from constants alone.
	''' </summary>
	Public Class cHeartBeatEnq

		''' <summary>
		''' Builds the reply record from the type letter, the flag and the text, each followed by
		''' ETX. For example, m_bError False with m_szError "Link Alive" gives H ETX False ETX Link
		''' Alive ETX; a Boolean concatenates as "True" or "False", which CBool parses back.
		''' </summary>
		Public ReadOnly Property ResponseToPosLink() As String
			Get
				Dim sRC As String = String.Empty
				sRC &= "H" & Chr(ETX)

				sRC &= m_bError & Chr(ETX)
				sRC &= m_szError & Chr(ETX)

				Return sRC
			End Get
		End Property

		Public Sub DecodeResponseToPosLink(ByVal szData As String)
			Dim sNStrings() As String
			Dim i As Integer

			If szData Is Nothing Then Exit Sub

			' The trailing ETX leaves an empty last element that no case reads. Index 0 is the
			' type letter and is skipped.
			sNStrings = szData.Split(Chr(ETX))

			For i = 0 To sNStrings.Length - 1
				Select Case i
					Case 0
					Case 1
						' CBool throws on text that is neither a Boolean nor a number, so an empty
						' or garbled flag raises an exception.
						m_bError = CBool(sNStrings(i))
					Case 2
						m_szError = sNStrings(i)
				End Select
			Next
		End Sub

		Public Sub DecodeInterfaceResponse(ByVal szData As String)
			Dim szMsgType As String
			Dim szStatus As String

			' The offsets below are taken from szData as received.
			szStatus = cUtilities.GetString(szData, 4, 2)
			' Status is read before the type but is applied only once the type is "09". Any other
			' type sets the error whatever the status is.
			szMsgType = cUtilities.GetString(szData, 2, 2)

			If szMsgType = "09" Then	 ' Heartbeat
				Select Case szStatus

					' Only "00" clears m_bError; every other status, including the named ones,
					' sets it.
					Case "00"
						m_bError = False
						m_szError = "Link Alive"

					Case "01"
						m_bError = True
						m_szError = "Request room update"

					Case "02"
						m_bError = True
						m_szError = "Perform a catch-up posting sequence"

					Case "09"
						m_bError = True
						m_szError = "Go Off-line"

					Case Else
						m_bError = True
						m_szError = "Unknown Status " & szStatus
				End Select

			Else
				m_bError = True
				m_szError = "Invalid Msg Type " & szMsgType
			End If
		End Sub

		''' <summary>
		''' Writes the type letter and eight ETX-separated fields with no trailing ETX. Splitting
		''' therefore yields nine elements, and indices 1 to 8 match the cases in
		''' DecodePacketFromPosLink. A field that contains ETX would shift every later field.
		''' </summary>
		Public Function PosLinkSendString() As String
			Return "H" & Chr(ETX) & m_szRoomNo & Chr(ETX) & m_iEcrNo & Chr(ETX) & _
				m_iPortNo & Chr(ETX) & m_bRetry & Chr(ETX) & m_szSiteID & Chr(ETX) & _
				m_szAreaID & Chr(ETX) & m_lClerkID & Chr(ETX) & m_iTimeOutSeconds
		End Function

		Public Sub DecodePacketFromPosLink(ByVal szData As String)
			Dim sNStrings() As String
			Dim i As Integer

			' Nothing or empty input leaves every field unchanged. A record with fewer fields
			' leaves the remaining fields as they were, and fields past index 8 are ignored.
			If szData Is Nothing Then Exit Sub
			If szData.Length <= 0 Then Exit Sub

			sNStrings = szData.Split(Chr(ETX))

			For i = 0 To sNStrings.Length - 1
				If Not (sNStrings(i) Is Nothing) Then
					Select Case i
						Case 0
						Case 1
							m_szRoomNo = cUtilities.StringtoString(sNStrings(i))
						Case 2
							m_iEcrNo = cUtilities.stringToInt(sNStrings(i))
						Case 3
							m_iPortNo = cUtilities.stringToInt(sNStrings(i))
						Case 4
							m_bRetry = cUtilities.StringToBool(sNStrings(i))
						Case 5
							m_szSiteID = cUtilities.StringtoString(sNStrings(i))
						Case 6
							m_szAreaID = cUtilities.StringtoString(sNStrings(i))
						Case 7
							m_lClerkID = cUtilities.StringToLong(sNStrings(i))
						Case 8
							m_iTimeOutSeconds = cUtilities.stringToInt(sNStrings(i))
					End Select
				End If
			Next

		End Sub

		''' <summary>
		''' Builds the frame without any instance fields: SOH, 18 spaces, STX, the type "09" that
		''' DecodeInterfaceResponse expects back, and ETX. The checksum is computed over everything
		''' appended so far, SOH through ETX, so it must come before the closing EOT.
		''' </summary>
		Public Function RoomsDataString() As String
			Dim sRC As String = String.Empty

			sRC &= Chr(SOH)
			sRC &= Space(18)
			sRC &= Chr(STX)
			sRC &= "0"
			sRC &= "9"
			sRC &= Chr(ETX)
			sRC &= cUtilities.CalcCheckSum(sRC)
			sRC &= Chr(EOT)

			Return sRC
		End Function

		Public m_szRoomNo As String
		Public m_iEcrNo As Integer
		Public m_iPortNo As Integer
		Public m_bRetry As Boolean
		Public m_szSiteID As String
		Public m_szAreaID As String
		Public m_lClerkID As Long
		Public m_iTimeOutSeconds As Integer

		''' <summary>
		''' Has no constructor, so both fields start as Nothing. VB concatenation treats Nothing as
		''' empty, so a fresh instance's TcpSendString is just ENQ.
		''' </summary>
		Public Class cRoomInfo
			Public m_szFolioID As String
			Public m_szName As String

			Public Sub DecodeTcpSendString(ByVal szData As String)
				Dim sNStrings() As String
				Dim i As Integer

				If szData Is Nothing Then Exit Sub

				' Folio ID and name are joined by ENQ. A name containing ENQ, EOT or ETX
				' would shift the fields when the message is split again.
				sNStrings = szData.Split(Chr(ENQ))

				' Pieces beyond the second are dropped. With no ENQ in the input, the whole text
				' becomes the folio ID and the name keeps its previous value.
				For i = 0 To sNStrings.Length - 1
					Select Case i
						Case 0
							m_szFolioID = sNStrings(i)
						Case 1
							m_szName = sNStrings(i)
					End Select
				Next
			End Sub

			Public ReadOnly Property TcpSendString() As String
				Get
					Return m_szFolioID & Chr(ENQ) & m_szName
				End Get
			End Property
		End Class

		Public m_bError As Boolean
		Public m_szError As String

	End Class

	''' <summary>
	''' Guest enquiry for a room. Its request fields match the heartbeat's, and its reply can carry
	''' a list of folio and name entries in m_arrRoomInfo.
	''' </summary>
	Public Class cGuestEnquiry
		''' <summary>
		''' Each room entry is written as folio ENQ name followed by EOT, and the whole list sits in
		''' the fourth ETX field. For example, two rooms give G ETX False ETX ETX 1 ENQ A EOT 2 ENQ
		''' B EOT ETX; when m_arrRoomInfo is Nothing that field is empty.
		''' </summary>
		Public ReadOnly Property ResponseToPosLink() As String
			Get
				Dim sRC As String
				Dim sData As String = String.Empty

				If Not (m_arrRoomInfo Is Nothing) Then
					For Each ri As cRoomInfo In m_arrRoomInfo
						sData &= ri.TcpSendString & Chr(EOT)
					Next
				End If

				sRC = String.Empty

				sRC &= "G" & Chr(ETX)

				sRC &= m_bError & Chr(ETX)
				sRC &= m_szError & Chr(ETX)
				sRC &= sData & Chr(ETX)

				Return sRC
			End Get
		End Property

		Public Sub DecodeResponseToPosLink(ByVal szData As String)
			Dim sNStrings() As String
			Dim sIHRoomInfo() As String
			Dim sIH As String
			Dim i As Integer
			Dim j As Integer
			Dim iOffset As Integer

			If szData Is Nothing Then Exit Sub

			' Index 3 holds the whole room list. If the record has fewer fields, sIH stays empty,
			' the split below gives one empty piece and no entries are added.
			sNStrings = szData.Split(Chr(ETX))
			sIH = String.Empty

			For i = 0 To sNStrings.Length - 1
				Select Case i
					Case 0
					Case 1
						m_bError = CBool(sNStrings(i))
					Case 2
						m_szError = sNStrings(i)
					Case 3
						sIH = sNStrings(i)
				End Select
			Next

			sIHRoomInfo = sIH.Split(Chr(EOT))

			For j = 0 To sIHRoomInfo.Length - 1
				' The length check skips the empty piece that follows the final EOT.
				If Not (sIHRoomInfo(j) Is Nothing) AndAlso sIHRoomInfo(j).Length > 0 Then
					Dim ri As New cRoomInfo

					ri.DecodeTcpSendString(sIHRoomInfo(j))
					' Entries are appended to whatever m_arrRoomInfo already holds, and ReDim
					' Preserve grows the array by one each time. Decoding twice into the same
					' instance therefore lists the rooms twice unless the array is reset to
					' Nothing first.
					If m_arrRoomInfo Is Nothing Then
						iOffset = 0
					Else
						iOffset = m_arrRoomInfo.Length
					End If

					ReDim Preserve m_arrRoomInfo(iOffset)
					m_arrRoomInfo(iOffset) = ri
				End If
			Next

		End Sub

		Public Sub DecodeInterfaceResponse(ByVal szData As String)
			Dim szMsgType As String
			Dim szStatus As String
			Dim szFolioId As String
			Dim szName As String

			' Offsets are type at 2, status at 4, a one-character folio ID at 6 and a 23-character
			' name at 7, as returned by cUtilities.GetString.
			szStatus = cUtilities.GetString(szData, 4, 2)
			szFolioId = cUtilities.GetString(szData, 6, 1)	 ' In Interface Layer we know it is 1 digit
			szMsgType = cUtilities.GetString(szData, 2, 2)
			szName = cUtilities.GetString(szData, 7, 23)

			If szMsgType = "01" Then	 ' Guest Enquiry
				Select Case szStatus

					' For this message, status "01" means success, not "00" as for the heartbeat.
					' On success the array is replaced by a single entry, with the folio ID
					' trimmed on both sides and the name trimmed on the right only. Error statuses
					' leave m_arrRoomInfo as it was.
					Case "01"
						m_bError = False
						m_szError = String.Empty
						ReDim m_arrRoomInfo(0)
						m_arrRoomInfo(0) = New cRoomInfo
						m_arrRoomInfo(0).m_szFolioID = Trim(szFolioId)
						m_arrRoomInfo(0).m_szName = RTrim(szName)

					Case "02"
						m_bError = True
						m_szError = "Invalid Room Number"

					Case "03"
						m_bError = True
						m_szError = "Vacant Room"

					Case "04"
						m_bError = True
						m_szError = "Occupied but checked out"

					Case "05"
						m_bError = True
						m_szError = "No Credit"

					Case Else
						m_bError = True
						m_szError = "Unknown Status " & szStatus
				End Select

			Else
				m_bError = True
				m_szError = "Invalid Msg Type " & szMsgType
			End If
		End Sub

		''' <summary>
		''' Same layout and field order as the heartbeat record, led by "G" instead of "H".
		''' </summary>
		Public Function PosLinkSendString() As String
			Return "G" & Chr(ETX) & m_szRoomNo & Chr(ETX) & m_iEcrNo & Chr(ETX) & _
				m_iPortNo & Chr(ETX) & m_bRetry & Chr(ETX) & m_szSiteID & Chr(ETX) & _
				m_szAreaID & Chr(ETX) & m_lClerkID & Chr(ETX) & m_iTimeOutSeconds
		End Function

		Public Sub DecodePacketFromPosLink(ByVal szData As String)
			Dim sNStrings() As String
			Dim i As Integer

			If szData Is Nothing Then Exit Sub
			If szData.Length <= 0 Then Exit Sub

			sNStrings = szData.Split(Chr(ETX))

			For i = 0 To sNStrings.Length - 1
				If Not (sNStrings(i) Is Nothing) Then
					Select Case i
						Case 0
						Case 1
							m_szRoomNo = cUtilities.StringtoString(sNStrings(i))
						Case 2
							m_iEcrNo = cUtilities.stringToInt(sNStrings(i))
						Case 3
							m_iPortNo = cUtilities.stringToInt(sNStrings(i))
						Case 4
							m_bRetry = cUtilities.StringToBool(sNStrings(i))
						Case 5
							m_szSiteID = cUtilities.StringtoString(sNStrings(i))
						Case 6
							m_szAreaID = cUtilities.StringtoString(sNStrings(i))
						Case 7
							m_lClerkID = cUtilities.StringToLong(sNStrings(i))
						Case 8
							m_iTimeOutSeconds = cUtilities.stringToInt(sNStrings(i))
					End Select
				End If
			Next

		End Sub

		''' <summary>
		''' Builds the guest enquiry frame. The header after SOH is the port in 2, the ECR number in
		''' 4, and "ID#" plus the ECR number in 12 (m_iEcrNo 7 gives ID#7). The body after STX is a
		''' type built from "1" at width 2, "R" or a space for retry, the room number in 4, 12
		''' blanks and "0001" in 4, then ETX. The checksum covers SOH through ETX and is followed by
		''' EOT.
		''' </summary>
		Public Function RoomsDataString() As String
			Dim sRC As String = String.Empty
			Dim szEcrName As String
			Dim szCheckSum As String

			szEcrName = "ID#" & m_iEcrNo

			sRC = Chr(SOH)
			sRC &= cUtilities.FormatString(m_iPortNo, 2, False, "0")
			sRC &= cUtilities.FormatString(m_iEcrNo, 4, True, "0")
			sRC &= cUtilities.FormatString(szEcrName, 12, True, " ")
			sRC &= Chr(STX)
			sRC &= cUtilities.FormatString("1", 2, False, "0")
			If m_bRetry Then
				sRC &= "R"
			Else
				sRC &= " "
			End If
			sRC &= cUtilities.FormatString(m_szRoomNo, 4, True, " ")
			sRC &= cUtilities.FormatString(" ", 12, True, " ")
			sRC &= cUtilities.FormatString("0001", 4, True, " ")
			sRC &= Chr(ETX)
			szCheckSum = cUtilities.CalcCheckSum(sRC)
			sRC &= szCheckSum
			sRC &= Chr(EOT)

			If sRC.Length <> 49 Then
				Debug.Write("")
			End If

			Return sRC

		End Function

		''' <summary>
		''' Starts both fields as empty strings, and its decoder passes each piece through
		''' cUtilities.StringtoString, unlike the heartbeat's cRoomInfo.
		''' </summary>
		Public Class cRoomInfo
			Public m_szFolioID As String
			Public m_szName As String

			Public Sub New()
				m_szFolioID = String.Empty
				m_szName = String.Empty
			End Sub

			Public Sub DecodeTcpSendString(ByVal szData As String)
				Dim sNStrings() As String
				Dim i As Integer

				If szData Is Nothing Then Exit Sub

				sNStrings = szData.Split(Chr(ENQ))

				For i = 0 To sNStrings.Length - 1
					Select Case i
						Case 0
							m_szFolioID = cUtilities.StringtoString(sNStrings(i))
						Case 1
							m_szName = cUtilities.StringtoString(sNStrings(i))
					End Select
				Next
			End Sub

			Public ReadOnly Property TcpSendString() As String
				Get
					Return m_szFolioID & Chr(ENQ) & m_szName
				End Get
			End Property
		End Class

		Public m_szRoomNo As String
		Public m_iEcrNo As Integer
		Public m_iPortNo As Integer
		Public m_bRetry As Boolean
		Public m_szSiteID As String
		Public m_szAreaID As String
		Public m_lClerkID As Long
		Public m_iTimeOutSeconds As Integer
		''' <summary>
		''' Stays Nothing until a decode fills it; ResponseToPosLink writes an empty list in that
		''' case.
		''' </summary>
		Public m_arrRoomInfo() As cRoomInfo
		Public m_bError As Boolean
		Public m_szError As String
	End Class

	''' <summary>
	''' Room charge posting. Besides the shared request fields it carries transaction, guest, amount
	''' and tender data, and its reply adds a check number.
	''' </summary>
	Public Class cRoomCharge
		''' <summary>
		''' Only dSingleVal and szPostingCode affect the totals. The amount, as passed and converted
		''' to Double, is added to the category chosen by the code, and any other code, including
		''' Nothing, goes to category 1. For example, AddItem(2, 1, 4.50D, "x", "3") adds 4.50 to
		''' m_dCatTotal3.
		''' </summary>
		Public Sub AddItem(ByVal iQty As Integer, ByVal iShiftNo As Integer, ByVal dSingleVal As Decimal, ByVal szDesc As String, ByVal szPostingCode As String)
			Select Case szPostingCode
				Case "1"
					m_dCatTotal1 += CDbl(dSingleVal)
				Case "2"
					m_dCatTotal2 += CDbl(dSingleVal)
				Case "3"
					m_dCatTotal3 += CDbl(dSingleVal)

				Case Else
					m_dCatTotal1 += CDbl(dSingleVal)
			End Select

		End Sub

		Public Sub DecodeInterfaceResponse(ByVal szData As String)
			Dim szMsgType As String
			Dim szStatus As String
			Dim szCheckNo As String

			' Reads status at 4, a six-character check number at 6 and type at 2. Only a success
			' reply stores the check number, untrimmed, so error replies leave the earlier
			' m_szCheckNo in place.
			szStatus = cUtilities.GetString(szData, 4, 2)
			szCheckNo = cUtilities.GetString(szData, 6, 6)
			szMsgType = cUtilities.GetString(szData, 2, 2)

			If szMsgType = "02" Then	 ' Room Charge
				Select Case szStatus

					Case "01"
						m_bError = False
						m_szError = String.Empty
						m_szCheckNo = szCheckNo

					Case "02"
						m_bError = True
						m_szError = "Invalid Room Number"

					Case "03"
						m_bError = True
						m_szError = "Vacant Room"

					Case "04"
						m_bError = True
						m_szError = "Occupied but checked out"

					Case "05"
						m_bError = True
						m_szError = "No Credit"

					Case Else
						m_bError = True
						m_szError = "Unknown Status " & szStatus
				End Select

			Else
				m_bError = True
				m_szError = "Invalid Msg Type " & szMsgType
			End If
		End Sub

		''' <summary>
		''' Every field, the last included, is followed by ETX, so splitting yields 23 elements and
		''' the empty last one falls to Case Else in DecodePacketFromPosLink. Doubles are written in
		''' the current culture's number format, which StringToDouble must read back.
		''' </summary>
		Public Function PosLinkSendString() As String
			Dim sRC As String = String.Empty

			sRC &= "C" & Chr(ETX)
			sRC &= m_szRoomNo & Chr(ETX)
			sRC &= m_iEcrNo & Chr(ETX)
			sRC &= m_iPortNo & Chr(ETX)
			sRC &= m_bRetry & Chr(ETX)
			sRC &= m_szSiteID & Chr(ETX)
			sRC &= m_szAreaID & Chr(ETX)
			sRC &= m_lClerkID & Chr(ETX)
			sRC &= m_iTimeOutSeconds & Chr(ETX)
			sRC &= m_lTransNo & Chr(ETX)
			sRC &= m_iGuestNumber & Chr(ETX)
			sRC &= m_dCatTotal1 & Chr(ETX)
			sRC &= m_dCatTotal2 & Chr(ETX)
			sRC &= m_dCatTotal3 & Chr(ETX)
			sRC &= m_dTaxTotal & Chr(ETX)
			sRC &= m_dCalcServiceCharge & Chr(ETX)
			sRC &= m_iCheckNo & Chr(ETX)
			sRC &= m_iTenderKey & Chr(ETX)
			sRC &= m_dMediaTotal & Chr(ETX)
			sRC &= m_szExpDate & Chr(ETX)
			sRC &= m_szFolioData & Chr(ETX)
			sRC &= m_dDiscTotal & Chr(ETX)

			Return sRC
		End Function

		''' <summary>
		''' Indices 1 to 21 map in the same order PosLinkSendString writes them, and anything beyond
		''' is ignored.
		''' </summary>
		Public Sub DecodePacketFromPosLink(ByVal szData As String)
			Dim sNStrings() As String
			Dim i As Integer

			If szData Is Nothing Then Exit Sub
			If szData.Length <= 0 Then Exit Sub

			sNStrings = szData.Split(Chr(ETX))

			For i = 0 To sNStrings.Length - 1
				If Not (sNStrings(i) Is Nothing) Then
					Select Case i
						Case 0
						Case 1
							m_szRoomNo = cUtilities.StringtoString(sNStrings(i))
						Case 2
							m_iEcrNo = cUtilities.stringToInt(sNStrings(i))
						Case 3
							m_iPortNo = cUtilities.stringToInt(sNStrings(i))
						Case 4
							m_bRetry = cUtilities.StringToBool(sNStrings(i))
						Case 5
							m_szSiteID = cUtilities.StringtoString(sNStrings(i))
						Case 6
							m_szAreaID = cUtilities.StringtoString(sNStrings(i))
						Case 7
							m_lClerkID = cUtilities.StringToLong(sNStrings(i))
						Case 8
							m_iTimeOutSeconds = cUtilities.stringToInt(sNStrings(i))
						Case 9
							m_lTransNo = cUtilities.StringToLong(sNStrings(i))
						Case 10
							m_iGuestNumber = cUtilities.stringToInt(sNStrings(i))
						Case 11
							m_dCatTotal1 = cUtilities.StringToDouble(sNStrings(i))
						Case 12
							m_dCatTotal2 = cUtilities.StringToDouble(sNStrings(i))
						Case 13
							m_dCatTotal3 = cUtilities.StringToDouble(sNStrings(i))
						Case 14
							m_dTaxTotal = cUtilities.StringToDouble(sNStrings(i))
						Case 15
							m_dCalcServiceCharge = cUtilities.StringToDouble(sNStrings(i))
						Case 16
							m_iCheckNo = cUtilities.stringToInt(sNStrings(i))
						Case 17
							m_iTenderKey = cUtilities.stringToInt(sNStrings(i))
						Case 18
							m_dMediaTotal = cUtilities.StringToDouble(sNStrings(i))
						Case 19
							m_szExpDate = cUtilities.StringtoString(sNStrings(i))
						Case 20
							m_szFolioData = cUtilities.StringtoString(sNStrings(i))
						Case 21
							m_dDiscTotal = cUtilities.StringToDouble(sNStrings(i))
						Case Else
							If sNStrings(i).Length > 0 Then
							End If
					End Select
				End If
			Next

		End Sub

		''' <summary>
		''' The reply record holds type, error flag, error text, transaction number and check
		''' number. CLng, like CBool, throws on text it can't convert, so an empty transaction field
		''' raises an exception rather than giving zero.
		''' </summary>
		Public Sub DecodeResponseToPosLink(ByVal szData As String)
			Dim sNStrings() As String
			Dim i As Integer

			If szData Is Nothing Then Exit Sub

			sNStrings = szData.Split(Chr(ETX))

			For i = 0 To sNStrings.Length - 1
				Select Case i
					Case 0
					Case 1
						m_bError = CBool(sNStrings(i))
					Case 2
						m_szError = sNStrings(i)
					Case 3
						m_lTransNo = CLng(sNStrings(i))
					Case 4
						m_szCheckNo = sNStrings(i)
				End Select
			Next

		End Sub

		''' <summary>
		''' Mirrors DecodeResponseToPosLink, writing five ETX-terminated fields in the order it
		''' reads them.
		''' </summary>
		Public ReadOnly Property ResponseToPosLink() As String
			Get
				Dim sRC As String = String.Empty
				sRC &= "C" & Chr(ETX)

				sRC &= m_bError & Chr(ETX)
				sRC &= m_szError & Chr(ETX)
				sRC &= m_lTransNo & Chr(ETX)
				sRC &= m_szCheckNo & Chr(ETX)

				Return sRC
			End Get
		End Property

		''' <summary>
		''' Builds the room charge frame with the same header as the guest enquiry frame. The body
		''' holds type "02", the retry flag, "00", "1", the transaction number zero-filled to 6,
		''' "001", "016", the room in 4, 18 blanks, zero fields around a one-wide guest number, five
		''' 8-wide amounts, 43 zeros, "N", a blank and the transaction number again. The checksum
		''' covers SOH through ETX.
		''' </summary>
		Public Function RoomsDataString() As String
			Dim sRC As String = String.Empty
			Dim szEcrName As String
			Dim szCheckSum As String

			szEcrName = "ID#" & m_iEcrNo

			sRC &= Chr(SOH)
			sRC &= cUtilities.FormatString(m_iPortNo, 2, False, "0")
			sRC &= cUtilities.FormatString(m_iEcrNo, 4, True, "0")
			sRC &= cUtilities.FormatString(szEcrName, 12, True, " ")
			sRC &= Chr(STX)
			sRC &= cUtilities.FormatString("02", 2, False, " ")
			If m_bRetry Then
				sRC &= "R"
			Else
				sRC &= " "
			End If
			sRC &= cUtilities.FormatString("00", 2, True, " ")
			sRC &= cUtilities.FormatString("1", 1, True, " ")
			sRC &= cUtilities.FormatString(m_lTransNo, 6, False, "0")
			sRC &= cUtilities.FormatString("001", 3, True, " ")
			sRC &= cUtilities.FormatString("016", 3, True, " ")
			sRC &= cUtilities.FormatString(m_szRoomNo, 4, True, " ")
			sRC &= cUtilities.FormatString(" ", 18, True, " ")
			sRC &= cUtilities.FormatString("0", 4, True, "0")
			sRC &= cUtilities.FormatString(m_iGuestNumber, 1, False, "0")
			sRC &= cUtilities.FormatString("0", 3, True, "0")
			' Amounts go in the order categories 1 to 3, service charge, then tax.
			' PosLinkSendString puts tax before service charge. Discount and media totals are not
			' part of this frame.
			sRC &= cUtilities.FormatValAsString(m_dCatTotal1, 8, "0")
			sRC &= cUtilities.FormatValAsString(m_dCatTotal2, 8, "0")
			sRC &= cUtilities.FormatValAsString(m_dCatTotal3, 8, "0")
			sRC &= cUtilities.FormatValAsString(m_dCalcServiceCharge, 8, "0")
			sRC &= cUtilities.FormatValAsString(m_dTaxTotal, 8, "0")
			sRC &= cUtilities.FormatString("0", 43, True, "0")
			sRC &= cUtilities.FormatString("N", 1, True, "0")
			sRC &= cUtilities.FormatString(" ", 1, True, " ")
			sRC &= cUtilities.FormatString(m_lTransNo, 6, False, "0")

			sRC &= Chr(ETX)
			szCheckSum = cUtilities.CalcCheckSum(sRC)
			sRC &= szCheckSum
			sRC &= Chr(EOT)

			If sRC.Length <> 165 Then
				Debug.Write("")
			End If

			Return sRC

		End Function

		Public m_szRoomNo As String
		Public m_iEcrNo As Integer
		Public m_iPortNo As Integer
		Public m_bRetry As Boolean
		Public m_szSiteID As String
		Public m_szAreaID As String
		Public m_lClerkID As Long
		Public m_iTimeOutSeconds As Integer
		''' <summary>
		''' m_iCheckNo comes from the POS record and m_szCheckNo from the interface reply; they are
		''' separate fields and neither is copied into the other.
		''' </summary>
		Public m_iCheckNo As Integer
		Public m_iTenderKey As Integer
		Public m_dMediaTotal As Double
		Public m_szExpDate As String
		Public m_szFolioData As String
		Public m_bError As Boolean
		Public m_szError As String = String.Empty
		Public m_szCheckNo As String = String.Empty
		Public m_lTransNo As Long
		Public m_dCalcServiceCharge As Double
		Public m_dDiscTotal As Double
		Public m_iGuestNumber As Integer
		Public m_dCatTotal1 As Double
		Public m_dCatTotal2 As Double
		Public m_dCatTotal3 As Double
		Public m_dCatTotal4 As Double
		Public m_dTaxTotal As Double

	End Class

End Class

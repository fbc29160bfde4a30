''' <summary>
''' Shared helpers for the log files, the PosLink field parsers and the Rooms frames.
''' </summary>
Public Class cUtilities

    Public Shared Sub CreateFolder(ByVal szPath As String)
        Try
            If Not System.IO.Directory.Exists(szPath) Then System.IO.Directory.CreateDirectory(szPath)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the files matching szWildCard that were last written more than iDays days ago.
    ''' </summary>
    Public Shared Sub DeleteFilesFromFolder(ByVal szFolder As String, ByVal szWildCard As String, ByVal iDays As Integer)
        Dim dtOldest As DateTime = DateTime.Now.AddDays(-iDays)
        Try
            For Each szFile As String In System.IO.Directory.GetFiles(szFolder, szWildCard)
                Try
                    If System.IO.File.GetLastWriteTime(szFile) < dtOldest Then System.IO.File.Delete(szFile)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The text from the first start marker through the next end marker, both included, or
    ''' empty when either is missing.
    ''' </summary>
    Public Shared Function GetDataBlock(ByVal szData As String, ByVal szStartMarker As String, ByVal szEndMarker As String) As String
        If szData Is Nothing Then Return String.Empty
        Dim iStart As Integer = InStr(szData, szStartMarker)
        If iStart = 0 Then Return String.Empty
        Dim iEnd As Integer = InStr(iStart + Len(szStartMarker), szData, szEndMarker)
        If iEnd = 0 Then Return String.Empty
        Return Mid(szData, iStart, iEnd + Len(szEndMarker) - iStart)
    End Function

    ''' <summary>
    ''' The 1-based piece that Mid gives, empty where szData is Nothing or too short.
    ''' </summary>
    Public Shared Function GetString(ByVal szData As String, ByVal iStart As Integer, ByVal iLen As Integer) As String
        If szData Is Nothing OrElse iStart < 1 OrElse iLen < 0 Then Return String.Empty
        Return Mid(szData, iStart, iLen)
    End Function

    Public Shared Function StringtoString(ByVal szData As String) As String
        If szData Is Nothing Then Return String.Empty
        Return szData
    End Function

    Public Shared Function stringToInt(ByVal szData As String) As Integer
        Try
            Return CInt(szData)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Shared Function StringToLong(ByVal szData As String) As Long
        Try
            Return CLng(szData)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Shared Function StringToDouble(ByVal szData As String) As Double
        Try
            Return CDbl(szData)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Shared Function StringToBool(ByVal szData As String) As Boolean
        Try
            Return CBool(szData)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exactly iLen characters. bPadRight left-aligns the text and pads on the right, keeping the
    ''' leftmost characters of a longer text; otherwise it is right-aligned, padded on the left,
    ''' and keeps the rightmost characters.
    ''' </summary>
    Public Shared Function FormatString(ByVal value As Object, ByVal iLen As Integer, ByVal bPadRight As Boolean, ByVal szPadChar As String) As String
        Dim szValue As String = CStr(value)
        Dim cPad As Char = " "c
        If szValue Is Nothing Then szValue = String.Empty
        If Not String.IsNullOrEmpty(szPadChar) Then cPad = szPadChar.Chars(0)
        If bPadRight Then
            If szValue.Length > iLen Then Return Left(szValue, iLen)
            Return szValue.PadRight(iLen, cPad)
        Else
            If szValue.Length > iLen Then Return Right(szValue, iLen)
            Return szValue.PadLeft(iLen, cPad)
        End If
    End Function

    ''' <summary>
    ''' An amount as whole hundredths, right-aligned: 12.5 in 8 gives "00001250".
    ''' </summary>
    Public Shared Function FormatValAsString(ByVal dValue As Double, ByVal iLen As Integer, ByVal szPadChar As String) As String
        Return FormatString(CLng(Math.Round(dValue * 100)), iLen, False, szPadChar)
    End Function

    ''' <summary>
    ''' The 16-bit sum of the character codes as 4 upper-case hex digits.
    ''' </summary>
    Public Shared Function CalcCheckSum(ByVal szData As String) As String
        Dim lSum As Long = 0
        For Each c As Char In StringtoString(szData)
            lSum += AscW(c)
        Next
        Return (lSum And &HFFFF).ToString("X4")
    End Function

End Class

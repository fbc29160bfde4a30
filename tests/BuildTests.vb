Imports System.Net.Sockets

Public Class BuildTests
    <Fact>
    Public Sub Form1ListensAndShowsANewClient()
        Using objRunner As New cFormRunner()
            ' Opening the connection is all it takes. The form then adds a status line with the
            ' client's address, and WaitForStatus polls for that line.
            Using objClient As New TcpClient("127.0.0.1", cFormRunner.LISTEN_PORT)
                Assert.Equal("New Client Connected: 127.0.0.1", objRunner.WaitForStatus("New Client Connected"))
            End Using
        End Using
    End Sub
End Class

Public Class UtilitiesTests
    <Fact>
    Public Sub FormatStringCutsToItsWidthFromTheAlignedSide()
        ' Left-aligned keeps the first four characters of "ID#12345". Right-aligned keeps the last
        ' four of 12345. FormatValAsString writes 12.5 in hundredths, 1250, and pads it with "0"
        ' to eight places.
        Assert.Equal("ID#1", cUtilities.FormatString("ID#12345", 4, True, " "))
        Assert.Equal("2345", cUtilities.FormatString(12345, 4, False, "0"))
        Assert.Equal("00001250", cUtilities.FormatValAsString(12.5, 8, "0"))
    End Sub

    <Fact>
    Public Sub DataBlocksAndPiecesAreEmptyWhereTheTextLacksThem()
        Dim szReply As String = "x" & ChrW(2) & "0101" & ChrW(3) & "AB"
        Assert.Equal(ChrW(2) & "0101" & ChrW(3), cUtilities.GetDataBlock(szReply, ChrW(2), ChrW(3)))
        Assert.Equal(String.Empty, cUtilities.GetDataBlock("x" & ChrW(2) & "01", ChrW(2), ChrW(3)))
        Assert.Equal(String.Empty, cUtilities.GetDataBlock(ChrW(3) & "01", ChrW(2), ChrW(3)))
        ' szReply has nine characters, so starting at position 9 leaves only "B" of the four asked
        ' for.
        Assert.Equal("B", cUtilities.GetString(szReply, 9, 4))
        Assert.Equal(String.Empty, cUtilities.GetString(Nothing, 2, 2))
    End Sub

    <Fact>
    Public Sub ParsersGiveDefaultsForTextThatDoesNotParse()
        ' Text that does not fully parse, or Nothing, gives 0, False or an empty string.
        Assert.Equal(0, cUtilities.stringToInt("abc"))
        Assert.Equal(0L, cUtilities.StringToLong(Nothing))
        Assert.Equal(0.0, cUtilities.StringToDouble("1x"))
        Assert.False(cUtilities.StringToBool("maybe"))
        Assert.Equal(String.Empty, cUtilities.StringtoString(Nothing))
    End Sub
End Class

Imports System.Net.Sockets

Public Class BuildTests
    <Fact>
    Public Sub Form1ListensAndShowsANewClient()
        Using objRunner As New cFormRunner()
            Using objClient As New TcpClient("127.0.0.1", cFormRunner.LISTEN_PORT)
                Assert.Equal("New Client Connected: 127.0.0.1", objRunner.WaitForStatus("New Client Connected"))
            End Using
        End Using
    End Sub
End Class

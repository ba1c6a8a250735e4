Imports System.Net.Sockets
Imports Xunit

Public Class SocketServerTest

    <Fact>
    Public Sub SingoloColpo_AnswersEachClientAndStopsOnExit()
        Dim porta As Integer = PortaLibera()
        Dim server As New BradeNor.SocketServer("127.0.0.1", CStr(porta), "1")
        Dim ricevuti As New List(Of String)
        AddHandler server.ev_ricevuto, Sub(m As String) ricevuti.Add(m)
        server.ValoreRitorno("ok")
        server.StartListen(False)

        Assert.Equal("ok$", InviaERicevi(porta, "ciao$"))
        Assert.Equal("ok$", InviaERicevi(porta, "exit$"))
        Assert.Equal({"ciao", "exit"}, ricevuti.ToArray())

        ' After "exit" the listener is closed.
        Threading.Thread.Sleep(200)
        Assert.Throws(Of SocketException)(Sub()
                                               Using client As New TcpClient("127.0.0.1", porta)
                                               End Using
                                           End Sub)
    End Sub

End Class

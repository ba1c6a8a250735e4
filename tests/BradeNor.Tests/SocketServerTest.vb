' SocketServer gets address, port and a third argument. Each message reaches ev_ricevuto without
' its "$", and each reply is the ValoreRitorno value plus "$". StartListen(False) answers one
' message per connection and stops after "exit". StartListen(True) keeps reading one connection's
' messages until the client closes it.
Imports System.Net.Sockets
Imports Xunit

Public Class SocketServerTest

    <Fact>
    Public Sub SingoloColpo_AnswersEachClientAndStopsOnExit()
        Dim porta As Integer = PortaLibera()
        Dim server As New BradeNor.SocketServer("127.0.0.1", CStr(porta), "1")
        Dim ricevuti As New List(Of String)
        AddHandler server.ev_ricevuto, Sub(m As String) ricevuti.Add(m)
        ' The reply is set before listening starts, so every client gets "ok$".
        server.ValoreRitorno("ok")
        server.StartListen(False)

        Assert.Equal("ok$", InviaERicevi(porta, "ciao$"))
        ' "exit" is still answered before the listener closes.
        Assert.Equal("ok$", InviaERicevi(porta, "exit$"))
        Assert.Equal({"ciao", "exit"}, ricevuti.ToArray())

        ' After "exit" the listener is closed.
        Threading.Thread.Sleep(200)
        ' With nothing listening on the port, connecting is refused with a SocketException.
        Assert.Throws(Of SocketException)(Sub()
                                               Using client As New TcpClient("127.0.0.1", porta)
                                               End Using
                                           End Sub)
    End Sub

    <Fact>
    Public Sub SingoloColpo_AnswersTwoClientsAtOnceEachWithItsOwnReply()
        Dim porta As Integer = PortaLibera()
        Dim server As New BradeNor.SocketServer("127.0.0.1", CStr(porta), "2")
        AddHandler server.ev_ricevuto, Sub(m As String)
                                            ' The reply depends on the message, and the sleep
                                            ' makes the two clients overlap, so each must get the
                                            ' reply made from its own message.
                                            server.ValoreRitorno("r" & m)
                                            Threading.Thread.Sleep(300)
                                        End Sub
        server.StartListen(False)
        Try
            ' One of the two sends its message in two parts.
            Dim due As String = Nothing
            ' Sending "d" then "ue$" shows the server joins the parts until it sees "$".
            Dim secondo As New Threading.Thread(Sub() due = InviaERicevi(porta, "d", "ue$"))
            secondo.Start()
            Assert.Equal("runo$", InviaERicevi(porta, "uno$"))
            secondo.Join()
            Assert.Equal("rdue$", due)
        Finally
            server.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub RimaneConnesso_ReadsEachMessageAndStopsWhenTheClientCloses()
        Dim porta As Integer = PortaLibera()
        Dim server As New BradeNor.SocketServer("127.0.0.1", CStr(porta), "1")
        Dim ricevuti As New List(Of String)
        AddHandler server.ev_ricevuto, Sub(m As String) ricevuti.Add(m)
        server.StartListen(True)
        Try
            ' Two messages in one write, then the client goes without "exit".
            Using client As TcpClient = Connetti(porta, 20)
                ' Both messages arrive in one write and must be split at each "$".
                Dim dati As Byte() = Text.Encoding.ASCII.GetBytes("uno$due$")
                client.GetStream().Write(dati, 0, dati.Length)
                Threading.Thread.Sleep(200)
            End Using
            ' The pause gives the server time to read everything after the client closes, before
            ' the check.
            Threading.Thread.Sleep(300)
            Assert.Equal({"uno", "due"}, ricevuti.ToArray())
        Finally
            server.Dispose()
        End Try
    End Sub

End Class

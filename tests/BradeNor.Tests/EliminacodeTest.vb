Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Threading
Imports Xunit

''' <summary>
''' The queue sources as GestoreClassi.AvvioPrincipale joins them. The tests share p_gestore, so
''' they run one at a time.
''' </summary>
<Collection("p_gestore")>
Public Class EliminacodeTest

    <Fact>
    Public Sub ServerDiRete_StepsTheDeskAndAnswersTheNumber()
        Dim gestore = NuovoGestore()
        Dim porta As Integer = PortaLibera()
        gestore.Imp.IPEliminacode = "127.0.0.1"
        gestore.Imp.PortaEliminacode = CStr(porta)

        Dim eliminacode As New BradeNor.Eliminacode
        gestore.Eliminacode = eliminacode
        Dim ricevuti As New List(Of String)
        Dim arrivato As New ManualResetEvent(False)
        ' As Layout2/Layout5.AvanzaNumeroRete: step, then answer the number through ValoreRitorno.
        AddHandler eliminacode.ev_avanza, Sub(indietro As Boolean, cassa As Integer)
                                              ricevuti.Add(indietro & "/" & cassa)
                                              gestore.Eliminacode.ValoreRitorno("07")
                                              arrivato.Set()
                                          End Sub
        eliminacode.Avvia()
        Try
            Assert.Equal("07$", InviaERicevi(porta, "A_3_1$"))
            Assert.True(arrivato.WaitOne(5000))
            Assert.Equal({"False/3"}, ricevuti.ToArray())

            ' A desk that is not a number raises nothing and is logged.
            Dim prima As Integer = ContaNelLog("[BradeNor.Eliminacode.Ricevuto]")
            InviaERicevi(porta, "A_x_1$")
            Assert.Equal({"False/3"}, ricevuti.ToArray())
            Assert.Equal(prima + 1, ContaNelLog("[BradeNor.Eliminacode.Ricevuto]"))

            ' The short form steps back.
            arrivato.Reset()
            InviaERicevi(porta, "5_-1$")
            Assert.True(arrivato.WaitOne(5000))
            Assert.Equal({"False/3", "True/5"}, ricevuti.ToArray())
        Finally
            eliminacode.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub FileNumrete_WithBomRaisesNumberAndDesk()
        Dim gestore = NuovoGestore()
        Dim file_numeri As String = Path.Combine(Path.GetTempPath(), "numrete_" & Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(file_numeri, "<numeri><numero cassa=""2"">41</numero></numeri>", New Text.UTF8Encoding(True))
        gestore.Imp.PercNumeRete = file_numeri

        Dim eliminacode2 As New BradeNor.Eliminacode2
        Dim risultato As String = Nothing
        Dim frame As New DispatcherFrame
        AddHandler eliminacode2.ev_avanza, Sub(numero As Integer, cassa As Integer)
                                               risultato = numero & "/" & cassa
                                               frame.Continue = False
                                           End Sub
        Dim limite As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(5)}
        AddHandler limite.Tick, Sub() frame.Continue = False
        Try
            eliminacode2.Avvia()
            limite.Start()
            Dispatcher.PushFrame(frame)
        Finally
            limite.Stop()
            eliminacode2.Dispose()
            File.Delete(file_numeri)
        End Try
        Assert.Equal("41/2", risultato)
    End Sub

    <Fact>
    Public Sub Visore_AnnouncesItselfAndTurnsPushedGroupsIntoNumbers()
        Dim gestore = NuovoGestore()
        Dim server As New TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        gestore.Imp.IPEliminacode = "127.0.0.1"
        gestore.Imp.PortaEliminacode = CStr(DirectCast(server.LocalEndpoint, Net.IPEndPoint).Port)

        Dim eliminacode3 As New BradeNor.Eliminacode3
        Dim numeri As BradeNor.GestioneDati.NumeriEliminacodeComplesso = Nothing
        Dim silenzioso As Boolean = False
        Dim arrivato As New ManualResetEvent(False)
        AddHandler eliminacode3.ev_avanza, Sub(n As BradeNor.GestioneDati.NumeriEliminacodeComplesso, nosuono As Boolean)
                                               numeri = n
                                               silenzioso = nosuono
                                               arrivato.Set()
                                           End Sub
        Try
            eliminacode3.Avvia()
            Using client As TcpClient = server.AcceptTcpClient()
                client.ReceiveTimeout = 5000
                Dim buffer(255) As Byte
                Dim letti As Integer = client.GetStream().Read(buffer, 0, buffer.Length)
                Assert.Equal("2_-1$", Text.Encoding.ASCII.GetString(buffer, 0, letti))

                Dim messaggio As Byte() = Text.Encoding.ASCII.GetBytes("12-0-1_7-2-3_5-1-0_3-8-2_start$")
                client.GetStream().Write(messaggio, 0, messaggio.Length)
                Assert.True(arrivato.WaitOne(5000))
            End Using
        Finally
            server.Stop()
            eliminacode3.Dispose()
        End Try

        Assert.True(silenzioso)
        Dim letti_numeri As New List(Of String)
        For i As Integer = 0 To 4
            numeri.Item(i)
            letti_numeri.Add(numeri.Numero & "-" & numeri.Servizio & "-" & numeri.Cassa)
        Next
        Assert.Equal({"12-0-1", "7-2-3", "5-1-0", "3-8-2", "--"}, letti_numeri.ToArray())
    End Sub

End Class

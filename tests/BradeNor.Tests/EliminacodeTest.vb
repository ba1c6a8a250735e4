' Covers three queue sources. Eliminacode listens on the address and port in Imp, raises ev_avanza
' for each message, and answers with the value given to ValoreRitorno. Eliminacode2 reads the
' numbers file named in PercNumeRete and raises the number and the desk. Eliminacode3 connects to
' the configured server, announces itself, and turns each pushed group into a
' NumeriEliminacodeComplesso. Each test makes a fresh gestore and disposes the source in Finally,
' so no socket or reader outlives the test.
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
        ' The handler answers through gestore.Eliminacode, so the source must be set there before
        ' any message arrives.
        gestore.Eliminacode = eliminacode
        Dim ricevuti As New List(Of String)
        Dim arrivato As New ManualResetEvent(False)
        ' As Layout2/Layout5.AvanzaNumeroRete: step, answer the number through ValoreRitorno, then
        ' play the sound and update the screen (the pause).
        AddHandler eliminacode.ev_avanza, Sub(indietro As Boolean, cassa As Integer)
                                              ricevuti.Add(indietro & "/" & cassa)
                                              ' For desk 3 the answer is "03", and the reply comes
                                              ' back as "03$".
                                              gestore.Eliminacode.ValoreRitorno("0" & cassa)
                                              ' The handler keeps working after the answer is set,
                                              ' like the real pause for the sound and the screen.
                                              Thread.Sleep(100)
                                              arrivato.Set()
                                          End Sub
        eliminacode.Avvia()
        Try
            ' In "A_3_1$" the second field is the desk and the last field 1 means a step forward,
            ' so the event gets False/3.
            Assert.Equal("03$", InviaERicevi(porta, "A_3_1$"))
            Assert.True(arrivato.WaitOne(5000))
            Assert.Equal({"False/3"}, ricevuti.ToArray())

            ' A desk that is not a number raises nothing and is logged.
            Dim prima As Integer = ContaNelLog("[BradeNor.Eliminacode.Ricevuto]")
            ' A desk that is not a number raises no event but adds one log line under the Ricevuto
            ' origin.
            InviaERicevi(porta, "A_x_1$")
            Assert.Equal({"False/3"}, ricevuti.ToArray())
            Assert.Equal(prima + 1, ContaNelLog("[BradeNor.Eliminacode.Ricevuto]"))

            ' The short form steps back.
            arrivato.Reset()
            ' The two-field form "5_-1$" gives the desk first, and -1 steps back, so the event
            ' gets True/5.
            InviaERicevi(porta, "5_-1$")
            Assert.True(arrivato.WaitOne(5000))
            Assert.Equal({"False/3", "True/5"}, ricevuti.ToArray())

            ' Two desks at once: each gets the answer set for its own message.
            Dim sei As String = Nothing
            ' Desk 6 is sent while desk 4 is in flight and both handlers sleep. Each reply must
            ' still carry its own desk, so one client's answer must not overwrite the other's.
            Dim secondo As New Thread(Sub() sei = InviaERicevi(porta, "A_6_1$"))
            secondo.Start()
            Assert.Equal("04$", InviaERicevi(porta, "A_4_1$"))
            secondo.Join()
            Assert.Equal("06$", sei)
        Finally
            eliminacode.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub FileNumrete_WithBomRaisesNumberAndDesk()
        Dim gestore = NuovoGestore()
        Dim file_numeri As String = Path.Combine(Path.GetTempPath(), "numrete_" & Guid.NewGuid().ToString("N") & ".xml")
        ' UTF8Encoding(True) writes a byte order mark, which the file must still parse past.
        File.WriteAllText(file_numeri, "<numeri><numero cassa=""2"">41</numero></numeri>", New Text.UTF8Encoding(True))
        gestore.Imp.PercNumeRete = file_numeri

        Dim eliminacode2 As New BradeNor.Eliminacode2
        Dim risultato As String = Nothing
        ' The test pumps this thread's dispatcher, so events and timers delivered through it run
        ' here. The frame ends on the first event or when the 5-second timer fires.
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
        ' If only the timer fired, risultato is still Nothing and this check fails.
        Assert.Equal("41/2", risultato)
    End Sub

    <Fact>
    Public Sub Visore_AnnouncesItselfAndTurnsPushedGroupsIntoNumbers()
        Dim gestore = NuovoGestore()
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint.
        Dim server As New TcpListener(Net.IPAddress.Loopback, 0)
        server.Start()
        gestore.Imp.IPEliminacode = "127.0.0.1"
        gestore.Imp.PortaEliminacode = CStr(DirectCast(server.LocalEndpoint, Net.IPEndPoint).Port)

        Dim eliminacode3 As New BradeNor.Eliminacode3
        Dim numeri As New List(Of BradeNor.GestioneDati.NumeriEliminacodeComplesso)
        Dim silenzioso As New List(Of Boolean)
        ' A count of three matches the three messages sent below.
        Dim arrivato As New Semaphore(0, 3)
        AddHandler eliminacode3.ev_avanza, Sub(n As BradeNor.GestioneDati.NumeriEliminacodeComplesso, nosuono As Boolean)
                                               numeri.Add(n)
                                               silenzioso.Add(nosuono)
                                               arrivato.Release()
                                           End Sub
        Try
            eliminacode3.Avvia()
            Using client As TcpClient = server.AcceptTcpClient()
                client.ReceiveTimeout = 5000
                Dim buffer(255) As Byte
                Dim letti As Integer = client.GetStream().Read(buffer, 0, buffer.Length)
                ' On connecting, the source first sends "2_-1$".
                Assert.Equal("2_-1$", Text.Encoding.ASCII.GetString(buffer, 0, letti))

                ' Two messages in one write, then one in two writes.
                For Each parte As String In {"12-0-1_7-2-3_5-1-0_3-8-2_start$1-1-1_2-2-2_3-3-3_4-4-4$4-4", "-4_1-1-1_2-2-2_3-3-3$"}
                    ' The first write holds one whole message ending in "start" plus the start of
                    ' the next. The second write completes that one, and the third message is
                    ' split across both writes. The source must cut messages at "$", not at write
                    ' boundaries.
                    Dim messaggio As Byte() = Text.Encoding.ASCII.GetBytes(parte)
                    client.GetStream().Write(messaggio, 0, messaggio.Length)
                    ' The pause makes the two writes arrive as separate reads.
                    Thread.Sleep(100)
                Next
                For i As Integer = 1 To 3
                    Assert.True(arrivato.WaitOne(5000))
                Next
            End Using
        Finally
            server.Stop()
            eliminacode3.Dispose()
        End Try

        ' Only the message carrying "start" is raised with nosuono True.
        Assert.Equal({True, False, False}, silenzioso.ToArray())
        Dim letti_numeri As New List(Of String)
        For Each gruppo In numeri
            For i As Integer = 0 To 4
                ' Item(i) selects the i-th entry, which Numero, Servizio and Cassa then read. A
                ' fifth index, past the four triples, yields empty fields ("--"), and groups keep
                ' the order of the wire.
                gruppo.Item(i)
                letti_numeri.Add(gruppo.Numero & "-" & gruppo.Servizio & "-" & gruppo.Cassa)
            Next
        Next
        Assert.Equal({"12-0-1", "7-2-3", "5-1-0", "3-8-2", "--",
                      "1-1-1", "2-2-2", "3-3-3", "4-4-4", "--",
                      "4-4-4", "1-1-1", "2-2-2", "3-3-3", "--"}, letti_numeri.ToArray())
    End Sub

End Class

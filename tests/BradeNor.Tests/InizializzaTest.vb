' Three independent checks: unpacking a zip over an existing file, finding this machine's MAC
' address in a licence list, and sending one mail through a minimal SMTP dialogue on the port set
' in App.config.
Imports System.IO
Imports System.Net.NetworkInformation
Imports Xunit

Public Class InizializzaTest

    <Fact>
    Public Sub Compressione_UnpacksTheZipIntoItsOwnFolderOverwriting()
        Dim cartella As String = Path.Combine(Path.GetTempPath(), "audio_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(cartella, "Audio", "suoni"))
        ' An old file with different content proves that extraction overwrites it.
        File.WriteAllText(Path.Combine(cartella, "Audio", "suoni", "din.wav"), "vecchio")
        Dim zip_audio As String = Path.Combine(cartella, "Audio.zip")
        Using zip As New Ionic.Zip.ZipFile
            ' Entry names begin with "Audio/", so unpacking into the zip's own folder fills
            ' cartella/Audio.
            zip.AddEntry("Audio/suoni/din.wav", "nuovo")
            zip.AddEntry("Audio/numeri/7.wav", "sette")
            zip.Save(zip_audio)
        End Using
        Try
            Dim comp As New BradeNor.Compressione
            comp.Decomprimi(zip_audio)
            Assert.Equal("nuovo", File.ReadAllText(Path.Combine(cartella, "Audio", "suoni", "din.wav")))
            Assert.Equal("sette", File.ReadAllText(Path.Combine(cartella, "Audio", "numeri", "7.wav")))
        Finally
            Directory.Delete(cartella, True)
        End Try
    End Sub

    <Fact>
    Public Sub LeggiMAC2_FindsThisMachinesAddressInTheLicenceList()
        ' Takes the first interface with a six-byte, non-zero address. PhysicalAddress.ToString
        ' gives 12 hex digits without separators, and First throws if no interface qualifies.
        Dim mac As String = (From n In NetworkInterface.GetAllNetworkInterfaces()
                             Let indirizzo = n.GetPhysicalAddress.ToString
                             Where indirizzo.Length = 12 AndAlso indirizzo <> "000000000000"
                             Select indirizzo).First()
        ' "AABBCCDDEEFF" becomes "AA:BB:CC:DD:EE:FF", the form used in the licence list.
        Dim con_punti As String = String.Join(":", Enumerable.Range(0, 6).Select(Function(i) mac.Substring(i * 2, 2)))
        Dim gh As New BradeNor.GestioneHardware

        ' LeggiMAC2 returns the list entry that matches this machine, and Nothing when no entry
        ' matches.
        Assert.Equal(con_punti, gh.LeggiMAC2({"AA:BB:CC:DD:EE:FF", con_punti}))
        Assert.Null(gh.LeggiMAC2({"AA:BB:CC:DD:EE:FF"}))
        ' IPAddress.Parse throws unless LeggiIndirizzoIP returns a valid address.
        Assert.NotNull(Net.IPAddress.Parse(gh.LeggiIndirizzoIP()))
    End Sub

    <Fact>
    Public Sub Mail_DeliversOneMessageWithSubjectAndBody()
        ' A TcpListener on the host and port of the tests' App.config speaks enough SMTP.
        Dim smtp = DirectCast(Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Net.Configuration.SmtpSection)
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, smtp.Network.Port)
        server.Start()
        Dim ricevuto As New Text.StringBuilder
        Dim dialogo = Threading.Tasks.Task.Run(
            Sub()
                Using client = server.AcceptTcpClient(), lettore As New StreamReader(client.GetStream()), scrittore As New StreamWriter(client.GetStream())
                    scrittore.AutoFlush = True
                    ' An SMTP server speaks first, so the 220 greeting goes out before any line is
                    ' read.
                    scrittore.Write("220 pronto" & vbCrLf)
                    Dim nei_dati As Boolean = False
                    Do
                        Dim riga As String = lettore.ReadLine()
                        If riga Is Nothing Then Exit Do
                        ricevuto.AppendLine(riga)
                        ' Inside DATA every line is recorded, and a lone "." ends the message with
                        ' 250.
                        If nei_dati Then
                            If riga = "." Then nei_dati = False : scrittore.Write("250 ok" & vbCrLf)
                        ElseIf riga.StartsWith("DATA") Then
                            nei_dati = True : scrittore.Write("354 avanti" & vbCrLf)
                        ElseIf riga.StartsWith("QUIT") Then
                            scrittore.Write("221 ciao" & vbCrLf) : Exit Do
                        Else
                            ' Every other command, such as EHLO, MAIL FROM or RCPT TO, is accepted
                            ' with 250.
                            scrittore.Write("250 ok" & vbCrLf)
                        End If
                    Loop
                End Using
            End Sub)
        Try
            Dim mail As New BradeNor.Comunicazione.Mail("PI: 123", "Richiesta Licenza Viewer prova")
            ' A single attempt. Invio only logs a failure, so the transcript checks below are what
            ' detect it.
            mail.Invio(1)
            ' The task ends after QUIT or when the client closes the connection.
            Assert.True(dialogo.Wait(10000))
        Finally
            server.Stop()
        End Try

        Dim testo As String = ricevuto.ToString()
        ' The recipient comes from the DestinatarioMail entry in the tests' appSettings.
        Assert.Contains("RCPT TO:<licenze@localhost>", testo)
        Assert.Contains("Subject: Richiesta Licenza Viewer prova", testo)
        Assert.Contains("PI: 123", testo)
    End Sub

End Class

' Exercises the Web class against an ArchivioFinto archive and against an unreachable one. It
' checks downloaded and uploaded contents and, through ContaNelLog counts, how many failures each
' call writes to the error log. Each test first installs a fresh gestore as the program's
' p_gestore through NuovoGestore, so the calls inside Web see that gestore.
Imports System.IO
Imports Xunit

''' <summary>
''' Tests in this xUnit collection run one at a time, since each one replaces the shared p_gestore.
''' </summary>
<Collection("p_gestore")>
Public Class WebTest

    <Fact>
    Public Sub Ftp_DownloadsUploadsAndSizesFilesOnTheArchive()
        Dim gestore = NuovoGestore()
        Using archivio As New ArchivioFinto(gestore)
            archivio.Scrivi("comp/clean.bat", "echo pulito")
            Dim locale As String = Path.Combine(archivio.Cartella, "scaricato.bat")
            Dim web As New BradeNor.Comunicazione.Web

            ' 11 is the length of "echo pulito".
            Assert.Equal(11L, web.GrandezzaFile("comp/clean.bat", BradeNor.Comunicazione.Web.e_server.e_archivioop))
            web.DownloadFile("comp/clean.bat", locale, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing)
            Assert.Equal("echo pulito", File.ReadAllText(locale))

            web.UploadFile(locale, "comp/caricato.bat", BradeNor.Comunicazione.Web.e_server.e_archivioop)
            Threading.Thread.Sleep(300)
            Assert.Equal("echo pulito", archivio.Leggi("comp/caricato.bat"))

            ' With progress on, a size that could not be read (0) still downloads at the first try:
            ' the file comes after both size attempts have failed.
            Dim prima_size As Integer = ContaNelLog("[BradeNor.Comunicazione.Web.GrandezzaFile]")
            Dim prima As Integer = ContaNelLog("[BradeNor.Comunicazione.Web.DownloadFile]")
            Dim scarica = Threading.Tasks.Task.Run(Sub() web.DownloadFile("comp/tardi.bat", locale, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing))
            ' Waits for the second GrandezzaFile log entry, so the file is written only after both
            ' size attempts have failed; the IsCompleted check ends the loop if the download
            ' finishes first.
            Do Until ContaNelLog("[BradeNor.Comunicazione.Web.GrandezzaFile]") = prima_size + 2 OrElse scarica.IsCompleted
                Threading.Thread.Sleep(50)
            Loop
            archivio.Scrivi("comp/tardi.bat", "echo tardi")
            Assert.True(scarica.Wait(10000))
            Assert.Equal("echo tardi", File.ReadAllText(locale))
            Assert.Equal(prima, ContaNelLog("[BradeNor.Comunicazione.Web.DownloadFile]"))
        End Using
    End Sub

    <Fact>
    Public Sub DownloadFile_WithTheArchiveDownTriesTwiceAndLogsEach()
        Dim gestore = NuovoGestore()
        gestore.Arch_Credenziali = New BradeNor.GestioneDati.ArchivioCredenziali
        ' The port was free when probed and nothing listens on it, so every connection attempt
        ' fails.
        gestore.Arch_Credenziali.AggiungiCredenziali("127.0.0.1", "127.0.0.1:" & PortaLibera(), "utente", "segreta")
        Dim locale As String = Path.GetTempFileName()
        Dim prima As Integer = ContaNelLog("[BradeNor.Comunicazione.Web.DownloadFile]")

        Dim web As New BradeNor.Comunicazione.Web
        web.DownloadFile("comp/clean.bat", locale, BradeNor.Comunicazione.Web.e_server.e_archivioop, False, Nothing)

        Assert.Equal(prima + 2, ContaNelLog("[BradeNor.Comunicazione.Web.DownloadFile]"))

        ' The retrying form releases the local file after its failed attempts.
        web.DownloadFileOld("comp/clean.bat", locale, BradeNor.Comunicazione.Web.e_server.e_archivioop, False)
        ' Opening with FileShare.None throws if any handle on the file is still open.
        Using New FileStream(locale, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
        File.Delete(locale)
    End Sub

End Class

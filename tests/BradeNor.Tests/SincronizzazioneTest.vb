' Runs Sincronizzazione against an FTP archive (ArchivioFinto) and an HTTP side (SitoFinto). The
' licence data PI "123" and NumeroLic "4" appear joined as "1234" in the archive paths.
' ControlloModifiche reads the mod file over HTTP, reports this device's flag, and writes the file
' back to the archive with that flag reset. SyncDownload fetches the server schedule as TmpPal.xml
' and compares its DaSync date with the local Pal.xml.
Imports System.IO
Imports Xunit

<Collection("p_gestore")>
Public Class SincronizzazioneTest

    ''' <summary>
    ''' NumMAC picks this device's rec: with 1, the second rec is the one read and reset.
    ''' </summary>
    Private Shared Function Gestore(ByVal nummac As Byte) As BradeNor.GestoreClassi
        Dim g = NuovoGestore()
        g.Domini = New BradeNor.GestioneDati.Fissi.Domini
        g.DatiLicenza = New BradeNor.GestioneDati.DatiLicenza With {.PI = "123", .NumeroLic = "4", .NumMAC = nummac}
        Return g
    End Function

    ''' <summary>
    ''' The flag set gives True, and the file goes up with it reset. The flag clear gives False, and
    ''' nothing goes up. No file gives False, and two zero recs go up. A single rec gets a second
    ''' one added as 0. A server that is down gives False, and nothing goes up.
    ''' </summary>
    <Theory>
    <InlineData("<mod><rec>0</rec><rec>1</rec></mod>", True, "<mod><rec>0</rec><rec>0</rec></mod>")>
    <InlineData("<mod><rec>1</rec><rec>0</rec></mod>", False, Nothing)>
    <InlineData(Nothing, False, "<mod><rec>0</rec><rec>0</rec></mod>")>
    <InlineData("<mod><rec>1</rec></mod>", False, "<mod><rec>1</rec><rec>0</rec></mod>")>
    <InlineData("giù", False, Nothing)>
    Public Sub ControlloModifiche_ReadsAndResetsThisDevicesFlag(ByVal servito As String, ByVal atteso As Boolean, ByVal caricato As String)
        Dim g = Gestore(1)
        Using archivio As New ArchivioFinto(g), http As New SitoFinto
            Directory.CreateDirectory(Path.Combine(archivio.Cartella, "licenze", "mod"))
            ' The archive's HTTP side: the mod file, a 404 when there is none, or ("giù") down.
            If servito IsNot Nothing Then http.Pagine("licenze/mod/1234.xml") = servito
            ' For "giù" the domain points at a free port where nothing listens; otherwise it
            ' points at the HTTP side's host and port.
            g.Domini.ArchivioOP = If(servito = "giù", "127.0.0.1:" & PortaLibera(), New Uri(http.Indirizzo).Authority)
            Try
                Dim sync As New BradeNor.Comunicazione.Sincronizzazione
                Assert.Equal(atteso, sync.ControlloModifiche())
                ' A short pause before the archive folder is inspected.
                Threading.Thread.Sleep(300)
                Dim sul_server As String = Path.Combine(archivio.Cartella, "licenze", "mod", "1234.xml")
                If caricato Is Nothing Then
                    Assert.False(File.Exists(sul_server))
                Else
                    Assert.Equal(caricato, XDocument.Load(sul_server).ToString(SaveOptions.DisableFormatting))
                End If
            Finally
                ' Removes the working copy that is left in the current directory.
                File.Delete("1234.xml")
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Same date locally gives True. An older local date gives False, because the next step fails
    ''' without WPF. No local schedule gives False as well, and Pal.xml is created.
    ''' </summary>
    <Theory>
    <InlineData("2026-12-01 10.00.00", True, False)>
    <InlineData("2026-12-10 10.00.00", True, True)>
    <InlineData(Nothing, False, False)>
    Public Sub SyncDownload_FetchesTmpPalAndComparesItsDate(ByVal data_locale As String, ByVal pal_locale As Boolean, ByVal atteso As Boolean)
        Dim g = Gestore(0)
        g.FileArchivi = New BradeNor.GestioneDati.Fissi.FileArchivi
        Using archivio As New ArchivioFinto(g)
            archivio.Scrivi("licenze/1234/Dati/Pal.xml", "<pal DaSync=""2026-12-10 10.00.00""><off><rec Num=""7"" DaUni=""u7""/></off></pal>")
            ' Placing System inside the archive folder means Dispose removes it too.
            g.Percorsi = New BradeNor.GestioneDati.Fissi.Percorsi With {.System = archivio.Cartella & "/sistema/"}
            Directory.CreateDirectory(g.Percorsi.System)
            Dim pal As String = g.Percorsi.System & "Pal.xml"
            If pal_locale Then File.WriteAllText(pal, "<pal DaSync=""" & data_locale & """><off><rec Num=""7"" DaUni=""u7""/></off></pal>")

            ' Same date: nothing to fetch, SyncDownload ends True. Newer on the server, or no local
            ' schedule: it goes on to DownloadSlide, whose body names the loading page, so under
            ' Mono (no WPF) that call fails and SyncDownload ends False.
            Dim sync As New BradeNor.Comunicazione.Sincronizzazione
            Assert.Equal(atteso, sync.SyncDownload())
            ' TmpPal.xml is fetched in every case, whatever the comparison.
            Assert.Contains("2026-12-10 10.00.00", File.ReadAllText(g.Percorsi.System & "TmpPal.xml"))
            ' With no local schedule the downloaded one becomes it, dated a day back.
            Assert.True(File.Exists(pal))
        End Using
    End Sub

End Class

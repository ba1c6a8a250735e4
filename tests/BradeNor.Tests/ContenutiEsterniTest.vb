' Each test builds a gestore with its own temp Esterni folder and serves a file from Dati through
' SitoFinto. It points the gestore's link at that file, runs the reader, then takes the private
' list by field name and compares it. ConnessioneFinta is registered first so the connectivity
' check passes. The shared collection keeps these tests from running alongside others that use the
' same gestore.
Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>
''' The feed, weather and horoscope readers against feeds served on 127.0.0.1. Their lists are
''' private and handed on only to the WPF pages, so the tests read them by reflection.
''' </summary>
<Collection("p_gestore")>
Public Class ContenutiEsterniTest

    ''' <summary>
    ''' If no field has that name, GetField gives Nothing and GetValue throws, so a renamed field
    ''' shows up as an error rather than a wrong comparison.
    ''' </summary>
    Private Shared Function Campo(ByVal oggetto As Object, ByVal nome As String) As Object
        Return oggetto.GetType().GetField(nome, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oggetto)
    End Function

    ''' <summary>
    ''' The folder is passed back ByRef so the caller can delete it. It ends in "/" because file
    ''' names are joined to it directly, as in esterni &amp; "Meteo.xml".
    ''' </summary>
    Private Shared Function Gestore(ByRef esterni As String) As BradeNor.GestoreClassi
        ConnessioneFinta.Registra()
        Dim g = NuovoGestore()
        esterni = Path.Combine(Path.GetTempPath(), "esterni_" & Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(esterni)
        ' The whole Percorsi object is replaced, and only Esterni is set on it.
        g.Percorsi = New BradeNor.GestioneDati.Fissi.Percorsi With {.Esterni = esterni}
        Return g
    End Function

    <Fact>
    Public Sub LeggiRSS_BuildsTheTickerLinesAndKeepsTheLastGoodFeed()
        Dim esterni As String = Nothing
        Dim g = Gestore(esterni)
        Using sito As New SitoFinto
            sito.Pagine("feed.xml") = SitoFinto.Dato("feed.xml")
            g.LinkEsterni = New BradeNor.GestioneDati.Fissi.LinkEsterni
            ' Slot 2 is the link this test expects the source used below to read.
            g.LinkEsterni(2) = sito.Indirizzo & "feed.xml"
            Dim rss As New BradeNor.GestoreContenutiEsterni.RSS
            ' Each ticker line is "title - text ", then the source name between Chr(30) marks,
            ' then "^".
            Dim attese As String() = {"Titolo uno - Testo uno " & Chr(30) & "(Corriere della Sera)" & Chr(30) & "^",
                                      "Titolo due - Testo . due " & Chr(30) & "(Corriere della Sera)" & Chr(30) & "^"}

            rss.LeggiRSS(BradeNor.GestoreContenutiEsterni.RSS.e_fonti.e_corriere_della_sera)
            ' The ArrayList is turned into a String array so the comparison runs item by item.
            Assert.Equal(attese, DirectCast(Campo(rss, "m_notizie"), ArrayList).ToArray(GetType(String)))

            ' A broken download is not taken: the last good local copy is read again.
            sito.Pagine("feed.xml") = "<html>errore</html>"
            ' A non-feed page must leave the list the same as after the good read.
            rss.LeggiRSS(BradeNor.GestoreContenutiEsterni.RSS.e_fonti.e_corriere_della_sera)
            Assert.Equal(attese, DirectCast(Campo(rss, "m_notizie"), ArrayList).ToArray(GetType(String)))
        End Using
        Directory.Delete(esterni, True)
    End Sub

    <Fact>
    Public Sub LeggiDatiMeteo_GivesTodayAndTomorrowForATwoWordCity()
        Dim esterni As String = Nothing
        Dim g = Gestore(esterni)
        Using sito As New SitoFinto
            sito.Pagine("meteo.php") = SitoFinto.Dato("meteo.xml")
            g.TabelleMeteo = New BradeNor.GestioneDati.Fissi.TabelleMeteo With {.Link = sito.Indirizzo & "meteo.php"}
            Dim meteo As New BradeNor.GestoreContenutiEsterni.Meteo
            meteo.LeggiDatiMeteo()

            ' The page looks the city up by its image name without "_": la_spezia.
            Dim lista = DirectCast(Campo(meteo, "m_lista_meteo"), BradeNor.GestioneDati.ListMeteo)
            ' The key is the image name without "_", so a two-word city becomes one word.
            Assert.Equal({"a", "c"}, lista.Item("laspezia"))
            Assert.Equal({"e", "g"}, lista.Item("roma"))
            ' The downloaded page is kept as Meteo.xml in the Esterni folder.
            Assert.True(File.Exists(esterni & "Meteo.xml"))
        End Using
        Directory.Delete(esterni, True)
    End Sub

    <Fact>
    Public Sub LeggiDatiOroscopo_GivesEachSignsTextWithoutTheLink()
        Dim esterni As String = Nothing
        Dim g = Gestore(esterni)
        Using sito As New SitoFinto
            sito.Pagine("oroscopo.rss") = SitoFinto.Dato("oroscopo.xml")
            g.TabelleOroscopo = New BradeNor.GestioneDati.Fissi.TabelleOroscopo With {.Link = sito.Indirizzo & "oroscopo.rss"}
            Dim oroscopo As New BradeNor.GestoreContenutiEsterni.Oroscopo
            oroscopo.LeggiDatiOroscopo()

            Dim lista = DirectCast(Campo(oroscopo, "m_lista_oroscopo"), BradeNor.GestioneDati.ListOroscopo)
            Assert.Equal("Giornata serena.", lista.Item("Ariete"))
            ' A sign whose item has no link still yields its text alone.
            Assert.Equal("Nessun link per il Toro.", lista.Item("Toro"))
        End Using
        Directory.Delete(esterni, True)
    End Sub

End Class

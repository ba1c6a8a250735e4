Imports System.Windows.Threading
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Namespace GestoreContenutiEsterni
    ''' <summary>
    ''' Downloads one news feed per LeggiRSS call and turns its items into ticker lines kept in
    ''' m_notizie. InizioAnimazioneRSS then hands those lines to the RSS animation.
    ''' </summary>
    Public Class RSS
        Public Enum e_fonti
            e_tgcom = 0
            e_rai = 1
            e_corriere_della_sera = 2
        End Enum

        Private m_nomeclasse As String              'variabile contenente il namespace e il nome della classe
        Private m_nomefonte() As String             'variabile contenente i nomi delle fonti da visualizzare
        Private m_link As String                    'variabile contenente il link all'xml
        Private m_perc As String                    'variabile contenente il percorso dell'xml locale
        Private m_tmp_perc As String                'variabile contenete il percorso dell'xml temporaneo
        Private m_notizie As ArrayList              ' Lista contente le notizie 
        Private m_animazione As GestioneAnimazioni.AnimazioneRSS

        Public Sub New()
            'imposto il nome della classe
            m_nomeclasse = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
            'valorizzo le variabili contenenti il nome delle fonti
            ReDim m_nomefonte(2)
            ' LeggiRSS indexes this array with the e_fonti value, so index 0 to 2 must follow the
            ' enum order. A new source needs both the enum and the ReDim extended.
            m_nomefonte(0) = "TgCom24" ' Marchio commerciale dell'omonima testata giornalistica. 
            m_nomefonte(1) = "Rai.it" ' Radio Televisione Italiana S.p.A. 
            m_nomefonte(2) = "Corriere della Sera" ' Periodico di informazione, costituzione e cultura distribuito quotidianamente a pagamento. 
        End Sub

        ''' <summary>
        ''' Needs a previous LeggiRSS that filled m_notizie. After Dispose, or if no feed was ever
        ''' read, ToArray fails and the error is only logged.
        ''' </summary>
        Public Sub InizioAnimazioneRSS()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Dim notizie() As String

            Try
                'istanzio l'oggetto contente le logiche di animazione, fermando quello precedente
                If m_animazione IsNot Nothing Then m_animazione.Dispose()
                m_animazione = New GestioneAnimazioni.AnimazioneRSS
                'prendo la lista delle notizie e la converto in ARRAY 
                notizie = m_notizie.ToArray(GetType([String]))
                'avvio l'animazione
                m_animazione.AvviaAnimazione(CType(Generale.p_gestore.Imp.AnimazioneRSS, GestioneAnimazioni.AnimazioneRSS.e_animazioni), notizie)
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        ''' <summary>
        ''' Order matters: download to the temporary file, check its header, copy it over the local
        ''' file, then read the local file. If the download or the check fails, the last good local
        ''' copy is read again. If no local copy exists, m_notizie is left as it was.
        ''' </summary>
        Public Sub LeggiRSS(ByVal _fonte As e_fonti)
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo

            Try
                '1-prendo il link da leggere
                m_link = Generale.p_gestore.LinkEsterni(_fonte)
                '2-imposto il percorso dei file.
                Dim m_nomefile As String = System.IO.Path.GetFileName(m_link)
                ' Plain concatenation, so Percorsi.Esterni must end with a path separator. For
                ' example, a link ending in "feed.xml" gives Esterni & "feed.xml" and Esterni &
                ' "tmp_feed.xml".
                m_perc = Generale.p_gestore.Percorsi.Esterni & m_nomefile
                m_tmp_perc = Generale.p_gestore.Percorsi.Esterni & "tmp_" & m_nomefile
                '3-effetto lo scarico dell'xml
                Scarica()
                ControllaIntegritaRSS(_fonte)
                '4-effetto la lettura dell'xml
                If IO.File.Exists(m_perc) Then
                    Dim doc As XDocument = XDocument.Load(m_perc)
                    m_notizie = New ArrayList
                    ' Each item's title, description and pubDate are picked by the same index n.
                    ' The VB .Value extension gives the first child's text, or Nothing when the
                    ' item lacks that child. A Nothing title or description makes Trim throw and
                    ' ends the loop, keeping the items already added.
                    For n As Integer = 0 To (From nodi As XElement In doc.Descendants(XName.Get("rss")).Elements(XName.Get("channel")).Elements(XName.Get("item")) Select nodi).Count() - 1
                        Dim title As String = (From nodi As XElement In doc.Descendants(XName.Get("rss")).Elements(XName.Get("channel")).Elements(XName.Get("item")) Select nodi.Elements(XName.Get("title"))).ElementAtOrDefault(n).Value
                        Dim descr As String = (From nodi As XElement In doc.Descendants(XName.Get("rss")).Elements(XName.Get("channel")).Elements(XName.Get("item")) Select nodi.Elements(XName.Get("description"))).ElementAtOrDefault(n).Value
                        ' Non-greedy, so it removes from one "<p>" up to the next "<p>". For
                        ' example, "<p>img<p>Testo</p>" becomes "Testo" once the "</p>" is removed
                        ' below.
                        Dim p As String = ("<p>.*?<p>")
                        ' Vado a cercare in "Description" la stringa "<p>.*?<p>" e gliela faccio sostituire con un "";
                        descr = Text.RegularExpressions.Regex.Replace(descr, p, "")
                        descr = descr.Replace("</p>", "")
                        ' Rimuovo le scritte alla fine delle notizie, come ad esempio "| Video", "| Immagini",
                        ' poi faccio il replace del carattere "|" con la punteggiatura
                        title = title.Replace("| Video", "").Replace("| Immagini", "").Trim.Replace("|", ". ").Replace(Chr(160), " ").Replace("  ", " ")
                        descr = descr.Replace("| Video", "").Replace("| Immagini", "").Trim.Replace("|", ". ").Replace(Chr(160), " ").Replace("  ", " ")
                        Dim nomefonte As String = m_nomefonte(_fonte)
                        Dim data_pubblicazione As String = (From nodi As XElement In doc.Descendants(XName.Get("rss")).Elements(XName.Get("channel")).Elements(XName.Get("item")) Select nodi.Elements(XName.Get("pubDate"))).ElementAtOrDefault(n).Value
                        'salvo la notizia
                        Dim ritorno As String
                        ' RigaRSS 0 keeps title and description on one line joined by " - ". Any
                        ' other value puts a vbCrLf between them, of which only the CR survives
                        ' the vbLf replace below.
                        If Generale.p_gestore.Imp.RigaRSS = 0 Then
                            ritorno = " - "
                        Else
                            ritorno = vbCrLf
                        End If
                        ' Result shape: "Title - Descr <RS>(Fonte)<RS>^", where RS is Chr(30),
                        ' which frames the source name, and "^" closes each news item.
                        Dim notizia As String = String.Format("{1}{2}{3} {5}({4}){5}^{6}", data_pubblicazione, title, ritorno, descr, nomefonte, Chr(30), "")
                        notizia = notizia.Replace(vbLf, " ").Replace(vbTab, " ")
                        ' Triple spaces go first, then doubles, so a run of three becomes one
                        ' space.
                        notizia = notizia.Replace("   ", " ")
                        notizia = notizia.Replace("  ", " ")
                        notizia = Trim(notizia)
                        m_notizie.Add(notizia)
                    Next
                    ' A ticker already asked for takes the new headlines (and starts, if the first
                    ' read had failed).
                    If m_animazione IsNot Nothing Then InizioAnimazioneRSS()
                End If
            Catch excp As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(excp.ToString, m_percorsometodo)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing when there is no connection. The old temporary file is deleted first, so a
        ''' failed download leaves no temporary file and the header check keeps the current local
        ''' copy. Download uses empty credentials, no UI, a 5000 ms timeout and overwrite.
        ''' </summary>
        Private Sub Scarica()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                'Istanza l'oggetto gestione della connessione
                Dim connessione As New Comunicazione.Web
                'Controllo la connessione
                If connessione.ControlloConnessione() Then
                    'controllo se esiste il file temporaneo
                    If IO.File.Exists(m_tmp_perc) Then
                        'se esiste lo elimino
                        IO.File.Delete(m_tmp_perc)
                    End If
                    'effettuo lo scarico del file sovrascrivendolo
                    My.Computer.Network.DownloadFile(m_link, m_tmp_perc, "", "", False, 5000, True)
                End If
            Catch ex As Exception
                Dim errore As New Comunicazione.Errori
                errore.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        ''' <summary>
        ''' Reads the first 19 bytes, the length of inizio1. The file is accepted if they equal
        ''' inizio1 or start with "&lt;rss". A byte-order mark or leading whitespace fails both
        ''' tests. A file shorter than 19 bytes makes ReadByte return -1, Convert.ToChar throws, and
        ''' the local copy is kept.
        ''' </summary>
        Private Sub ControllaIntegritaRSS(ByVal _fonte As e_fonti)
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                'controllo se esiste il file
                If IO.File.Exists(m_tmp_perc) Then
                    'apro lo stream.
                    ' Using closes the stream when a short file makes the read below throw.
                    Using reader As New IO.FileStream(m_tmp_perc, IO.FileMode.Open)
                        'devo controllare se l'xml inizia correttamente.
                        Dim inizio1 As String = "<?xml version=""1.0"""
                        Dim inizio2 As String = "<rss"
                        Dim d_stringa As String = ""
                        For i As Integer = 0 To inizio1.Length - 1
                            ' Seeking 0 from Current leaves the position where it is, so bytes are
                            ' read in sequence.
                            reader.Seek(0, IO.SeekOrigin.Current)
                            Dim d_char As Char = Convert.ToChar(reader.ReadByte())
                            d_stringa = d_stringa & d_char
                        Next
                        reader.Close()
                        ' File.Copy without overwrite fails on an existing target, hence the delete
                        ' first. File.Delete does not throw when the file is missing.
                        If inizio1 = d_stringa Or Mid(d_stringa, 1, inizio2.Length) = inizio2 Then
                            IO.File.Delete(m_perc)
                            IO.File.Copy(m_tmp_perc, m_perc)
                        End If
                    End Using
                End If
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        ''' <summary>
        ''' Clears the news list, so a later InizioAnimazioneRSS needs a new LeggiRSS first.
        ''' </summary>
        Public Sub Dispose()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                If m_animazione IsNot Nothing Then
                    m_animazione.Dispose()
                    m_animazione = Nothing
                End If
                If m_notizie IsNot Nothing Then
                    m_notizie.Clear()
                End If
                m_notizie = Nothing
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub
    End Class
End Namespace

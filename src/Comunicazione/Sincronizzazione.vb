' Keeps the local schedule and slide images in step with the licence folder on the archive server,
' and tracks pending changes through a mod file that holds one rec flag per device. SyncDownload
' copies the server's pal file into a temporary file. ConfrontaDatePal compares its DaSync stamp
' with the local pal and sets m_pal. ConfrontaID lists the rec Num values whose DaUni is absent
' from the reference copy, and DownloadSlide fetches those images plus fixed data files; the order
' matters because each step reads paths the one before it set. ControlloModifiche reads, clears or
' creates this device's flag and uploads the file back, and errors are logged through Errori and
' turned into return values.
Imports BradeNor.Comunicazione
Imports BradeNor.GestioneDati
Imports System.Xml.Linq
Imports System.IO


Namespace Comunicazione

Public Class Sincronizzazione

    ''' <summary>
    ''' Full type name, joined to each method name so logged errors show where they came from.
    ''' </summary>
    Dim m_nomeclasse As String

    Sub New()

        m_nomeclasse = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    End Sub


    ''' <summary>
    ''' Result of ConfrontaDatePal: e_maggiore when the server copy's DaSync is later than the local
    ''' one, e_minore when earlier, e_fallito when no local pal existed to compare.
    ''' </summary>
    Public Enum e_confronto

        e_coincide = 0
        e_maggiore = 1
        e_minore = 2
        e_fallito = 3

    End Enum

    Public Enum e_lettura
        e_vero = 0
        e_falso = 1
        e_non_letto = 2
        e_aggiunto = 3
    End Enum

    ''' <summary>
    ''' Local path of the server pal copy, set by SyncDownload before ConfrontaDatePal and
    ''' ConfrontaID read it.
    ''' </summary>
    Private m_pal_tmp As String
    ''' <summary>
    ''' Local pal path, assigned inside ConfrontaDatePal, so ConfrontaID depends on that method
    ''' having run first.
    ''' </summary>
    Private m_pal As String

#Region " NoInterfaccia "

    ''' <summary>
    ''' When True, no progress text is written to the loading interface during downloads.
    ''' </summary>
    Private m_no_interfaccia As Boolean
    Public Property NoInterfaccia() As Boolean
        Get
            Return m_no_interfaccia
        End Get
        Set(ByVal Value As Boolean)
            m_no_interfaccia = Value
        End Set
    End Property

#End Region


#Region " SINCRONIZZAZIONE INIZIALE "

#Region " Evento Avanzamento "
    ''' <summary>
    ''' max is the total for the current stage and value the zero-based position within it.
    ''' </summary>
    Public Event ev_avanza(ByVal max As Long, ByVal value As Long)

    ''' <summary>
    ''' Raises ev_avanza inside a Try so an exception from a handler is logged instead of reaching
    ''' the caller.
    ''' </summary>
    Private Sub RilasciaEventoAvanzamento(ByVal max As Long, ByVal value As Long)

        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo

        Try

            RaiseEvent ev_avanza(max, value)

        Catch ex As Exception

            Dim err As New Errori
            err.RegistraErrore(ex.ToString, nomefunzione)

        End Try

    End Sub

#End Region

#Region " Download via FTP della palinsesto slide "


    ''' <summary>
    ''' Fetches the images listed in _lisid for each of the three kinds, then the Pal and Sch XML
    ''' files and the sos image; nothing is fetched when ControlloConnessione is false.
    ''' </summary>
    Private Sub DownloadSlide(ByVal _lisid As ListID)

        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo

        Dim nomi_xml() As String = {"Pal", "Sch"}
        ' Index i matches the ListID.e_tipo value ConfrontaID assigns from the off, ser and cmn
        ' sections, so these arrays must keep the same order.
        Dim str_tipi() As String = {"Off", "Ser", "Com"}
        Dim str_tipi_desc() As String = {"Offerte", "Servizi", "Comunicazioni"}
        Try




            Dim pis() As String
            Dim Percorso As String
            Dim Name As String


            ' The licence folder name is PI and NumeroLic joined with no separator.
            Dim PI As String = Generale.p_gestore.DatiLicenza.PI + Generale.p_gestore.DatiLicenza.NumeroLic
            Dim CartellaLicenze As String = "licenze"
            Dim CartellaSlide As String = "Slide"
            Dim CartellaDati As String = "Dati"

            Dim perc_locale As String = Generale.p_gestore.Percorsi.Slide
            Dim percS_locale As String = Generale.p_gestore.Percorsi.System
            Dim downl As New Web

            If downl.ControlloConnessione Then

                For i = 0 To 2

                    Dim count As Integer = _lisid.Count(CType(i, ListID.e_tipo))

                    For j = 0 To count - 1

                        Dim tipo As String = str_tipi(i)
                        Dim id As String = _lisid.Item(CType(i, ListID.e_tipo), j)
                        pis = {CartellaLicenze, PI, CartellaSlide, tipo, id}
                        ' With i = 1 and id 7 this gives licenze/{PI+NumeroLic}/Slide/Ser/7.png;
                        ' the local format below adds no slash after perc_locale, so that path is
                        ' expected to end with one.
                        Percorso = String.Format("{0}/{1}/{2}/{3}/{4}.png", pis)
                        pis = {perc_locale, tipo, id}
                        Name = String.Format("{0}{1}/{2}.png", pis)

                        If Not m_no_interfaccia Then Generale.p_gestore.GestInterfacce.Caricamento.ScriviOperazione("Download " & str_tipi_desc(i))

                        downl.DownloadFile(Percorso, Name, Web.e_server.e_archivioop, False, Nothing)

                        ' value is j, so the last event for a kind carries count - 1 rather than
                        ' count.
                        RaiseEvent ev_avanza(count, j)

                    Next j

                Next i

                ' Pal and Sch are fetched on every connected run, whatever ids were listed.
                For h = 0 To nomi_xml.Length - 1

                    pis = {CartellaLicenze, PI, CartellaDati, nomi_xml(h)}
                    Percorso = String.Format("{0}/{1}/{2}/{3}.xml", pis)
                    pis = {percS_locale, nomi_xml(h)}
                    Name = String.Format("{0}/{1}.xml", pis)
                    downl.DownloadFile(Percorso, Name, Web.e_server.e_archivioop, False, Nothing)

                Next

                ' The sos image comes from the shared sosp folder, not the licence folder, and
                ' lands among the Com images (str_tipi(2)).
                Dim nome_sos As String = "sos"
                pis = {CartellaLicenze, "sosp", nome_sos}
                Percorso = String.Format("{0}/{1}/{2}.png", pis)
                pis = {perc_locale, str_tipi(2), nome_sos}
                Name = String.Format("{0}{1}/{2}.png", pis)
                downl.DownloadFile(Percorso, Name, Web.e_server.e_archivioop, False, Nothing)

            End If

            ' Clears the operation text once the downloads are over.
            If Not m_no_interfaccia Then Generale.p_gestore.GestInterfacce.Caricamento.ScriviOperazione("")

        Catch ex As Exception

            Dim err As New Errori
            err.RegistraErrore(ex.ToString, nomefunzione)

        End Try

    End Sub


#End Region

#Region " Download via FTP dei palinsesti proprietario "

    ''' <summary>Verifica se è necessaria la sincronizzazione e la effettua.</summary>
    ''' <returns>Ritorna true se sono state rilevate modifiche da sincronizzare.</returns>
    Public Function ControlloModifiche() As Boolean
        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo
        Try

            ControlloModifiche = False

            Dim pis() As String = {Generale.p_gestore.DatiLicenza.PI, Generale.p_gestore.DatiLicenza.NumeroLic}
            ' The file name is relative, so the local copy is read and written in the process's
            ' current directory.
            Dim NomeFile As String = String.Format("{0}{1}.xml", pis)
            Dim Cartella As String = "licenze/mod/" & NomeFile
            pis = {Generale.p_gestore.Domini.ArchivioOP, Cartella}
            Dim PercorsoArchivio As String = String.Format("http://{0}/{1}", pis)
            ' e_vero: the flag is "1", so the local copy is reset to 0 and uploaded so the next
            ' check reads false. e_non_letto: the file is rebuilt with all flags at 0 and
            ' uploaded. e_aggiunto: the server's file, with this device's rec added at 0, is
            ' uploaded. e_falso: nothing is written.
            Dim esito_lettura As Sincronizzazione.e_lettura = LeggiSwModifica(PercorsoArchivio, NomeFile)
            Dim doc As XDocument = Nothing

            Select Case esito_lettura

                Case Sincronizzazione.e_lettura.e_vero
                    doc = XDocument.Load(NomeFile)
                    ' Reloads the copy LeggiSwModifica saved under NomeFile; NumMAC picks this
                    ' device's rec by zero-based position.
                    doc.Descendants("mod").Elements("rec").ElementAt(CInt(Generale.p_gestore.DatiLicenza.NumMAC)).Value = 0
                    ControlloModifiche = True
                Case Sincronizzazione.e_lettura.e_non_letto
                    doc = RicreaFileMod()

            End Select

            ' For e_aggiunto doc stays Nothing, so no second save happens and the file
            ' LeggiSwModifica already wrote is the one uploaded.
            If esito_lettura = Sincronizzazione.e_lettura.e_non_letto Or esito_lettura = Sincronizzazione.e_lettura.e_vero Or esito_lettura = Sincronizzazione.e_lettura.e_aggiunto Then

                If doc IsNot Nothing Then doc.Save(NomeFile)
                If File.Exists(NomeFile) Then

                    Dim Carica As New Web
                    Carica.UploadFile(NomeFile, Cartella, Web.e_server.e_archivioop)

                End If

            End If

            Return ControlloModifiche

        Catch ex As Exception
            Dim errori As New Errori
            errori.RegistraErrore(ex.ToString, nomefunzione)
            Return False
        End Try
    End Function

    ''' <summary>Determina se quelle impostazioni sono già state sincronizzate.</summary>
    Private Function LeggiSwModifica(ByVal perc As String, ByVal nome As String) As e_lettura

        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo
        Try

            Try

                ' A file that is missing or unreadable ends here as e_non_letto, and the caller
                ' then rebuilds it. A server that cannot be reached gives e_falso.
                Dim doc_archivio As XDocument = XDocument.Load(perc)
                ' A NumMAC beyond the rec elements: the missing ones are added at 0, and the other
                ' devices' flags are kept.
                Dim numero_rec As Integer = doc_archivio.Descendants("mod").Elements("rec").Count
                ' Example: with 2 recs and NumMAC 3 the loop runs i = 2 and 3, leaving 4 recs so
                ' index 3 exists; because of <=, 3 recs with NumMAC 3 also gain one.
                If numero_rec <= CInt(Generale.p_gestore.DatiLicenza.NumMAC) Then
                    For i As Integer = numero_rec To CInt(Generale.p_gestore.DatiLicenza.NumMAC)
                        doc_archivio.Descendants("mod").ElementAt(0).Add(New XElement("rec", 0))
                    Next
                    ' Saved under nome so ControlloModifiche finds the extended file and uploads
                    ' it.
                    doc_archivio.Save(nome)
                    Return e_lettura.e_aggiunto
                End If
                Dim valore As String = doc_archivio.Descendants("mod").Elements("rec").ElementAt(CInt(Generale.p_gestore.DatiLicenza.NumMAC)).Value

                ' Only the exact text "1" counts as a pending change; any other value ends as
                ' e_falso.
                If (valore = "1") Then
                    ' The local copy is needed because ControlloModifiche reloads it by name to
                    ' clear the flag.
                    doc_archivio.Save(nome)
                    Return e_lettura.e_vero
                End If

                Return e_lettura.e_falso


            Catch ex As Net.WebException When Not (TypeOf ex.Response Is Net.HttpWebResponse AndAlso CType(ex.Response, Net.HttpWebResponse).StatusCode = Net.HttpStatusCode.NotFound)
                Return e_lettura.e_falso
            Catch ex As Exception
                Return e_lettura.e_non_letto
            End Try


        Catch ex As Exception
            Dim errori As New Errori
            errori.RegistraErrore(ex.ToString, nomefunzione)
            Return e_lettura.e_vero
        End Try
    End Function


    ''' <summary>
    ''' Builds a new mod document whose recs are all 0; on error it returns Nothing, and
    ''' ControlloModifiche then saves nothing.
    ''' </summary>
    Private Function RicreaFileMod() As XDocument

        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo

        Try

            Dim doc As New XDocument(New XElement("mod", ""))

            ' Val turns NumMAC into a number, so "2" gives three recs at indexes 0, 1 and 2, and a
            ' non-numeric value gives 0 and a single rec.
            For i As Double = 0 To Val(Generale.p_gestore.DatiLicenza.NumMAC)

                Dim newelement As New XElement(New XElement("rec", ""))
                doc.Descendants("mod").ElementAt(0).Add(newelement)
                doc.Descendants("mod").Elements("rec").ElementAt(CInt(i)).Value = 0

            Next

            Return doc

        Catch ex As Exception
            Dim errori As New Errori
            errori.RegistraErrore(ex.ToString, nomefunzione)
            Return Nothing
        End Try

    End Function

    ''' <summary>Confronta i documenti pal presenti per determinare se è necessaria la sincronizzazione.</summary>
    Private Function ConfrontaDatePal() As e_confronto

        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo
        ' Both dates start as DateTime.MinValue, which a missing or unparseable DaSync leaves in
        ' place, so a stamp present on only one side counts as the later one.
        Dim data_tmp As DateTime
        Dim data_pal As DateTime

        Try
            Dim doc_date_tmp As XDocument = Nothing
            Dim doc_date_pal As XDocument = Nothing

            ' m_pal_tmp must already be set by SyncDownload; if no file was downloaded,
            ' doc_date_tmp stays Nothing and reading it below throws into the inner Catch, giving
            ' e_minore.
            If File.Exists(m_pal_tmp) Then

                doc_date_tmp = XDocument.Load(m_pal_tmp)

            End If
            ' Sets m_pal for ConfrontaID, which SyncDownload calls next.
            m_pal = Generale.p_gestore.Percorsi.System & Generale.p_gestore.FileArchivi.Pal

            If File.Exists(m_pal) Then

                doc_date_pal = XDocument.Load(m_pal)

                Try
                    ' The @DaSync axis on a sequence reads the attribute of the first pal element,
                    ' or Nothing when it is absent.
                    Dim datasync_tmp As String = doc_date_tmp.Descendants("pal").@DaSync
                    Dim datasync_pal As String = doc_date_pal.Descendants("pal").@DaSync

                    If datasync_tmp IsNot Nothing AndAlso datasync_tmp <> "" Then
                        ' Dots become colons, so a time written as 10.30.00 parses as 10:30:00.
                        datasync_tmp = datasync_tmp.Replace(".", ":")
                        DateTime.TryParse(datasync_tmp, data_tmp)

                    End If

                    If datasync_pal IsNot Nothing AndAlso datasync_pal <> "" Then
                        datasync_pal = datasync_pal.Replace(".", ":")
                        DateTime.TryParse(datasync_pal, data_pal)
                    End If

                    ' Example: tmp at 12:00 and pal at 10:00 on the same day give a positive span,
                    ' so e_maggiore and a download follow.
                    Dim diff As TimeSpan = data_tmp - data_pal

                    If diff.Ticks = 0 Then Return e_confronto.e_coincide
                    If diff.Ticks > 0 Then Return e_confronto.e_maggiore
                    If diff.Ticks < 0 Then Return e_confronto.e_minore

                Catch ex As Exception
                    Dim err As New Errori
                    err.RegistraErrore(ex.ToString, nomefunzione)
                    ' Any error here yields e_minore, which SyncDownload treats as up to date
                    ' unless the licence is blocked.
                    Return e_confronto.e_minore


                End Try

            Else

                'File inesistente Ripristino a data inesistente per Fire della prog
                Dim ds As XDocument = XDocument.Load(m_pal_tmp)
                ' The server copy becomes the local pal with DaSync a day earlier; e_fallito makes
                ' SyncDownload pass forza so every image is fetched, and the next run sees the
                ' server stamp as newer.
                ds.Descendants("pal").@DaSync = Date.Now.AddDays(-1)
                ds.Save(m_pal)

                Return e_confronto.e_fallito

            End If

            Return e_confronto.e_fallito
        Catch ex As Exception
            Dim err As New Errori
            err.RegistraErrore(ex.ToString, nomefunzione)
            Return e_confronto.e_minore
        End Try


    End Function

    ''' <summary>Confronta gli ID dei documenti pal.</summary>
    ''' <param name="forza">Se true, non effettua nessun chechk e ritorna tutte le foto.</param>
    Private Function ConfrontaID(Optional ByVal forza As Boolean = False, Optional ByVal _upload As Boolean = False) As ListID

        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo

        Try

            ' For each kind the list gets the Num of every docDown rec whose DaUni is not among
            ' docUp's, filed under the kind's index.
            Dim lisid As New ListID

            Dim doc_date_tmp As XDocument = Nothing
            Dim doc_date_pal As XDocument = Nothing

            If File.Exists(m_pal_tmp) Then doc_date_tmp = XDocument.Load(m_pal_tmp)
            If File.Exists(m_pal) Then doc_date_pal = XDocument.Load(m_pal)
            Dim docUp As XDocument = Nothing
            Dim docDown As XDocument = Nothing

            ' With _upload False the local pal is the reference and the server copy is scanned, so
            ' the list holds what must be downloaded; True swaps the roles.
            If _upload = True Then
                docUp = doc_date_tmp
                docDown = doc_date_pal
            Else
                docUp = doc_date_pal
                docDown = doc_date_tmp
            End If

            Dim tipi() As String = {"off", "ser", "cmn"}

            For i = 0 To tipi.Length - 1

                Dim count As Integer = docUp.Descendants("pal").Elements(tipi(i)).Elements("rec").Count

                ' With count 0 this declares an empty array, so IndexOf returns -1 and every
                ' docDown rec is listed.
                Dim daunis(count - 1) As String

                For j As Integer = 0 To count - 1
                    Dim dauni As String = docUp.Descendants("pal").Elements(tipi(i)).Elements("rec").ElementAt(j).@DaUni
                    daunis(j) = dauni
                Next

                Dim countDown As Integer = docDown.Descendants("pal").Elements(tipi(i)).Elements("rec").Count

                For h As Integer = 0 To countDown - 1

                    Dim dauni As String = docDown.Descendants("pal").Elements(tipi(i)).Elements("rec").ElementAt(h).@DaUni
                    ' forza replaces the lookup key with "no", so each rec is listed unless some
                    ' docUp rec has DaUni equal to "no".
                    If forza Then dauni = "no"

                    If Array.IndexOf(daunis, dauni) = -1 Then

                        Dim num As String = docDown.Descendants("pal").Elements(tipi(i)).Elements("rec").ElementAt(h).@Num
                        lisid.Add(CType(i, ListID.e_tipo), num)

                    End If

                Next


            Next


            Return lisid

        Catch ex As Exception
            Dim err As New Errori
            err.RegistraErrore(ex.ToString, nomefunzione)
            Return Nothing
        End Try

    End Function

#End Region

#Region " Sincronizza "

    ''' <summary>
    ''' Returns True when all steps ran without an exception, whether or not anything was
    ''' downloaded, and False only after an error was logged.
    ''' </summary>
    Public Function SyncDownload() As Boolean

        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo

        Try

            SyncDownload = False

            'DOWNLOAD DEL FILE TMP

            Dim pis() As String = {"licenze", Generale.p_gestore.DatiLicenza.PI, Generale.p_gestore.DatiLicenza.NumeroLic, Generale.p_gestore.FileArchivi.Pal}
            Dim PercorsoFileTmp As String = String.Format("{0}/{1}{2}/Dati/{3}", pis)
            ' Set here, before ConfrontaDatePal and ConfrontaID, both of which read it.
            m_pal_tmp = Generale.p_gestore.Percorsi.System & "TmpPal.xml"

            Dim downloader As New Web
            downloader.DownloadFile(PercorsoFileTmp, m_pal_tmp, Web.e_server.e_archivioop, False, Nothing)


            Dim confr As e_confronto

            confr = ConfrontaDatePal()

            ' With BloccoLicenza at 1, equal or older server stamps are treated as newer so the ID
            ' comparison and download still run; e_fallito is left as is and keeps forza.
            If (confr = e_confronto.e_coincide Or confr = e_confronto.e_minore) And Generale.p_gestore.DatiLicenza.BloccoLicenza = 1 Then
                confr = e_confronto.e_maggiore
            End If

            If confr = e_confronto.e_maggiore Or confr = e_confronto.e_fallito Then

                Dim forza As Boolean = False
                If confr = e_confronto.e_fallito Then forza = True

                ' Only e_fallito lists every image; e_maggiore lists only recs whose DaUni is new.
                Dim lisid As ListID = ConfrontaID(forza, False)

                DownloadSlide(lisid)


            End If

            SyncDownload = True

            Return SyncDownload

        Catch ex As Exception
            Dim errori As New Errori
            errori.RegistraErrore(ex.ToString, nomefunzione)
            Return False
        End Try

    End Function

#End Region

#End Region

End Class

End Namespace

Imports System.Xml.Linq
Imports BradeNor.Comunicazione


Public Class GestioneSlide

    ''' <summary>
    ''' Full name of this class, taken through reflection once per instance, used as the prefix of
    ''' the module name that each method passes to the error log.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    ''' <summary>
    ''' Ordered slide keys of the form "Tipo_Num_Tempo", rebuilt by CarDatiSlide and handed as a
    ''' String array to the slide animation.
    ''' </summary>
    Private m_sequenza As ArrayList
    ''' <summary>
    ''' The "pal" document: sections off, ser and cmn, each holding rec elements with the Tempo,
    ''' Num, Standby, SWdata and date attributes of each slide.
    ''' </summary>
    Private m_xPal As XDocument
    ''' <summary>
    ''' The "schermo1" document: the ordered list of slides to show (palinsesti/pal/rec), the
    ''' esterni settings, the messaggi records and the eliminacode sound settings.
    ''' </summary>
    Private m_xSch As XDocument
    ''' <summary>
    ''' The slide, meteo and oroscopo animation objects are created on first use and then reused,
    ''' while the news, meteo and oroscopo video variants and the generic video replace their object
    ''' on every call.
    ''' </summary>
    Private m_animazione As GestioneAnimazioni.AnimazioneSlide
    Private m_animazione_news As GestioneAnimazioni.AnimazioneNews
    Private m_animazione_meteo As GestioneAnimazioni.AnimazioneMeteo
    Private m_animazione_oroscopo As GestioneAnimazioni.AnimazioneOroscopo
    Private m_animazione_video As GestioneAnimazioni.AnimazioneVideo
    ''' <summary>
    ''' Rotation cursors into m_news_link and m_video_link, advanced after each start and wrapped
    ''' back to zero once past the last link.
    ''' </summary>
    Private m_cont_link_news As Integer
    Private m_cont_link_video As Integer

    ''' <summary>
    ''' Value copied into the slide animation's Avanza property each time InizioAnimazioneSlide
    ''' runs; it is not read anywhere else here.
    ''' </summary>
    Private m_tmp_avanza As Integer
    ''' <summary>
    ''' Progress from file downloads, forwarded unchanged from the Web object created in
    ''' ControllaContenuti.
    ''' </summary>
    Public Event ev_avanza(ByVal max As Long, ByVal value As Long)

#Region " -------------------------------------------------- PROPRIETA' BASE ------------------------------------- "

    ''' <summary>
    ''' When True, ControllaContenuti writes no progress text to the Caricamento interface, so
    ''' downloads can run with no loading screen.
    ''' </summary>
    Private m_no_interfaccia As Boolean
    Property TmpAvanza() As Integer
        Get
            TmpAvanza = m_tmp_avanza
        End Get
        Set(ByVal value As Integer)
            m_tmp_avanza = value
        End Set
    End Property

    ''' <summary>
    ''' Default indexer over m_sequenza; the index is not checked here, so it must be below the
    ''' number of keys CarDatiSlide added.
    ''' </summary>
    Default Property Sequenza(ByVal ind As Integer) As String
        Get
            Sequenza = CStr(m_sequenza.Item(ind))
        End Get
        Set(ByVal value As String)
            m_sequenza.Item(ind) = value
        End Set
    End Property

    Property NoInterfaccia() As Boolean
        Get
            NoInterfaccia = m_no_interfaccia
        End Get
        Set(ByVal value As Boolean)
            m_no_interfaccia = value
        End Set
    End Property

#End Region

#Region " -------------------------------------------------- PROPRIETA' AGGIUNTIVE ------------------------------- "

    Private m_nomefarmacia As String
    Private m_rss As Boolean
    Private m_news As Boolean
    Private m_news_freq As Integer
    Private m_news_tempo As Integer
    Private m_news_link() As String
    Private m_meteo As Boolean
    Private m_meteo_freq As Integer
    Private m_oroscopo As Boolean
    Private m_oroscopo_freq As Integer
    Private m_video As Boolean
    Private m_video_freq As Integer
    Private m_video_link() As String
    Private m_info As GestioneDati.ListInfo
    Private m_suoni As GestioneDati.Suoni

    Property NomeFarmacia() As String
        Get
            NomeFarmacia = m_nomefarmacia
        End Get
        Set(ByVal value As String)
            m_nomefarmacia = value
        End Set
    End Property
    Property RSS() As Boolean
        Get
            RSS = m_rss
        End Get
        Set(ByVal value As Boolean)
            m_rss = value
        End Set
    End Property

    Property News() As Boolean
        Get
            News = m_news
        End Get
        Set(ByVal value As Boolean)
            m_news = value
        End Set
    End Property

    Property NewsFrequenza() As Integer
        Get
            NewsFrequenza = m_news_freq
        End Get
        Set(ByVal value As Integer)
            m_news_freq = value
        End Set
    End Property

    Property NewsTempo() As Integer
        Get
            NewsTempo = m_news_tempo
        End Get
        Set(ByVal value As Integer)
            m_news_tempo = value
        End Set
    End Property

    ''' <summary>
    ''' Indexes straight into the array CarDatiNews sized to the rec count; an index past the end
    ''' throws to the caller because the property has no error handling.
    ''' </summary>
    Property NewsLink(ByVal ind As Integer) As String
        Get
            NewsLink = m_news_link(ind)
        End Get
        Set(ByVal value As String)
            m_news_link(ind) = value
        End Set
    End Property

    Property Meteo() As Boolean
        Get
            Meteo = m_meteo
        End Get
        Set(ByVal value As Boolean)
            m_meteo = value
        End Set
    End Property

    Property MeteoFrequenza() As Integer
        Get
            MeteoFrequenza = m_meteo_freq
        End Get
        Set(ByVal value As Integer)
            m_meteo_freq = value
        End Set
    End Property

    Property Oroscopo() As Boolean
        Get
            Oroscopo = m_oroscopo
        End Get
        Set(ByVal value As Boolean)
            m_oroscopo = value
        End Set
    End Property

    Property OroscopoFrequenza() As Integer
        Get
            OroscopoFrequenza = m_oroscopo_freq
        End Get
        Set(ByVal value As Integer)
            m_oroscopo_freq = value
        End Set
    End Property

    Property Video() As Boolean
        Get
            Video = m_video
        End Get
        Set(ByVal value As Boolean)
            m_video = value
        End Set
    End Property

    Property VideoFrequenza() As Integer
        Get
            VideoFrequenza = m_video_freq
        End Get
        Set(ByVal value As Integer)
            m_video_freq = value
        End Set
    End Property

    ''' <summary>
    ''' Same indexing rule as NewsLink, over the array built by CarDatiVideo.
    ''' </summary>
    Property VideoLink(ByVal ind As Integer) As String
        Get
            VideoLink = m_video_link(ind)
        End Get
        Set(ByVal value As String)
            m_video_link(ind) = value
        End Set
    End Property

    Property Info() As GestioneDati.ListInfo
        Get
            Info = m_info
        End Get
        Set(ByVal value As GestioneDati.ListInfo)
            m_info = value
        End Set
    End Property

    Property Suoni() As GestioneDati.Suoni
        Get
            Suoni = m_suoni
        End Get
        Set(ByVal value As GestioneDati.Suoni)
            m_suoni = value
        End Set
    End Property

#End Region

#Region " -------------------------------------------------- AVVIO SLIDE ----------------------------------------- "

    ''' <summary>
    ''' Entry point for showing a slide. If the animation reports that external content can play,
    ''' only that content starts and no slide page is loaded; otherwise the page for the current
    ''' layout loads first and the slide animation starts after it.
    ''' </summary>
    Public Sub CaricaInizioSlide()

        ' The method name plus the class name give the module label written with any error; the
        ' same two lines open every method below.
        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            If m_animazione Is Nothing Then m_animazione = New GestioneAnimazioni.AnimazioneSlide
            'Controllo se la slide può riprodurre contennuti esterni
            If m_animazione.ControlloEsterni() Then
                'Avvio i relativi contenuti animati
                m_animazione.AvviaContenutiEsterni()
            Else
                'Carico normalmente la slide
                AvvioCaricaPageSlide()
                InizioAnimazioneSlide()
            End If

        Catch ex As Exception
            ' The error is only logged, so callers continue as if the call had worked; the same
            ' catch closes every method in the class.
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the slide animation with the style set in p_gestore.Imp and with a snapshot of the
    ''' keys in m_sequenza. If Carica has not run, m_sequenza is Nothing, ToArray throws and the
    ''' error is logged.
    ''' </summary>
    Public Sub InizioAnimazioneSlide()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            If m_animazione Is Nothing Then m_animazione = New GestioneAnimazioni.AnimazioneSlide
            m_animazione.Avanza = m_tmp_avanza
            m_animazione.AvviaAnimazione(p_gestore.Imp.AnimazioneSlide, m_sequenza.ToArray(GetType(String)))

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the news animation on the next link in rotation. With three links the cursor goes 0,
    ''' 1, 2 and then 3; on the following call 3 is greater than 2, so it resets to 0. With no links
    ''' the array is empty, the read at index 0 throws and the call is logged and skipped.
    ''' </summary>
    Public Sub InizioAnimazioneNews()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            If m_animazione_news Is Nothing Then m_animazione_news = New GestioneAnimazioni.AnimazioneNews

            ' Wrapping before the read, rather than after the increment, also recovers if the link
            ' list was reloaded shorter than the current cursor.
            If m_cont_link_news > m_news_link.Length - 1 Then m_cont_link_news = 0
            Dim link As String = m_news_link(m_cont_link_news)
            m_animazione_news.AvviaAnimazione(GestioneAnimazioni.AnimazioneNews.e_animazioni.e_animazione1, link)
            m_cont_link_news += 1

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a new news animation object on each call, so the video start does not depend on any
    ''' earlier news animation.
    ''' </summary>
    Public Sub InizioAnimazioneVideoNews()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            m_animazione_news = New GestioneAnimazioni.AnimazioneNews
            m_animazione_news.InizioAnimazioneVideo()

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Reuses the meteo animation across calls and passes the style configured in p_gestore.Imp.
    ''' </summary>
    Public Sub InizioAnimazioneMeteo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            If m_animazione_meteo Is Nothing Then m_animazione_meteo = New GestioneAnimazioni.AnimazioneMeteo
            m_animazione_meteo.AvviaAnimazione(p_gestore.Imp.AnimazioneMeteo)

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Like the news video variant, this replaces m_animazione_meteo; a later InizioAnimazioneMeteo
    ''' reuses the new object instead of creating another.
    ''' </summary>
    Public Sub InizioAnimazioneVideoMeteo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            m_animazione_meteo = New GestioneAnimazioni.AnimazioneMeteo
            m_animazione_meteo.InizioAnimazioneVideo()

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Always uses the first animation style of the oroscopo animation, unlike meteo, whose style
    ''' comes from the settings.
    ''' </summary>
    Public Sub InizioAnimazioneOroscopo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            If m_animazione_oroscopo Is Nothing Then m_animazione_oroscopo = New GestioneAnimazioni.AnimazioneOroscopo
            m_animazione_oroscopo.AvviaAnimazione(GestioneAnimazioni.AnimazioneOroscopo.e_animazioni.e_animazione1)

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    Public Sub InizioAnimazioneVideoOroscopo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            m_animazione_oroscopo = New GestioneAnimazioni.AnimazioneOroscopo
            m_animazione_oroscopo.InizioAnimazioneVideo()

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a new video animation each time and plays the next entry of m_video_link, using the
    ''' same wrap-then-advance rotation as the news links.
    ''' </summary>
    Public Sub InizioAnimazioneVideoGenerico()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            m_animazione_video = New GestioneAnimazioni.AnimazioneVideo

            If m_cont_link_video > m_video_link.Length - 1 Then m_cont_link_video = 0
            Dim link As String = m_video_link(m_cont_link_video)
            m_animazione_video.AvviaAnimazione(GestioneAnimazioni.AnimazioneVideo.e_animazioni.e_animazione1, link)
            m_cont_link_video += 1

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Ends the video started by the last InizioAnimazioneVideoGenerico call; before any such call
    ''' the field is Nothing, and the resulting exception is logged.
    ''' </summary>
    Public Sub FineAnimazioneVideoGenerico()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            m_animazione_video.FineAnimazioneVideo()

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the page load to the interface that matches p_gestore.Imp.Layout: 0, 1, 2 and 4 go to
    ''' Layout1, Layout2, Layout3 and Layout5. Any other value, 3 included, loads nothing and raises
    ''' no error.
    ''' </summary>
    Public Sub AvvioCaricaPageSlide()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            Select Case p_gestore.Imp.Layout
                Case 0 : p_gestore.GestInterfacce.Layout1.CaricaPageSlide()
                Case 1 : p_gestore.GestInterfacce.Layout2.CaricaPageSlide()
                Case 2 : p_gestore.GestInterfacce.Layout3.CaricaPageSlide()
                Case 4 : p_gestore.GestInterfacce.Layout5.CaricaPageSlide()
            End Select

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Same layout mapping as AvvioCaricaPageSlide, here loading the news page.
    ''' </summary>
    Public Sub AvvioCaricaPageNews()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            Select Case p_gestore.Imp.Layout
                Case 0 : p_gestore.GestInterfacce.Layout1.CaricaPageNews()
                Case 1 : p_gestore.GestInterfacce.Layout2.CaricaPageNews()
                Case 2 : p_gestore.GestInterfacce.Layout3.CaricaPageNews()
                Case 4 : p_gestore.GestInterfacce.Layout5.CaricaPageNews()
            End Select

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Same layout mapping, loading the video page.
    ''' </summary>
    Public Sub AvvioCaricaPageVideo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            Select Case p_gestore.Imp.Layout
                Case 0 : p_gestore.GestInterfacce.Layout1.CaricaPageVideo()
                Case 1 : p_gestore.GestInterfacce.Layout2.CaricaPageVideo()
                Case 2 : p_gestore.GestInterfacce.Layout3.CaricaPageVideo()
                Case 4 : p_gestore.GestInterfacce.Layout5.CaricaPageVideo()
            End Select

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Same layout mapping, loading the meteo page.
    ''' </summary>
    Public Sub AvvioCaricaPageMeteo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            Select Case p_gestore.Imp.Layout
                Case 0 : p_gestore.GestInterfacce.Layout1.CaricaPageMeteo()
                Case 1 : p_gestore.GestInterfacce.Layout2.CaricaPageMeteo()
                Case 2 : p_gestore.GestInterfacce.Layout3.CaricaPageMeteo()
                Case 4 : p_gestore.GestInterfacce.Layout5.CaricaPageMeteo()
            End Select

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Same layout mapping, loading the oroscopo page.
    ''' </summary>
    Public Sub AvvioCaricaPageOroscopo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            Select Case p_gestore.Imp.Layout
                Case 0 : p_gestore.GestInterfacce.Layout1.CaricaPageOroscopo()
                Case 1 : p_gestore.GestInterfacce.Layout2.CaricaPageOroscopo()
                Case 2 : p_gestore.GestInterfacce.Layout3.CaricaPageOroscopo()
                Case 4 : p_gestore.GestInterfacce.Layout5.CaricaPageOroscopo()
            End Select

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

#End Region

#Region " -------------------------------------------------- PROPRIETA' PRIVATE ---------------------------------- "

    Public Sub Carica()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            Dim terminazione As Boolean = False
            Dim esiste_palinsesto As Boolean
            Dim sospensione As Boolean = False
            If p_gestore.DatiLicenza.BloccoLicenza > 0 Then sospensione = True

            If sospensione Then
                'Genero un palinsesto che contiene una slide finta
                CarDatiSospensione()
                esiste_palinsesto = True
            Else
                'Carico i palinsesti e gli schermi
                esiste_palinsesto = LeggiSlide()
            End If

            If esiste_palinsesto Then


                'Controllo se esistono delle slide
                Dim Cont_slide As Integer = m_xSch.Descendants("schermo1").Elements("palinsesti").Elements("pal").Elements("rec").Count
                ' The count reads schermo1/palinsesti/pal/rec, the same node list that
                ' CarDatiSlide indexes by position, so this count is its loop bound.
                If Cont_slide > 0 Then

                    terminazione = False

                    'Avvio il caricamento dei dati
                    CarDatiNome()                               'Nome
                    ' Each loader below catches its own errors, so a bad section is logged and the
                    ' ones after it still load.
                    CarDatiNews()                               'News
                    CarDatiRSS()                                'RSS
                    CarDatiMeteo()                              'Meteo
                    CarDatiOroscopo()                           'Oroscopo
                    CarDatiVideo()                              'Video
                    CarDatiInfo()                               'Messaggio informativo Eliminacode
                    ' The slide keys are built last, and each scheduled record is checked against
                    ' its Standby flag and date window while they are built.
                    CarDatiSlide(Cont_slide)                    'Slide

                Else

                    terminazione = True

                End If

            Else

                terminazione = True

            End If

            ' Both missing documents and an empty schedule end here, with the same message, before
            ' the program is shut down.
            If terminazione Then
                System.Windows.MessageBox.Show("Nessuna slide presente. IO Promo 3 Viewer verrà terminato.", "Slide non presenti", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
                p_gestore.Chiusura()
            End If


        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Makes sure the video files needed by the enabled sections exist locally, downloading only
    ''' the ones that are missing. A file already on disk is never downloaded again, even if the
    ''' remote copy changes. It reads flags and links that Carica fills, so it must run after
    ''' Carica.
    ''' </summary>
    Public Sub ControllaContenuti()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            'Creo un modulo per il download dei video
            Dim web As New Comunicazione.Web
            ' The Web object's progress is re-raised as this class's ev_avanza, so listeners
            ' subscribe here and not to the short-lived Web object.
            AddHandler web.ev_avanza, AddressOf RilasciaEventoAvanzamento

            'Creo la cartella dove vado a salvare i miei file video
            Dim pathlocale As String
            Dim pathremoto As String
            pathlocale = p_gestore.Percorsi.Movies
            pathremoto = "video/"
            ' CreateDirectory does nothing if the folder already exists, so this runs safely on
            ' every start.
            IO.Directory.CreateDirectory(pathlocale)

            'Controllo la presenza delle slide fisse
            If m_news Then
                ' The fixed news, meteo and oroscopo videos share one folder and the "video/"
                ' remote prefix; each file name comes from p_gestore.FileVideo.
                Dim file_nome As String = p_gestore.FileVideo.News
                Dim file_plocale As String = pathlocale & file_nome
                Dim file_premoto As String = pathremoto & file_nome
                ' Only a missing local file starts a download.
                If Not IO.File.Exists(file_plocale) Then
                    If Not m_no_interfaccia Then p_gestore.GestInterfacce.Caricamento.ScriviOperazione("Download " & file_nome)
                    web.DownloadFile(file_premoto, file_plocale, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing)
                End If
            End If
            If m_meteo Then
                Dim file_nome As String = p_gestore.FileVideo.Meteo
                Dim file_plocale As String = pathlocale & file_nome
                Dim file_premoto As String = pathremoto & file_nome
                If Not IO.File.Exists(file_plocale) Then
                    If Not m_no_interfaccia Then p_gestore.GestInterfacce.Caricamento.ScriviOperazione("Download " & file_nome)
                    web.DownloadFile(file_premoto, file_plocale, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing)
                End If
            End If
            If m_oroscopo Then
                Dim file_nome As String = p_gestore.FileVideo.Oroscopo
                Dim file_plocale As String = pathlocale & file_nome
                Dim file_premoto As String = pathremoto & file_nome
                If Not IO.File.Exists(file_plocale) Then
                    If Not m_no_interfaccia Then p_gestore.GestInterfacce.Caricamento.ScriviOperazione("Download " & file_nome)
                    web.DownloadFile(file_premoto, file_plocale, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing)
                End If
            End If

            ' The generic videos go to a separate local folder and come from a remote path that
            ' depends on the licence.
            If m_video Then

                Dim pathvideolocale As String = p_gestore.Percorsi.Video
                IO.Directory.CreateDirectory(pathvideolocale)

                'creo il path dove scaricare i video
                Dim arr_path_lic(3) As String
                ' Example: with "video/" as the remote prefix, element 3 becomes "Video/"; with PI
                ' "123" and NumeroLic "45" the format gives "licenze/12345/Video/". PI and
                ' NumeroLic are joined with no separator between them.
                arr_path_lic(0) = "licenze"
                arr_path_lic(1) = p_gestore.DatiLicenza.PI
                arr_path_lic(2) = p_gestore.DatiLicenza.NumeroLic
                arr_path_lic(3) = Mid(pathremoto, 1, 1).ToUpper & Mid(pathremoto, 2)
                Dim pathvideoremoto As String = String.Format("{0}/{1}{2}/{3}", arr_path_lic)

                ' A video section with no rec entries turns video off here, so later code does not
                ' try to rotate over an empty list.
                If m_video_link.Length > 0 Then
                    For t As Integer = 0 To m_video_link.Length - 1
                        ' Each link is a bare file name; ".wmv" is added for both the local and
                        ' the remote path.
                        Dim file_nome As String = m_video_link(t) & ".wmv"
                        Dim file_plocale As String = pathvideolocale & file_nome
                        Dim file_premoto As String = pathvideoremoto & file_nome
                        If Not IO.File.Exists(file_plocale) Then
                            If Not m_no_interfaccia Then p_gestore.GestInterfacce.Caricamento.ScriviOperazione("Download " & file_nome)
                            web.DownloadFile(file_premoto, file_plocale, BradeNor.Comunicazione.Web.e_server.e_archivioop, True, Nothing)
                        End If
                    Next
                Else
                    'Disattivo i video
                    m_video = False
                End If
            End If

            ' Clears the last "Download ..." line from the loading screen once every check is
            ' done.
            If Not m_no_interfaccia Then p_gestore.GestInterfacce.Caricamento.ScriviOperazione("")

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Turns the first max_img scheduled records into slide keys, in schedule order. Each record's
    ''' Tipo picks a section of the pal document and its Num is a position within that section. A
    ''' record is added only if it is not on standby and, when it carries SWdata="true", the current
    ''' time lies inside its date window.
    ''' </summary>
    Private Sub CarDatiSlide(ByVal max_img As Integer)

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            ' Tipo 1, 2 and 3 pick the off, ser and cmn sections of the schedule file. Any other
            ' Tipo throws for that record, which is then left out of m_sequenza.
            Dim sitipi() As String = New String() {"off", "ser", "cmn"}

            'Dichiaro e carico un Arraylist che mi andrà a contenere le singole slide complete di transizione
            m_sequenza = New ArrayList

            'Compongo le slide
            For ind_slide As Integer = 0 To max_img - 1

                ' Each record has its own Try, so one bad record is logged and skipped without
                ' stopping the loop.
                Try
                    'Leggo e archivio le variabili che mi servono
                    'guardando gli schermi e i palinsesti
                    Dim TipoSlide As Integer = CInt(m_xSch.Descendants("schermo1").Elements("palinsesti").Elements("pal").Elements("rec").ElementAt(ind_slide).@Tipo)
                    ' In the schedule, Num is a zero-based position inside the chosen pal section,
                    ' not an identifier; the identifier put in the key is the pal record's own Num
                    ' attribute.
                    Dim NumSlide As Integer = CInt(m_xSch.Descendants("schermo1").Elements("palinsesti").Elements("pal").Elements("rec").ElementAt(ind_slide).@Num)
                    ' Example: a schedule rec with Tipo="2" and Num="1" maps to sitipi(1) = "ser"
                    ' and reads the second rec under the first ser element of the first pal.
                    Dim valore_standby As String = m_xPal.Descendants("pal").ElementAt(0).Elements(LCase(sitipi(TipoSlide - 1))).ElementAt(0).Elements("rec").ElementAt(NumSlide).@Standby
                    ' A missing Standby or SWdata attribute counts as False; any other value must
                    ' convert with CBool, or the record throws and is skipped.
                    Dim cambio_standby As Boolean = If(valore_standby IsNot Nothing, CBool(valore_standby), False)
                    Dim valore_scadenza As String = m_xPal.Descendants("pal").ElementAt(0).Elements(LCase(sitipi(TipoSlide - 1))).ElementAt(0).Elements("rec").ElementAt(NumSlide).@SWdata
                    Dim cambio_scadenza_dataora As Boolean = If(valore_scadenza IsNot Nothing, CBool(valore_scadenza), False)
                    Dim mini_standby As Boolean = False


                    'Cambio le date inserite nel caso la scadenza fosse differente
                    'esempio 10.19 al posto di 10:19
                    If cambio_scadenza_dataora Then
                        Dim datainiziop As Date
                        Dim datafinep As Date
                        ' The it-IT culture fixes the day and month order, and the dot-to-colon
                        ' replace turns a time written as 10.19 into 10:19 before parsing.
                        Dim culture As New Globalization.CultureInfo("it-IT", False)
                        If m_xPal.Descendants("pal").ElementAt(0).Elements(LCase(sitipi(TipoSlide - 1))).ElementAt(0).Elements("rec").ElementAt(NumSlide).@DatIni IsNot Nothing Then
                            datainiziop = Date.Parse(m_xPal.Descendants("pal").ElementAt(0).Elements(LCase(sitipi(TipoSlide - 1))).ElementAt(0).Elements("rec").ElementAt(NumSlide).@DatIni.Replace(".", ":"), culture)
                        Else
                            datainiziop = Date.Now
                        End If
                        If m_xPal.Descendants("pal").ElementAt(0).Elements(LCase(sitipi(TipoSlide - 1))).ElementAt(0).Elements("rec").ElementAt(NumSlide).@DatFin IsNot Nothing Then
                            datafinep = Date.Parse(m_xPal.Descendants("pal").ElementAt(0).Elements(LCase(sitipi(TipoSlide - 1))).ElementAt(0).Elements("rec").ElementAt(NumSlide).@DatFin.Replace(".", ":"), culture)
                        Else
                            datafinep = Date.Now
                        End If
                        ' The window includes both ends: the slide is shown when the current time
                        ' is at or after DatIni and at or before DatFin; otherwise mini_standby
                        ' hides it.
                        If Date.Compare(Date.Now, datainiziop) >= 0 And Date.Compare(Date.Now, datafinep) <= 0 Then
                            mini_standby = False
                        Else
                            mini_standby = True
                        End If
                    End If

                    ' Records that pass are added in schedule order, so a slide listed twice in
                    ' the schedule appears twice in the sequence.
                    If cambio_standby = False And mini_standby = False Then

                        Dim Temposlide As Integer = CInt(m_xPal.Descendants("pal").ElementAt(0).Elements(LCase(sitipi(TipoSlide - 1))).ElementAt(0).Elements("rec").ElementAt(NumSlide).@Tempo)
                        Dim Nome As String = m_xPal.Descendants("pal").ElementAt(0).Elements(LCase(sitipi(TipoSlide - 1))).ElementAt(0).Elements("rec").ElementAt(NumSlide).@Num
                        ' Example: Tipo 2, a pal rec with Num="7" and Tempo="15" give the key
                        ' "2_7_15". Tempo must convert with CInt, or the record is skipped.
                        Dim chiave As String = String.Format("{0}_{1}_{2}", New String() {CStr(TipoSlide), Nome, CStr(Temposlide)})
                        m_sequenza.Add(chiave)

                    End If
                Catch ex As Exception
                    ' A bad record is logged and passed over, and the later slides still enter.
                    Dim errore As New Errori
                    errore.RegistraErrore(ex.ToString, nome_modulo)
                End Try

            Next


        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    Private Sub CarDatiNome()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            ' The intestazione attribute of esterni becomes the name shown; if it is missing the
            ' name is Nothing.
            m_nomefarmacia = m_xSch.Descendants("schermo1").Elements("esterni").@intestazione

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    Private Sub CarDatiRSS()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            ' A missing att means enabled: it becomes 1. Otherwise Val keeps the leading number,
            ' so "1" enables and "0" or any text not starting with 1 disables. Unlike news, meteo
            ' and oroscopo, RSS ignores Imp.NoEsterni.
            Dim att As String = m_xSch.Descendants("schermo1").Elements("esterni").Elements("rss").@att
            If att Is Nothing Then att = 1 Else att = Val(att)
            If att = 1 Then m_rss = True Else m_rss = False

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    Private Sub CarDatiNews()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            Dim value As String = m_xSch.Descendants("schermo1").Elements("esterni").Elements("news").@att
            If value Is Nothing Then value = 1 Else value = Val(value)
            ' Imp.NoEsterni = 1 turns news off whatever the document says; the same override
            ' appears for meteo and oroscopo but not for video or RSS.
            If p_gestore.Imp.NoEsterni = 1 Then
                m_news = False
            ElseIf value = 1 Then
                m_news = True
            Else
                m_news = False
            End If

            value = Nothing
            value = m_xSch.Descendants("schermo1").Elements("esterni").Elements("news").@freq
            ' Missing attributes fall back to 12 for freq and 30 for temp.
            If value Is Nothing Then m_news_freq = 12 Else m_news_freq = Val(value)

            value = Nothing
            value = m_xSch.Descendants("schermo1").Elements("esterni").Elements("news").@temp
            If value Is Nothing Then m_news_tempo = 30 Else m_news_tempo = Val(value)

            ' With no rec children this is -1, and ReDim to -1 gives an empty array, not Nothing,
            ' so Length reads 0 later.
            Dim max_rec As Integer = m_xSch.Descendants("schermo1").Elements("esterni").Elements("news").Elements("rec").Count - 1
            ReDim m_news_link(max_rec)
            For ind As Integer = 0 To max_rec
                ' Each link is the text content of its rec element, stored in document order,
                ' which is the order the news rotation follows.
                m_news_link(ind) = m_xSch.Descendants("schermo1").Elements("esterni").Elements("news").Elements("rec").ElementAt(ind).Value
            Next

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    Private Sub CarDatiMeteo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            ' Same att rule as news: missing means enabled, and NoEsterni = 1 forces it off.
            Dim att As String = m_xSch.Descendants("schermo1").Elements("esterni").Elements("meteo").@att
            If att Is Nothing Then att = 1 Else att = Val(att)
            If p_gestore.Imp.NoEsterni = 1 Then
                m_meteo = False
            ElseIf att = 1 Then
                m_meteo = True
            Else
                m_meteo = False
            End If

            att = Nothing
            att = m_xSch.Descendants("schermo1").Elements("esterni").Elements("meteo").@freq
            ' Default meteo freq is 20 when the attribute is missing.
            If att Is Nothing Then m_meteo_freq = 20 Else m_meteo_freq = Val(att)

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    Private Sub CarDatiOroscopo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            ' The element name here is "orosc"; missing att and freq give enabled and 20.
            Dim att As String = m_xSch.Descendants("schermo1").Elements("esterni").Elements("orosc").@att
            If att Is Nothing Then att = 1 Else att = Val(att)
            If p_gestore.Imp.NoEsterni = 1 Then
                m_oroscopo = False
            ElseIf att = 1 Then
                m_oroscopo = True
            Else
                m_oroscopo = False
            End If

            att = Nothing
            att = m_xSch.Descendants("schermo1").Elements("esterni").Elements("orosc").@freq
            If att Is Nothing Then m_oroscopo_freq = 20 Else m_oroscopo_freq = Val(att)

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    Private Sub CarDatiVideo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            ' Video follows the same att rule but has no NoEsterni override; ControllaContenuti
            ' can still switch it off when the rec list is empty.
            Dim value As String = m_xSch.Descendants("schermo1").Elements("esterni").Elements("video").@att
            If value Is Nothing Then value = 1 Else value = Val(value)
            If value = 1 Then m_video = True Else m_video = False

            value = Nothing
            value = m_xSch.Descendants("schermo1").Elements("esterni").Elements("video").@freq
            If value Is Nothing Then m_video_freq = 20 Else m_video_freq = Val(value)

            ' Builds m_video_link the same way as the news links; an empty section gives a
            ' zero-length array.
            Dim max_rec As Integer = m_xSch.Descendants("schermo1").Elements("esterni").Elements("video").Elements("rec").Count - 1
            ReDim m_video_link(max_rec)
            For ind As Integer = 0 To max_rec
                m_video_link(ind) = m_xSch.Descendants("schermo1").Elements("esterni").Elements("video").Elements("rec").ElementAt(ind).Value
            Next

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the info message list from the messaggi records, or with a single built-in message
    ''' when there are none, then reads the sound settings. Each call replaces both objects with new
    ''' ones.
    ''' </summary>
    Private Sub CarDatiInfo()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo


        Try

            'Carico i dati per la presentazione degli eventi
            m_info = New GestioneDati.ListInfo
            ' Each rec gives an image from its img attribute and a text from its element value; a
            ' missing img is passed on as Nothing.
            If m_xSch.Descendants("schermo1").Elements("messaggi").Elements("rec").Count > 0 Then
                For t1 As Integer = 0 To m_xSch.Descendants("schermo1").Elements("messaggi").Elements("rec").Count - 1
                    Dim img As String = m_xSch.Descendants("schermo1").Elements("messaggi").Elements("rec").ElementAtOrDefault(t1).@img
                    Dim msg As String = m_xSch.Descendants("schermo1").Elements("messaggi").Elements("rec").ElementAtOrDefault(t1).Value
                    m_info.Add(img, msg)
                Next
            Else
                'Se non ci sono elementi attivo
                Dim img As String = "pack://application:,,,/immagini/logoiopromo.png"
                ' With no messages, this built-in image and text are used and IoPromo is set to
                ' mark the list as the default one.
                Dim msg As String = "IO Promo 3 - La comunicazione nelle tue mani"
                m_info.Add(img, msg)
                m_info.IoPromo = True
            End If

            'Carico la lista dei suoni disponibili per l'uso
            'già presenti nel computer
            m_suoni = New GestioneDati.Suoni
            ' A tipo that does not fit in a Byte throws here, after m_info is complete, so only
            ' the sound settings are affected.
            m_suoni.Tipo = CByte(m_xSch.Descendants("schermo1").Elements("eliminacode").@tipo)
            ' Values above 2 fall back to 0, so Tipo always ends in the range 0 to 2 when the
            ' conversion succeeds.
            If m_suoni.Tipo > 2 Then m_suoni.Tipo = 0
            m_suoni.Suono = m_xSch.Descendants("schermo1").Elements("eliminacode").@suono


        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    Private Sub CarDatiSospensione()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            Dim xpal As New XDocument( _
                      <pal DaSync=<%= DateTime.Now %>>
                          <off></off>
                          <ser></ser>
                          <cmn>
                              <rec Tipo="3" Num="sos" Tempo="60" SWdata="false" Standby="false" DaUni=<%= DateTime.Now %>/>
                          </cmn>
                      </pal>)



            ' The schedule has one rec with Tipo 3 and Num 0, which points at that single cmn rec,
            ' so the sequence becomes the one key "3_sos_60". Every esterni section has att="0",
            ' and no messaggi or video rec exist, so news, meteo, oroscopo, RSS and video are off
            ' and the default info message is used.
            Dim xsch As New XDocument( _
                    <schermo1>
                        <palinsesti>
                            <pal>
                                <rec Tipo="3" Num="0"/>
                            </pal>
                        </palinsesti>
                        <esterni intestazione="Farmacia">
                            <news att="0" freq="10" temp="30"></news>
                            <orosc att="0" freq="16"/>
                            <rss att="0"/>
                            <meteo att="0" freq="12"/>
                            <video att="0" freq="0"/>
                        </esterni>
                    </schermo1>)

            ' Both documents are assigned only after both are built, so a failure leaves the
            ' earlier documents in place.
            m_xPal = xpal
            m_xSch = xsch

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Handler for Web.ev_avanza; it passes max and value through unchanged.
    ''' </summary>
    Private Sub RilasciaEventoAvanzamento(ByVal max As Long, ByVal value As Long)

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try
            RaiseEvent ev_avanza(max, value)

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try


    End Sub

    ''' <summary>
    ''' Releases the sequence and both documents and disposes the slide animation, the info list and
    ''' the sound list. m_info and m_suoni keep their references after disposal.
    ''' </summary>
    Public Sub Dispose()

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            ' The list is cleared before the reference is dropped, so an array taken from it
            ' earlier is not affected, but any other holder of the list sees it empty.
            If Not m_sequenza Is Nothing Then m_sequenza.Clear()
            m_sequenza = Nothing
            m_xPal = Nothing
            m_xSch = Nothing

            If Not m_animazione Is Nothing Then m_animazione.Dispose()
            m_animazione = Nothing
            If Not m_info Is Nothing Then m_info.Dispose()
            If Not m_suoni Is Nothing Then m_suoni.Dispose()

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the pal and schermo1 files from the System folder and returns True only when both
    ''' documents are present. A file that exists but does not parse throws, and the method returns
    ''' False after logging.
    ''' </summary>
    Private Function LeggiSlide() As Boolean

        Dim nome_metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_modulo As String = m_nomeclasse & "." & nome_metodo

        Try

            Dim esito As Boolean = False

            ' Each file is loaded only if it exists; a missing file leaves that field as it was.
            Dim percorso_pal As String = p_gestore.Percorsi.System & p_gestore.FileArchivi.Pal
            If IO.File.Exists(percorso_pal) Then
                m_xPal = XDocument.Load(percorso_pal)
            End If

            'Carica gli schermi
            Dim percorso_sch As String = p_gestore.Percorsi.System & p_gestore.FileArchivi.Sch
            If IO.File.Exists(percorso_sch) Then
                m_xSch = XDocument.Load(percorso_sch)
            End If
            ' Both documents must be non-null; with only one of them Carica treats the slides as
            ' absent.
            If m_xPal IsNot Nothing And m_xSch IsNot Nothing Then esito = True

            Return esito

        Catch ex As Exception
            Dim errore As New Errori
            errore.RegistraErrore(ex.ToString, nome_modulo)
            Return False
        End Try

    End Function

#End Region

End Class

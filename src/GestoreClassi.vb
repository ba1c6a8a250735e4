' Drives program startup: it creates the shared settings and data holders, shows a loading page,
' runs a fixed sequence of initialization steps, then builds the page picked by the layout setting
' and starts the slide, feed, info and queue-number components. Avvio must run first, because it
' fills the fields that AvvioParziale, SecondaFase and AvvioPrincipale read, and it defers
' SecondaFase with a 500 ms dispatcher timer so the loading page can draw before the work starts.
' AvvioParziale repeats the loading and start sequence as a refresh, and m_aggiornamento tells
' AvvioPrincipale to keep the pages and queue objects it already made. The host window follows
' along through the events, and Chiusura and the restart timer both end in Dispose and then
' terminate the process.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class GestoreClassi
    '  classe usata per gestire il caricamento delle varie classi all'avvio del programma

#Region "Variabili"
    'n del file
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    'dichiarazione delle classi
    Private m_iniz As Inizializza

    'timer che fa attendere per tot secondi la prima vaolta che deve creare l'interfaccia
    Private delay As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Created by CreaTimer only when Imp.VaRiavvia is above zero; its tick calls Riavvio, which
    ''' disposes everything and restarts the application.
    ''' </summary>
    Private m_riavvio As System.Windows.Threading.DispatcherTimer

    'dichiarazione delgegate
    Public Event ev_CambiaInterfaccia(ByVal sender As Page)
    ''' <summary>
    ''' Events declared without an access keyword are Public in VB. SecondaFase raises this one with
    ''' the value 1, and only when Imp.NonAdatta is 1; EventoFinestraPrimoPiano raises
    ''' ev_PrimoPiano.
    ''' </summary>
    Event ev_AdattamentoFinestra(ByVal sender As Byte)
    Event ev_PrimoPiano()
    ''' <summary>
    ''' Raised by SecondaFase with (0, 0, False) for PosizioneFinestra 1, or with the primary screen
    ''' width plus one, 0 and True for PosizioneFinestra 2; AvvioPrincipale raises ev_Dimensione
    ''' with 768 by 1024 for layouts 3 and 4.
    ''' </summary>
    Public Event ev_Posizione(x As Double, y As Double, _secondo_monitor As Boolean)
    Public Event ev_Dimensione(w As Double, h As Double)

    'dichiarazione per il cara,ericamento
    Private WithEvents bgworker As BackgroundWorker

    ''' <summary>
    ''' False after the first start, which SecondaFase sets, and True once SecondaFaseAggiornamento
    ''' has run. AvvioPrincipale reads it to skip making pages, reading numbers and starting queue
    ''' objects that already exist. Nothing here sets it back to False.
    ''' </summary>
    Private m_aggiornamento As Boolean

    ''' <summary>
    ''' Fixed-data holders built in the first block of CreaInstanze; if any of them fails there, the
    ''' user is shown a message and Chiusura ends the program.
    ''' </summary>
    Private m_domini As BradeNor.GestioneDati.Fissi.Domini
    Private m_percorsi As BradeNor.GestioneDati.Fissi.Percorsi
    Private m_filearchivi As BradeNor.GestioneDati.Fissi.FileArchivi
    Private m_credcrypt As BradeNor.GestioneDati.Fissi.CredenzialiCriptate
    Private m_comp As BradeNor.GestioneDati.Fissi.Componenti
    Private m_filevideo As BradeNor.GestioneDati.Fissi.FileVideo
    Private m_fileexe As BradeNor.GestioneDati.Fissi.FileExe
    Private m_linkesterni As BradeNor.GestioneDati.Fissi.LinkEsterni
    Private m_tab_meteo As BradeNor.GestioneDati.Fissi.TabelleMeteo
    Private m_tab_oroscopo As BradeNor.GestioneDati.Fissi.TabelleOroscopo
    ''' <summary>
    ''' Built in the second block of CreaInstanze, where a failure is only logged; Imp supplies
    ''' Layout, PosizioneFinestra, NonAdatta, VaRiavvia and Eliminacode, which steer every later
    ''' step.
    ''' </summary>
    Private m_dlic As BradeNor.GestioneDati.DatiLicenza
    Private m_imp As BradeNor.GestioneDati.Imp
    Private m_cred As BradeNor.GestioneDati.ArchivioCredenziali
    Private m_glo As BradeNor.GestioneDati.Globali
    Private m_g_slide As GestioneSlide
    Private m_g_rss As BradeNor.GestoreContenutiEsterni.RSS
    Private m_g_info As BradeNor.GestoreContenutiEsterni.Info
    Private m_g_interfacce As GestoreInterfacce
    ''' <summary>
    ''' Each run of AvvioPrincipale creates at most one of these three, picked by the layout and the
    ''' Eliminacode setting, so Dispose checks each of them for Nothing.
    ''' </summary>
    Private m_eliminacode As Eliminacode
    Private m_eliminacode2 As Eliminacode2
    Private m_eliminacode3 As Eliminacode3
    ''' <summary>
    ''' Created on each run of AvvioPrincipale in which the feed is on, with a 30-minute interval;
    ''' SecondaFaseAggiornamento stops the previous one before a refresh.
    ''' </summary>
    Private m_timer_rss As System.Windows.Threading.DispatcherTimer
#End Region

#Region "PROPRIETA"""
    ''' <summary>
    ''' The properties are plain pass-throughs to the fields. A setter swaps the reference without
    ''' disposing the object it replaces.
    ''' </summary>
    Public Property Domini() As BradeNor.GestioneDati.Fissi.Domini
        Get
            Return m_domini
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Fissi.Domini)
            m_domini = value
        End Set
    End Property

    Public Property Percorsi() As BradeNor.GestioneDati.Fissi.Percorsi
        Get
            Return m_percorsi
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Fissi.Percorsi)
            m_percorsi = value
        End Set
    End Property
    Public Property FileArchivi() As BradeNor.GestioneDati.Fissi.FileArchivi
        Get
            Return m_filearchivi
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Fissi.FileArchivi)
            m_filearchivi = value
        End Set
    End Property
    Public Property FileVideo() As BradeNor.GestioneDati.Fissi.FileVideo
        Get
            Return m_filevideo
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Fissi.FileVideo)
            m_filevideo = value
        End Set
    End Property
    Public Property FileExe() As BradeNor.GestioneDati.Fissi.FileExe
        Get
            Return m_fileexe
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Fissi.FileExe)
            m_fileexe = value
        End Set
    End Property
    Public Property DatiLicenza() As BradeNor.GestioneDati.DatiLicenza
        Get
            Return m_dlic
        End Get
        Set(ByVal value As BradeNor.GestioneDati.DatiLicenza)
            m_dlic = value
        End Set
    End Property


    Public Property Componenti As BradeNor.GestioneDati.Fissi.Componenti
        Get
            Return m_comp
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Fissi.Componenti)
            m_comp = value
        End Set
    End Property

    Public Property Arch_Credenziali As BradeNor.GestioneDati.ArchivioCredenziali
        Get
            Return m_cred
        End Get
        Set(ByVal value As BradeNor.GestioneDati.ArchivioCredenziali)
            m_cred = value
        End Set
    End Property
    Public Property Imp() As BradeNor.GestioneDati.Imp
        Get
            Return m_imp
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Imp)
            m_imp = value
        End Set
    End Property
    Public Property Globali() As BradeNor.GestioneDati.Globali
        Get
            Return m_glo
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Globali)
            m_glo = value
        End Set
    End Property

    Public Property GestioneSlide() As GestioneSlide
        Get
            Return m_g_slide
        End Get
        Set(ByVal value As GestioneSlide)
            m_g_slide = value
        End Set
    End Property

    Public Property GestInterfacce() As GestoreInterfacce
        Get
            Return m_g_interfacce
        End Get
        Set(ByVal value As GestoreInterfacce)
            m_g_interfacce = value
        End Set
    End Property

    Public Property LinkEsterni() As BradeNor.GestioneDati.Fissi.LinkEsterni
        Get
            Return m_linkesterni
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Fissi.LinkEsterni)
            m_linkesterni = value
        End Set
    End Property

    Public Property TabelleMeteo() As BradeNor.GestioneDati.Fissi.TabelleMeteo
        Get
            Return m_tab_meteo
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Fissi.TabelleMeteo)
            m_tab_meteo = value
        End Set
    End Property

    Public Property TabelleOroscopo() As BradeNor.GestioneDati.Fissi.TabelleOroscopo
        Get
            Return m_tab_oroscopo
        End Get
        Set(ByVal value As BradeNor.GestioneDati.Fissi.TabelleOroscopo)
            m_tab_oroscopo = value
        End Set
    End Property

    ''' <summary>
    ''' Only the first queue type is exposed here; Eliminacode2 and Eliminacode3 are reachable only
    ''' inside the class.
    ''' </summary>
    Public Property Eliminacode() As Eliminacode
        Get
            Return m_eliminacode
        End Get
        Set(ByVal value As Eliminacode)
            m_eliminacode = value
        End Set
    End Property

#End Region

#Region "BACKGROUND WORK"

    ''' <summary>
    ''' Runs on the worker thread for refreshes of layouts 1 and 2. Passing True skips every
    ''' loading-page update and DoEvents call inside Inizializzazione. Since bgworker is WithEvents,
    ''' assigning a new BackgroundWorker to it rewires this Handles clause automatically, while
    ''' RunWorkerCompleted is added by hand.
    ''' </summary>
    Private Sub bgworker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles bgworker.DoWork
        Inizializzazione(True)
    End Sub

#End Region

#Region "GESTIONE CLASSI"

#Region "AVVIO"

    ''' <summary>
    ''' The order matters. CreaInstanze must come before CreaTimer, which reads m_imp, and before
    ''' DecriptaCredenziali, which reads m_cred, m_domini and m_credcrypt;
    ''' CaricaInterfacciaCaricamento needs m_g_interfacce. Any exception stops the remaining steps
    ''' and is logged.
    ''' </summary>
    Public Sub Avvio()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try

            CreaInstanze()

            CreaTimer()

            DecriptaCredenziali()

            CaricaInterfacciaCaricamento()

            ' SecondaFase runs on the dispatcher after Avvio returns, so the loading page is shown
            ' before the long steps block the thread. SecondaFase stops the timer first, so it
            ' fires only once.
            delay = New System.Windows.Threading.DispatcherTimer()
            delay.Interval = New System.TimeSpan(0, 0, 0, 0, 500)
            AddHandler delay.Tick, AddressOf SecondaFase
            delay.Start()

        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)

        End Try
    End Sub
    ''' <summary>
    ''' Refresh entry. Layout 0 shows the loading page again and defers SecondaFaseAggiornamento by
    ''' 500 ms. Layouts 1 and 2 call it at once, and it then runs the loading steps on a worker.
    ''' Other layout values match no case, so nothing is done for them.
    ''' </summary>
    Public Sub AvvioParziale()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            Select Case m_imp.Layout
                Case 0
                    CaricaInterfacciaCaricamento()

                    delay = New System.Windows.Threading.DispatcherTimer()
                    delay.Interval = New System.TimeSpan(0, 0, 0, 0, 500)
                    AddHandler delay.Tick, AddressOf SecondaFaseAggiornamento
                    delay.Start()

                Case 1
                    SecondaFaseAggiornamento()
                Case 2
                    SecondaFaseAggiornamento()
            End Select
        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try

    End Sub

    ''' <summary>
    ''' First-start continuation, raised by the delay tick. VB relaxed delegate conversion lets this
    ''' parameterless Sub handle Tick. It sets the screen and window, runs the loading steps on the
    ''' UI thread with progress shown, then builds the layout.
    ''' </summary>
    Private Sub SecondaFase()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try

            delay.Stop()

            ' PosizioneFinestra 2 means the second screen, both for the resolution change and for
            ' where the window is placed.
            Dim secondo_schermo As Boolean = False
            If m_imp.PosizioneFinestra = 2 Then
                secondo_schermo = True
            End If
            ' The resolution is archived before CambiaRisoluzione changes it; TornaRisoluzione
            ' later restores the size from Globali.LarghezzaPartenza and AltezzaPartenza.
            m_iniz.ArchiviaRisoluzione()
            m_iniz.CambiaRisoluzione(secondo_schermo)

            If m_imp.PosizioneFinestra = 1 Then
                RaiseEvent ev_Posizione(0, 0, False)
            ElseIf m_imp.PosizioneFinestra = 2 Then
                ' X is the primary width plus one, so on a 1920-pixel primary screen the window
                ' goes to x 1921, y 0, just past the primary screen's right edge.
                RaiseEvent ev_Posizione(SystemParameters.PrimaryScreenWidth + 1, 0, True)
            End If

            If m_imp.NonAdatta = 1 Then
                RaiseEvent ev_AdattamentoFinestra(1)
            End If

            Select Case m_imp.PosizioneFinestra
                Case 1

                Case 2
            End Select

            ' Inizializzazione catches its own errors and returns normally, so AvvioPrincipale
            ' runs even if a loading step failed. Nothing is passed as both arguments because
            ' AvvioPrincipale also serves as the RunWorkerCompleted handler.
            Inizializzazione(False)

            m_aggiornamento = False

            AvvioPrincipale(Nothing, Nothing)
        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try
    End Sub
    ''' <summary>
    ''' Refresh path. m_aggiornamento is set True before AvvioPrincipale runs, so for layouts 1, 2
    ''' and 4 the existing page and queue objects are kept, the feed and info readers released
    ''' here are made anew, and slide content is rebuilt. Layout 0 runs the loading sequence on the
    ''' UI thread, while layouts 1 and 2 run it on a worker so the current page stays on screen.
    ''' </summary>
    Private Sub SecondaFaseAggiornamento()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            If delay IsNot Nothing Then
                delay.Stop()
            End If

            If m_g_rss IsNot Nothing Then
                m_g_rss.Dispose()
            End If
            m_g_rss = Nothing
            ' Its refresh timer goes with it; AvvioPrincipale starts a new one for the new reader.
            If m_timer_rss IsNot Nothing Then m_timer_rss.Stop()

            ' The old slide manager is disposed and the slide pages of Layout2 and Layout3 are
            ' blocked before a new GestioneSlide replaces it below.
            If Not m_g_slide Is Nothing Then
                m_g_slide.Dispose()
                If Not m_g_interfacce.Layout2 Is Nothing Then
                    m_g_interfacce.Layout2.BloccaPageSlide()
                End If
                If Not m_g_interfacce.Layout3 Is Nothing Then
                    m_g_interfacce.Layout3.BloccaPageSlide()
                End If
            End If

            If m_g_info IsNot Nothing Then
                m_g_info.Dispose()
            End If
            m_g_info = Nothing


            m_aggiornamento = True

            m_g_slide = New GestioneSlide

            ' Layout 0 reloads on the UI thread, where Inizializzazione(False) updates the loading
            ' page. Layouts 1 and 2 use a fresh worker whose completion calls AvvioPrincipale.
            ' Other layouts get the new slide manager but no restart.
            Select Case m_imp.Layout
                Case 0
                    Inizializzazione(False)
                    AvvioPrincipale(Nothing, Nothing)
                Case 1


                    ' The completion handler is removed before the old worker is disposed, so it
                    ' cannot call AvvioPrincipale a second time. A worker started from the
                    ' dispatcher raises RunWorkerCompleted back on that thread, where
                    ' AvvioPrincipale can touch the pages.
                    If bgworker IsNot Nothing Then
                        RemoveHandler bgworker.RunWorkerCompleted, AddressOf AvvioPrincipale
                        bgworker.Dispose()
                    End If

                    bgworker = New BackgroundWorker
                    AddHandler bgworker.RunWorkerCompleted, AddressOf AvvioPrincipale
                    bgworker.RunWorkerAsync()
                Case 2
                    If bgworker IsNot Nothing Then
                        RemoveHandler bgworker.RunWorkerCompleted, AddressOf AvvioPrincipale
                        bgworker.Dispose()
                    End If

                    bgworker = New BackgroundWorker
                    AddHandler bgworker.RunWorkerCompleted, AddressOf AvvioPrincipale
                    bgworker.RunWorkerAsync()
            End Select


        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try
    End Sub

#End Region

#Region "CARICAMENTO GRAFICA"

    ''' <summary>
    ''' Switches the host to the loading page and empties its list and operation text, so
    ''' Inizializzazione starts from a blank phase list and bar.
    ''' </summary>
    Private Sub CaricaInterfacciaCaricamento()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            CambiaInterfaccia(GestoreInterfacce.e_interfaccia.e_caricamento)
            m_g_interfacce.Caricamento.Clear()
            m_g_interfacce.Caricamento.ScriviOperazione("")

        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try
    End Sub

    ''' <summary>
    ''' Runs eight fixed steps with n_fasi set to 9. When _no_layout is False, each step is
    ''' announced with AggiungiFase, window messages are pumped so the page can repaint, and
    ''' AvanzaBarra(9, i_fase) is called; after the licence step, for example, the bar gets (9, 3).
    ''' The closing line sets (9, 9). An exception skips the remaining steps and is only logged.
    ''' </summary>
    Private Sub Inizializzazione(ByVal _no_layout As Boolean)
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            Dim n_fasi As Integer = 9
            Dim i_fase As Integer = 0

            ' Inizializza receives the same flag before any step runs, so the steps know whether a
            ' loading page is present.
            m_iniz.NoInterfaccia = _no_layout

            If Not _no_layout Then
                m_g_interfacce.Caricamento.AggiungiFase("Controllo cartelle...")
                ' Application.DoEvents from Windows Forms pumps pending window messages between
                ' the blocking steps; it runs only on the UI-thread path.
                System.Windows.Forms.Application.DoEvents()
            End If

            'controllo cartelle
            m_iniz.CreaCartelle()
            If Not _no_layout Then
                i_fase = i_fase + 1
                m_g_interfacce.Caricamento.AvanzaBarra(n_fasi, i_fase)
            End If


            If Not _no_layout Then
                m_g_interfacce.Caricamento.AggiungiFase("Controllo componenti...")
                System.Windows.Forms.Application.DoEvents()
            End If

            'controllo componenti
            m_iniz.ControlloComponenti()
            If Not _no_layout Then
                i_fase = i_fase + 1
                m_g_interfacce.Caricamento.AvanzaBarra(n_fasi, i_fase)
            End If


            If Not _no_layout Then
                m_g_interfacce.Caricamento.AggiungiFase("Lettura licenza...")
                System.Windows.Forms.Application.DoEvents()
            End If

            'lettura licenza
            m_iniz.LeggiLicenza()
            If Not _no_layout Then
                i_fase = i_fase + 1
                m_g_interfacce.Caricamento.AvanzaBarra(n_fasi, i_fase)
            End If


            If Not _no_layout Then
                m_g_interfacce.Caricamento.AggiungiFase("Controllo aggiornamento...")
                System.Windows.Forms.Application.DoEvents()
            End If

            'controllo aggiornamento
            m_iniz.ControllaAggiornamento()
            If Not _no_layout Then
                i_fase = i_fase + 1
                m_g_interfacce.Caricamento.AvanzaBarra(n_fasi, i_fase)
            End If


            If Not _no_layout Then
                m_g_interfacce.Caricamento.AggiungiFase("Controllo sincronizzazione...")
                System.Windows.Forms.Application.DoEvents()
            End If

            'controllo sincronizzazione
            m_iniz.ControlloSincronizzazione(True)
            If Not _no_layout Then
                i_fase = i_fase + 1
                m_g_interfacce.Caricamento.AvanzaBarra(n_fasi, i_fase)
            End If


            If Not _no_layout Then
                m_g_interfacce.Caricamento.AggiungiFase("Caricamento contenuti...")
                System.Windows.Forms.Application.DoEvents()
            End If

            'caricamento contenuti
            m_iniz.CaricaContenuti()
            If Not _no_layout Then
                i_fase = i_fase + 1
                m_g_interfacce.Caricamento.AvanzaBarra(n_fasi, i_fase)
            End If

            If Not _no_layout Then
                m_g_interfacce.Caricamento.AggiungiFase("Caricamento info...")
                System.Windows.Forms.Application.DoEvents()
            End If


            'download archivi informazioni
            m_iniz.DownloadInfo()
            If Not _no_layout Then
                i_fase = i_fase + 1
                m_g_interfacce.Caricamento.AvanzaBarra(n_fasi, i_fase)
            End If

            If Not _no_layout Then
                m_g_interfacce.Caricamento.AggiungiFase("Download audio...")
                System.Windows.Forms.Application.DoEvents()
            End If

            'download archivio audio
            m_iniz.DownloadAudio()
            If Not _no_layout Then
                i_fase = i_fase + 1
                m_g_interfacce.Caricamento.AvanzaBarra(n_fasi, i_fase)
            End If


            If Not _no_layout Then
                m_g_interfacce.Caricamento.AggiungiFase("Caricamento terminato")
                ' After the eight steps i_fase is 8, so the bar is filled to n_fasi directly for
                ' the final phase.
                m_g_interfacce.Caricamento.AvanzaBarra(n_fasi, n_fasi)
                System.Windows.Forms.Application.DoEvents()
            End If

        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' The signature matches RunWorkerCompleted so the method can be the worker's completion
    ''' handler; direct callers pass Nothing, and the arguments are never read. Layouts 0 to 4 map
    ''' to pages e_layout1 to e_layout5. On a refresh, layouts 1, 2 and 4 keep their page, while
    ''' layouts 0 and 3 always rebuild.
    ''' </summary>
    Private Sub AvvioPrincipale(ByVal _sender As Object, ByVal _e As RunWorkerCompletedEventArgs)
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn
        Try
            Select Case m_imp.Layout
                Case 0
                    CambiaInterfaccia(GestoreInterfacce.e_interfaccia.e_layout1)
                Case 1
                    If Not m_aggiornamento Then
                        CambiaInterfaccia(GestoreInterfacce.e_interfaccia.e_layout2)
                    End If

                Case 2
                    If Not m_aggiornamento Then
                        CambiaInterfaccia(GestoreInterfacce.e_interfaccia.e_layout3)
                    End If

                Case 3
                    CambiaInterfaccia(GestoreInterfacce.e_interfaccia.e_layout4)
                    ' Layouts 3 and 4 ask the host for a fixed 768 by 1024 size right after their
                    ' page is set.
                    RaiseEvent ev_Dimensione(768, 1024)

                Case 4
                    If Not m_aggiornamento Then
                        CambiaInterfaccia(GestoreInterfacce.e_interfaccia.e_layout5)
                        RaiseEvent ev_Dimensione(768, 1024)
                    End If

            End Select

            ' The feed is on when the slide manager reports RSS, unless Globali.SwCache is set;
            ' for example, RSS True with SwCache True gives rss False.
            Dim rss As Boolean = Generale.p_gestore.m_g_slide.RSS
            If m_glo.SwCache Then
                rss = False
            End If

            ' Proportions are set once per new page with the feed decision; refreshes of layouts
            ' 1, 2 and 4 keep the proportions set at the first start.
            Select Case m_imp.Layout
                Case 0
                    m_g_interfacce.Layout1.ImpostaProporzioni(rss)
                Case 1
                    If Not m_aggiornamento Then
                        m_g_interfacce.Layout2.ImpostaProporzioni(rss)
                    End If

                Case 2
                    If Not m_aggiornamento Then
                        m_g_interfacce.Layout3.ImpostaProporzioni(rss)
                    End If

                Case 3
                    m_g_interfacce.Layout4.ImpostaProporzioni(rss)
                Case 4
                    If Not m_aggiornamento Then
                        m_g_interfacce.Layout5.ImpostaProporzioni(rss)
                    End If

            End Select

            'avvio lo slide
            Generale.p_gestore.GestioneSlide.AvvioCaricaPageSlide()

            ' Layout 2 loads its feed page even when rss is False. The reader is made only if none
            ' exists, which after a refresh is always the case, because SecondaFaseAggiornamento
            ' released it; it is started further down only when rss is True.
            If rss Or m_imp.Layout = 2 Then

                Select Case m_imp.Layout
                    Case 0
                        m_g_interfacce.Layout1.CaricaPageRSS()
                    Case 1
                        m_g_interfacce.Layout2.CaricaPageRSS()
                    Case 2
                        m_g_interfacce.Layout3.CaricaPageRss()
                    Case 3
                        m_g_interfacce.Layout4.CaricaPageRss()
                    Case 4
                        m_g_interfacce.Layout5.CaricaPageRss()
                End Select
                If m_g_rss Is Nothing Then
                    'carico le notizie
                    m_g_rss = New GestoreContenutiEsterni.RSS
                End If

            End If

            ' Layout 1 reloads its info page and restarts the info animation on every run, making
            ' a new info reader when the old one was released. The saved number is read only on
            ' the first start, and so is the queue object: Eliminacode 0 uses network numbering
            ' and Eliminacode 2 uses file numbering. Any other value starts no queue.
            Select Case m_imp.Layout
                Case 0
                    m_g_interfacce.Layout1.AdattaDimensione()
                Case 1
                    m_g_interfacce.Layout2.CaricaPageInfo()
                    If m_g_info Is Nothing Then
                        m_g_info = New GestoreContenutiEsterni.Info
                    End If
                    m_g_interfacce.Layout2.AdattaDimensione()

                    If Not m_aggiornamento Then
                        m_g_interfacce.Layout2.LeggiNumero()
                    End If
                    If m_imp.Eliminacode = 0 And Not m_aggiornamento Then
                        m_eliminacode = New Eliminacode
                        AddHandler m_eliminacode.ev_avanza, AddressOf m_g_interfacce.Layout2.AvanzaNumeroRete
                        m_eliminacode.Avvia()
                    End If
                    If m_imp.Eliminacode = 2 And Not m_aggiornamento Then
                        m_eliminacode2 = New Eliminacode2
                        AddHandler m_eliminacode2.ev_avanza, AddressOf m_g_interfacce.Layout2.AvanzaNumeroFile
                        m_eliminacode2.Avvia()
                    End If
                    m_g_info.InizioAnimazioneInfo()

                Case 2
                    ' Layouts 2 and 3 ignore the Eliminacode setting and always use Eliminacode3
                    ' with AvanzaNumeroRete; a refresh keeps the one made at the first start.
                    If Not m_aggiornamento Then
                        m_eliminacode3 = New Eliminacode3
                        AddHandler m_eliminacode3.ev_avanza, AddressOf m_g_interfacce.Layout3.AvanzaNumeroRete
                        m_eliminacode3.Avvia()
                    End If
                ' Layout 3 makes a new Eliminacode3 on every run. The refresh paths here handle
                ' only layouts 0, 1 and 2, so this runs from SecondaFase.
                Case 3
                    m_eliminacode3 = New Eliminacode3
                    AddHandler m_eliminacode3.ev_avanza, AddressOf m_g_interfacce.Layout4.AvanzaNumeroRete
                    m_eliminacode3.Avvia()

                ' Layout 4 follows the same Eliminacode 0 and 2 rule as layout 1, but with the
                ' Layout5 page and no info reader.
                Case 4
                    m_g_interfacce.Layout5.AdattaDimensione()
                    If Not m_aggiornamento Then
                        m_g_interfacce.Layout5.LeggiNumero()
                    End If
                    If m_imp.Eliminacode = 0 And Not m_aggiornamento Then
                        m_eliminacode = New Eliminacode
                        AddHandler m_eliminacode.ev_avanza, AddressOf m_g_interfacce.Layout5.AvanzaNumeroRete
                        m_eliminacode.Avvia()
                    End If
                    If m_imp.Eliminacode = 2 And Not m_aggiornamento Then
                        m_eliminacode2 = New Eliminacode2
                        AddHandler m_eliminacode2.ev_avanza, AddressOf m_g_interfacce.Layout5.AvanzaNumeroFile
                        m_eliminacode2.Avvia()
                    End If
            End Select


            'avvio l'animazione del testo
            If rss Then
                ' The timer re-reads the feed every 30 minutes. The direct call just after it
                ' fills the news at once instead of after the first interval, and the text
                ' animation starts only after that first read.
                m_timer_rss = New System.Windows.Threading.DispatcherTimer
                m_timer_rss.Interval = New System.TimeSpan(0, 30, 0)
                AddHandler m_timer_rss.Tick, AddressOf ControlloAggiornamentoRSS
                m_timer_rss.Start()
                ControlloAggiornamentoRSS(Nothing, Nothing)
                m_g_rss.InizioAnimazioneRSS()


            End If

            ' Slides start last, after AvvioCaricaPageSlide has loaded the slide page and the
            ' layout pieces are in place.
            m_g_slide.InizioAnimazioneSlide()

        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both the 30-minute tick and the immediate call from AvvioPrincipale. It always reads
    ''' one fixed source from RSS.e_fonti, and it relies on m_g_rss, which AvvioPrincipale creates
    ''' before starting the timer.
    ''' </summary>
    Private Sub ControlloAggiornamentoRSS(ByVal _sender As Object, ByVal _e As System.EventArgs)
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            m_g_rss.LeggiRSS(GestoreContenutiEsterni.RSS.e_fonti.e_corriere_della_sera)

        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try

    End Sub

#Region "PRIVATE SUB"

    ''' <summary>
    ''' Builds the objects in two blocks with different failure handling. The fixed-data holders are
    ''' required, so a failure shows a message and calls Chiusura, which ends the process. The
    ''' managers and settings after them only log a failure. m_iniz is created last.
    ''' </summary>
    Private Sub CreaInstanze()
        Try
            m_domini = New BradeNor.GestioneDati.Fissi.Domini
            m_percorsi = New BradeNor.GestioneDati.Fissi.Percorsi
            m_filearchivi = New BradeNor.GestioneDati.Fissi.FileArchivi
            m_credcrypt = New BradeNor.GestioneDati.Fissi.CredenzialiCriptate
            m_comp = New BradeNor.GestioneDati.Fissi.Componenti
            m_filevideo = New BradeNor.GestioneDati.Fissi.FileVideo
            m_fileexe = New BradeNor.GestioneDati.Fissi.FileExe
            m_linkesterni = New BradeNor.GestioneDati.Fissi.LinkEsterni
            m_tab_meteo = New BradeNor.GestioneDati.Fissi.TabelleMeteo
            m_tab_oroscopo = New BradeNor.GestioneDati.Fissi.TabelleOroscopo
        Catch ex As Exception
            System.Windows.MessageBox.Show("Impossibile inizializzare. Il programma verrà terminato...", "Inizializzazione", MessageBoxButton.OK)
            Chiusura()
        End Try

        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            m_g_interfacce = New GestoreInterfacce
            m_g_slide = New GestioneSlide
            m_dlic = New BradeNor.GestioneDati.DatiLicenza
            m_imp = New BradeNor.GestioneDati.Imp
            m_cred = New BradeNor.GestioneDati.ArchivioCredenziali
            m_glo = New BradeNor.GestioneDati.Globali
            m_iniz = New Inizializza
        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try

    End Sub
    ''' <summary>
    ''' VaRiavvia counts hours; for example, 24 gives TimeSpan(24, 0, 0), which restarts the program
    ''' once a day. Zero or less creates no timer.
    ''' </summary>
    Private Sub CreaTimer()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            Dim int_time As Integer = m_imp.VaRiavvia

            If int_time > 0 Then
                m_riavvio = New System.Windows.Threading.DispatcherTimer
                m_riavvio.Interval = New System.TimeSpan(int_time, 0, 0)
                AddHandler m_riavvio.Tick, AddressOf Riavvio
                m_riavvio.Start()
            End If


        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try
    End Sub

    ''' <summary>
    ''' Registers one credential set, taken for server e_archivioop from CredenzialiCriptate, in the
    ''' credentials archive under the ArchivioOP domain. It must run after CreaInstanze has filled
    ''' all three objects.
    ''' </summary>
    Private Sub DecriptaCredenziali()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            m_cred.AggiungiCredenziali(m_domini.ArchivioOP, _
                                       m_credcrypt.FTP(BradeNor.GestioneDati.Fissi.CredenzialiCriptate.e_server.e_archivioop), _
                                       m_credcrypt.User(BradeNor.GestioneDati.Fissi.CredenzialiCriptate.e_server.e_archivioop), _
                                       m_credcrypt.Pass(BradeNor.GestioneDati.Fissi.CredenzialiCriptate.e_server.e_archivioop))
        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Has no Try of its own: a failure in CreaPagina reaches the caller, and the callers here log
    ''' it. The new page goes to the host only through ev_CambiaInterfaccia.
    ''' </summary>
    Public Sub CambiaInterfaccia(ByVal pag As GestoreInterfacce.e_interfaccia)
        Dim pagina As Page = m_g_interfacce.CreaPagina(pag)
        RaiseEvent ev_CambiaInterfaccia(pagina)
    End Sub
    ''' <summary>
    ''' Puts back the starting resolution kept in Globali. CInt rounds each Double to the nearest
    ''' Integer, so 1366.0 becomes 1366, before GestioneHardware applies the size.
    ''' </summary>
    Public Sub TornaRisoluzione()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            Dim larghezza As Double = Generale.p_gestore.Globali.LarghezzaPartenza
            Dim altezza As Double = Generale.p_gestore.Globali.AltezzaPartenza
            Dim g_hard As New GestioneHardware
            g_hard.CambiaRisoluzione(CInt(larghezza), CInt(altezza))
        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try


    End Sub

    ''' <summary>
    ''' Lets outside code ask the host window to come to the front by relaying ev_PrimoPiano.
    ''' </summary>
    Public Sub EventoFinestraPrimoPiano()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            RaiseEvent ev_PrimoPiano()
        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try

    End Sub

    ''' <summary>
    ''' Tick target of m_riavvio; VB relaxed delegate conversion lets this parameterless Sub handle
    ''' Tick. Application.Restart from Windows Forms launches a new instance, and End then stops
    ''' this one at once. End also runs after an error is logged, so the process ends in both cases.
    ''' </summary>
    Private Sub Riavvio()
        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try

            Dispose()

            System.Windows.Forms.Application.Restart()
            End
        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
            End
        End Try
    End Sub

    ''' <summary>
    ''' Releases the owned objects and clears the fields. The interfaces, slides, feed reader and
    ''' initializer go first, then the restart timer, credentials and settings, then the queue
    ''' objects, the info reader and the feed timer. The feed timer's Tick handler is removed as it
    ''' is stopped. Being private, it is reached only through Riavvio and Chiusura.
    ''' </summary>
    Private Sub Dispose()

        Dim mn As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nc As String = m_nomeclasse + "." + mn

        Try
            If m_g_interfacce IsNot Nothing Then
                m_g_interfacce.Dispose()
            End If
            m_g_interfacce = Nothing

            If m_g_slide IsNot Nothing Then
                m_g_slide.Dispose()
            End If
            m_g_slide = Nothing

            If m_g_rss IsNot Nothing Then
                m_g_rss.Dispose()
            End If
            m_g_rss = Nothing


            If m_iniz IsNot Nothing Then
                m_iniz.Dispose()
            End If
            m_iniz = Nothing

            delay = Nothing

            If Not m_riavvio Is Nothing Then
                m_riavvio.Stop()
            End If
            m_riavvio = Nothing

            Me.m_cred.Dispose()
            m_cred = Nothing
            m_domini = Nothing
            m_percorsi = Nothing
            m_filearchivi = Nothing
            m_filevideo = Nothing
            m_fileexe = Nothing
            m_credcrypt = Nothing
            m_linkesterni = Nothing
            m_tab_meteo = Nothing
            m_tab_oroscopo = Nothing
            m_dlic = Nothing
            m_imp.Dispose()
            m_imp = Nothing
            m_glo = Nothing

            If Not m_eliminacode Is Nothing Then
                m_eliminacode.Dispose()
            End If
            m_eliminacode = Nothing

            If Not m_eliminacode2 Is Nothing Then
                m_eliminacode2.Dispose()
            End If
            m_eliminacode2 = Nothing

            If Not m_eliminacode3 Is Nothing Then
                m_eliminacode3.Dispose()
            End If
            m_eliminacode3 = Nothing

            If m_g_info IsNot Nothing Then
                m_g_info.Dispose()
            End If
            m_g_info = Nothing

            If Not m_timer_rss Is Nothing Then
                m_timer_rss.Stop()
                RemoveHandler m_timer_rss.Tick, AddressOf ControlloAggiornamentoRSS
                m_timer_rss = Nothing
            End If

        Catch ex As Exception
            Dim err As New Comunicazione.Errori
            err.RegistraErrore(ex.ToString, nc)
        End Try

    End Sub

    ''' <summary>
    ''' Shutdown path. The wait cursor covers the teardown, the starting resolution is restored
    ''' before the objects are released, and any error is swallowed. The closing End then terminates
    ''' the process whatever happened.
    ''' </summary>
    Public Sub Chiusura()
        Try

            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            TornaRisoluzione()
            Me.Dispose()

        Catch ex As Exception
        End Try
        End

    End Sub

#End Region

End Class

' Drives a looping slide show on dispatcher timers. The caller passes a sequence of entries in the
' form type_name_seconds and picks one of three animation modes. Two DispatcherTimers then
' alternate: one holds each slide on screen for its own number of seconds, and the other waits 1.5
' seconds after the exit animation before the next slide. Each slide change advances counters
' whose thresholds raise flags. After every exit animation, TermineAnimazione checks those flags
' and either restarts the short wait or drops both timers and hands over to the cache update or to
' the news, meteo, oroscopo or video content through p_gestore. AvviaAnimazione must run first,
' because it stores the sequence and creates the hardware helper that the loop uses.
Imports BradeNor.Comunicazione
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Threading
Imports System.IO

Namespace GestioneAnimazioni

    'Classe gestione animazioni locali sulla slide
    Public Class AnimazioneSlide

        ''' <summary>
        ''' Full name of this type, read by reflection when the instance is built; every method
        ''' joins it with its own name to form the location string passed to Errori.RegistraErrore.
        ''' </summary>
        Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
        ''' <summary>
        ''' Its Tick handler is the AnimazioneN of the chosen mode; FineAnimazioneN sets it to 1.5
        ''' seconds, and TermineAnimazione then decides whether to start it.
        ''' </summary>
        Private delay As DispatcherTimer        'Timer usata per ritardare il cambio delle slide
        ''' <summary>
        ''' AnimazioneN sets its interval to the current slide's seconds, and its Tick runs
        ''' FineAnimazioneN; both timers are set to Nothing when external content or an update takes
        ''' over.
        ''' </summary>
        Private attesa As DispatcherTimer       'Timer usata per temporizzare il cambioo delle slide
        ''' <summary>
        ''' Can sit past the end of the sequence; each CambiaN wraps it to 0 when it exceeds the
        ''' last index, reads that entry and then adds one.
        ''' </summary>
        Private m_avanza As Integer             'Indice usato per scorrere la sequenza delle slides

        ''' <summary>
        ''' FineAnimazione3 plays these in this order as exit animations, one per slide, and starts
        ''' over after the fourth.
        ''' </summary>
        Private m_enum_animazioni() As Slide.e_animazione = {Slide.e_animazione.e_entrata_al_sx, _
                                                            Slide.e_animazione.e_entrata_al_dx, _
                                                            Slide.e_animazione.e_entrata_bs_dx, _
                                                            Slide.e_animazione.e_entrata_bs_sx}

        ''' <summary>
        ''' Index into m_enum_animazioni; FineAnimazione3 wraps it to 0 once it passes 3.
        ''' </summary>
        Private m_alterna_animazione As Integer     'Indica l'animazione utilizzata

        ''' <summary>
        ''' Folder prefixes chosen by the first part of an entry: Val of "1" gives index 0 and Off,
        ''' "3" gives Com; any other value falls outside the array, so the CambiaN call fails and
        ''' returns the default 15 seconds.
        ''' </summary>
        Private tip() As String = {"Off", "Ser", "Com"}

        ''' <summary>
        ''' Read from p_gestore once, when the instance is built, so a later change to
        ''' Percorsi.Slide does not reach this field; it is used as a raw prefix and must already
        ''' end with a separator.
        ''' </summary>
        Private perc_slide As String = p_gestore.Percorsi.Slide

        ''' <summary>
        ''' Set by AvviaAnimazione from the caller's array; each entry is split on underscores and
        ''' used only when it gives exactly three parts.
        ''' </summary>
        Private m_sequenza() As String          'Path delle slides

        ''' <summary>
        ''' Counts slide changes only while SwCache is False; at 10 it raises m_stop_mod and
        ''' restarts from 0, so the cache is checked every tenth counted slide.
        ''' </summary>
        Private m_cont_mod As Integer           'COntatore utilizzato per sapere quando aggiornare i contenuti esterni
        ''' <summary>
        ''' Like m_cont_mod, the news, meteo and oroscopo counters move only while SwCache is False,
        ''' and only when their content is enabled; each resets to 0 on reaching its configured
        ''' frequency.
        ''' </summary>
        Private m_cont_news As Integer          'Contatore news
        Private m_cont_meteo As Integer         'Contatore meteo
        Private m_cont_oroscopo As Integer      'Contatore oroscopo
        ''' <summary>
        ''' Unlike the others, this one counts whether or not SwCache is set.
        ''' </summary>
        Private m_cont_video As Integer         'Contatore video

        ''' <summary>
        ''' Cleared by ControlloModifiche before it checks, whatever the outcome.
        ''' </summary>
        Private m_stop_mod As Boolean           'Variabile impostata a True se bisogna aggiornare la cache del player
        ''' <summary>
        ''' AvviaContenutiEsterni clears these four flags one at a time, in the order news, meteo,
        ''' oroscopo, video.
        ''' </summary>
        Private m_stop_news As Boolean          'Variabile impostata a True se bisogna avviare le news
        Private m_stop_meteo As Boolean         'Variabile impostata a True se bisogna avviare il meteo
        Private m_stop_oroscopo As Boolean      'Variabile impostata a True se bisogna avviare l'oroscopo
        Private m_stop_video As Boolean         'Variabile impostata a True se bisogna avviare i video

        ''' <summary>
        ''' Created anew by each AvviaAnimazione call; TermineAnimazione uses it to bring the window
        ''' forward and hide the cursor.
        ''' </summary>
        Private m_hw As GestioneHardware

        'Proprietà di get/set che memorizza l'indice della slide corrente
        Public Property Avanza As Integer
            Get
                ' This is the same index that the CambiaN functions wrap and advance, so a value
                ' set from outside is the next entry shown; values above the last index restart at
                ' 0.
                Return m_avanza
            End Get
            Set(value As Integer)
                m_avanza = value
            End Set
        End Property

#Region "Sub pubbliche"

        'Avvia l'animazione
        Public Sub AvviaAnimazione(ByVal anim As e_animazioni, ByVal _sequenza As Array)
            ' Stores the sequence, creates the hardware helper and starts the chosen loop. The
            ' first slide appears at once, because each InizioAnimazioneN calls its AnimazioneN
            ' directly. A value outside the three modes starts nothing.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                ' An array that is not an array of strings fails this conversion; the exception is
                ' logged and no loop starts.
                m_sequenza = _sequenza
                m_hw = New GestioneHardware

                Select Case anim
                    Case e_animazioni.e_animazione1
                        InizioAnimazione1()
                    Case e_animazioni.e_animazione2
                        InizioAnimazione2()
                    Case e_animazioni.e_animazione3
                        InizioAnimazione3()
                End Select

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try

        End Sub

        'Avanza i contatori per gli aggiornamenti
        Private Sub AvanzaContatori()
            ' Each CambiaN calls this once per slide change. Example with NewsFrequenza 3: the
            ' counter goes 1, 2, 3, the flag is raised on the third slide and the counter returns
            ' to 0. A frequency of 0 or less is never matched, so that flag is never raised.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                'Gestisco i vari conteggi
                If Not p_gestore.Globali.SwCache Then
                    m_cont_mod += 1
                    If m_cont_mod = 10 Then
                        m_stop_mod = True
                        m_cont_mod = 0
                    End If

                    If p_gestore.GestioneSlide.News Then
                        m_cont_news += 1
                        If m_cont_news = p_gestore.GestioneSlide.NewsFrequenza Then
                            m_stop_news = True
                            m_cont_news = 0
                        End If
                    End If

                    If p_gestore.GestioneSlide.Meteo Then
                        m_cont_meteo += 1
                        If m_cont_meteo = p_gestore.GestioneSlide.MeteoFrequenza Then
                            m_stop_meteo = True
                            m_cont_meteo = 0
                        End If
                    End If

                    If p_gestore.GestioneSlide.Oroscopo Then
                        m_cont_oroscopo += 1
                        If m_cont_oroscopo = p_gestore.GestioneSlide.OroscopoFrequenza Then
                            m_stop_oroscopo = True
                            m_cont_oroscopo = 0
                        End If
                    End If
                End If


                If p_gestore.GestioneSlide.Video Then
                    m_cont_video += 1
                    If m_cont_video = p_gestore.GestioneSlide.VideoFrequenza Then
                        m_stop_video = True
                        m_cont_video = 0
                    End If
                End If

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Avvia la gestione dell marketing attivo
        Private Sub AvviaModifiche()
            ' Reached from TermineAnimazione only when ControlloModifiche returned True; the
            ' timers have already been dropped, so the slide loop stays stopped while
            ' p_gestore.AvvioParziale runs.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                p_gestore.AvvioParziale()
            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

#Region "Avvio animazioni generiche"

    'Se c'è da avviare il marketing esterno non gestito nella sincronizzazione viene richiamata questa funzione
    'che oltre a temporizzare il marketing esterno cambia anche la velocità di aggiornamento della pagina
    'In pratica il dispositivo rimane fermo sui contenuti esterni per più tempo

        'Avvia le news
        Private Sub AvviaNews()
            ' Hands the current index to GestioneSlide.TmpAvanza before starting the news, so the
            ' position in the sequence is kept there; the meteo, oroscopo and video methods do the
            ' same for their content.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                p_gestore.GestioneSlide.TmpAvanza = m_avanza
                p_gestore.GestioneSlide.InizioAnimazioneVideoNews()
            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Avvia il meteo
        Private Sub AvviaMeteo()
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                p_gestore.GestioneSlide.TmpAvanza = m_avanza
                p_gestore.GestioneSlide.InizioAnimazioneVideoMeteo()
            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Avvia l'oroscopo
        Private Sub AvviaOroscopo()
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                p_gestore.GestioneSlide.TmpAvanza = m_avanza
                p_gestore.GestioneSlide.InizioAnimazioneVideoOroscopo()
            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Avvia i video
        Private Sub AvviaVideo()
            ' Last in the order used by AvviaContenutiEsterni, so the video runs only when no
            ' other content flag is raised.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                p_gestore.GestioneSlide.TmpAvanza = m_avanza
                p_gestore.GestioneSlide.InizioAnimazioneVideoGenerico()
            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

#End Region

        'Al termine delle animazioni effettua i controlli per verificare se bisogna avviare il marketing attivo o il marketing esterno
        Private Sub TermineAnimazione()
            ' Each FineAnimazioneN calls this after the exit animation. If an update or external
            ' content is due, both timers are dropped and the update runs before the external
            ' content; otherwise the 1.5 second wait timer starts and its tick shows the next
            ' slide.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo
            ' _fase records the last step reached and is appended to the logged error, so a
            ' failure can be placed in the steps below.
            Dim _fase As Integer = 0

            Try
                _fase = 1
                ' Both checks run before either result is used, so ControlloModifiche clears
                ' m_stop_mod and checks the connection even when _esterni is already True.
                Dim _esterni As Boolean = ControlloEsterni()

                _fase = 2
                Dim _modifiche As Boolean = ControlloModifiche()

                _fase = 3
                If _esterni Or _modifiche Then
                    _fase = 4
                    If delay IsNot Nothing Then
                        _fase = 5
                        RemoveHandler delay.Tick, AddressOf Animazione1
                        _fase = 6
                    End If
                    _fase = 7
                    delay = Nothing

                    _fase = 8
                    If attesa IsNot Nothing Then
                        _fase = 9
                        RemoveHandler attesa.Tick, AddressOf FineAnimazione1
                        _fase = 10
                    End If
                    _fase = 11
                    ' With both fields set to Nothing, nothing in this class restarts the loop;
                    ' only a new AvviaAnimazione call creates fresh timers.
                    attesa = Nothing

                    _fase = 12
                    If _modifiche Then
                        _fase = 13
                        AvviaModifiche()
                        _fase = 14
                    End If

                    _fase = 15
                    If _esterni Then
                        _fase = 16
                        AvviaContenutiEsterni()
                        _fase = 17
                    End If

                    _fase = 18
                Else
                    _fase = 19
                    ' delay already has the 1.5 second interval set by the caller; its tick runs
                    ' AnimazioneN, which stops it again before showing the next slide.
                    delay.Start()
                    _fase = 20
                End If

                _fase = 21
                ' Outside debug mode, the window is brought to the front and the cursor hidden
                ' after every slide, whichever branch ran above.
                If Not p_gestore.Imp.DebugMode Then
                    _fase = 22
                    p_gestore.EventoFinestraPrimoPiano()

                    _fase = 23
                    m_hw.PortaInPrimoPiano()

                    _fase = 24
                    m_hw.TogliCursore()
                    _fase = 25
                End If

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString & "fase: " & _fase, _percorso)
            End Try
        End Sub

        'Sub che controlla se bisogna avviare i contenuti esterni e che a seconda del caso li avvia
        Public Sub AvviaContenutiEsterni()
            ' Starts at most one content per call, picking the first raised flag in the order
            ' news, meteo, oroscopo, video, and clears only that flag; any others stay raised, so
            ' ControlloEsterni keeps reporting True. With no flag raised it does nothing.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo
            Try

                If m_stop_news Then
                    m_stop_news = False
                    AvviaNews()
                    Return
                End If
                If m_stop_meteo Then
                    m_stop_meteo = False
                    AvviaMeteo()
                    Return
                End If
                If m_stop_oroscopo Then
                    m_stop_oroscopo = False
                    AvviaOroscopo()
                    Return
                End If
                If m_stop_video Then
                    m_stop_video = False
                    AvviaVideo()
                End If
            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try

        End Sub

        'Pulisce le risorse
        Public Sub Dispose()
            ' Stops both timers before dropping them, so they raise no further ticks; the
            ' counters, flags and index keep their values.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo
            Try

                If m_sequenza IsNot Nothing Then
                    m_sequenza = New String() {}
                End If
                m_sequenza = Nothing
                If delay IsNot Nothing Then
                    delay.Stop()
                End If
                delay = Nothing
                If attesa IsNot Nothing Then
                    attesa.Stop()
                End If
                attesa = Nothing

                m_hw = Nothing
            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try

        End Sub
#End Region

#Region "Sub private"

        ''' <summary>
        ''' True when any of the four content flags is raised; it only reads them and leaves
        ''' clearing to AvviaContenutiEsterni.
        ''' </summary>
        Public Function ControlloEsterni() As Boolean
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo
            Try
                ControlloEsterni = False
                If m_stop_news Or m_stop_meteo Or m_stop_oroscopo Or m_stop_video Then
                    ControlloEsterni = True
                End If
                Return ControlloEsterni
            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
                ControlloEsterni = False
            End Try
        End Function

        'Controlla se bisogna aggiornare la cache delle slide
        Private Function ControlloModifiche() As Boolean
            ' Does work only when m_stop_mod has been raised. With a connection, the result comes
            ' from Sincronizzazione.ControlloModifiche; without one, it sets SwCache, which
            ' freezes the counters in AvanzaContatori, and reports False. Any exception is logged
            ' and also gives False.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                ControlloModifiche = False

                If m_stop_mod Then
                    ' Cleared before the check, so a failed or offline check is not repeated on
                    ' the next slide.
                    m_stop_mod = False
                    Dim _check As New Web
                    If _check.ControlloConnessione Then
                        Dim _cont As New Sincronizzazione
                        ControlloModifiche = _cont.ControlloModifiche()
                    Else
                        p_gestore.Globali.SwCache = True
                        ControlloModifiche = False
                    End If

                End If

                Return ControlloModifiche

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
                ControlloModifiche = False
            End Try
        End Function

#Region "Gestione animazione1"

        ''' <summary>
        ''' Creates both timers with the mode 1 handlers and calls Animazione1 directly, with no
        ''' sender, so the first slide appears without waiting for a tick.
        ''' </summary>
        Private Sub InizioAnimazione1()
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                delay = New DispatcherTimer
                AddHandler delay.Tick, AddressOf Animazione1
                attesa = New DispatcherTimer
                AddHandler attesa.Tick, AddressOf FineAnimazione1
                Animazione1(Nothing, Nothing)

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Animazione slide1
        Private Sub Animazione1(ByVal _sender As Object, ByVal _e As EventArgs)
            ' Stops the wait timer, loads the next image, then plays the entry animation and
            ' starts the hold timer; an entry ending in _20 returns 20, so FineAnimazione1 runs 20
            ' seconds later.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo
            Try
                delay.Stop()

                'Cambio l'immagine della slide
                Dim _int As Integer = Cambia1()

                'Avvio l'animazione di ingresso
                attesa.Interval = New TimeSpan(0, 0, 0, _int)

                p_gestore.GestInterfacce.Slide.Animazione(Slide.e_animazione.e_entrata)
                attesa.Start()

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try

        End Sub

        'Al termine del tempo fa partire l'animazione di uscita
        Private Sub FineAnimazione1(ByVal _sender As Object, ByVal _e As EventArgs)
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo
            Try
                attesa.Stop()

                'Avvio l'animazione di uscita
                p_gestore.GestInterfacce.Slide.Animazione(Slide.e_animazione.e_uscita)
                ' TimeSpan(days, hours, minutes, seconds, milliseconds) gives a 1.5 second gap
                ' between the exit animation and the next slide; it is used only if
                ' TermineAnimazione restarts the timer.
                delay.Interval = New TimeSpan(0, 0, 0, 1, 500)
                TermineAnimazione()

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Avanza la slide nella sequenza (solo nomi slide)
        Private Function Cambia1() As Integer
            ' Returns the hold time in seconds, or 15 when the entry does not split into exactly
            ' three parts. Example: entry 2_promo_20 gives Val("2") - 1 = 1, tip(1) = Ser, the
            ' image perc_slide followed by Ser/promo.png, and 20 seconds. The index advances and
            ' the counters move even when an entry is skipped.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo


            Try
                Cambia1 = 15
                ' The wrap is checked before reading, so an index left past the end by the
                ' previous call, or set through Avanza, restarts at 0; an empty sequence still
                ' fails on the read below and gives 15.
                If m_avanza > m_sequenza.Length - 1 Then
                    m_avanza = 0
                End If

                Dim temp_seq() As String = m_sequenza(m_avanza).Split("_")

                'Correggo poichà il file degli orari usa nomi diversi 
                If temp_seq.Length = 3 Then
                    Dim _img As String = temp_seq.GetValue(0)
                    Dim _img2 As String = temp_seq.GetValue(1)
                    ' A third part that cannot be converted to Integer throws here; the catch
                    ' returns 15 without advancing the index, so the same entry is read again on
                    ' the next cycle.
                    Cambia1 = temp_seq.GetValue(2)

                    'Memorizzo il path della slide
                    Dim path As String = String.Format("{0}{1}/{2}.png", perc_slide, tip(Val(_img) - 1), _img2)
                    p_gestore.GestInterfacce.Slide.CambiaImmagine(path)
                End If

                m_avanza += 1

                'Gestisco i vari conteggi
                AvanzaContatori()

                Return Cambia1
            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
                Cambia1 = 15
            End Try

        End Function

#End Region

#Region "Gestione animazione2"

        ''' <summary>
        ''' Same setup as mode 1, with the mode 2 handlers, and the first slide is shown at once.
        ''' </summary>
        Private Sub InizioAnimazione2()
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                delay = New DispatcherTimer
                AddHandler delay.Tick, AddressOf Animazione2
                attesa = New DispatcherTimer
                AddHandler attesa.Tick, AddressOf FineAnimazione2
                Animazione2(Nothing, Nothing)

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Animazione slide2
        Private Sub Animazione2(ByVal _sender As Object, ByVal _e As EventArgs)
            ' Unlike mode 1, this stops any running slide animation and plays no entry animation;
            ' the only animation in this mode is the exit in FineAnimazione2.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo
            Try
                delay.Stop()

                p_gestore.GestInterfacce.Slide.StopAnimazione()

                Dim _int As Integer = Cambia2()

                attesa.Interval = New TimeSpan(0, 0, 0, _int)
                attesa.Start()

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Attende la fine del tempo i termina l'animazione
        Private Sub FineAnimazione2(ByVal _sender As Object, ByVal _e As EventArgs)
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo
            Try
                attesa.Stop()

                'Avvio l'animazione di uscita
                p_gestore.GestInterfacce.Slide.Animazione(Slide.e_animazione.e_uscita)

                'Al termine dell'animazione di uscita se serve cambio la slide e avvio il marketing
                delay.Interval = New TimeSpan(0, 0, 0, 1, 500)
                TermineAnimazione()

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Avanza la slide nella sequenza (solo nomi slide)
        Private Function Cambia2() As Integer
            ' Besides the current image, this loads the following entry's image as a secondary
            ' image; with a single entry in the sequence, both images come from that entry.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                Cambia2 = 15
                Dim temp_avanza As Integer = 0

                If m_avanza > m_sequenza.Length - 1 Then
                    m_avanza = 0
                End If

                ' The next index is worked out from the wrapped one and wraps on its own, so the
                ' secondary image after the last slide is the first one.
                temp_avanza = m_avanza + 1
                If temp_avanza > m_sequenza.Length - 1 Then
                    temp_avanza = 0
                End If


                Dim temp_seq() As String = m_sequenza(m_avanza).Split("_")
                Dim temp_seq1() As String = m_sequenza(temp_avanza).Split("_")
                ' A next entry without its three parts gives no secondary image: the current one
                ' stands in for it.
                If temp_seq1.Length <> 3 Then temp_seq1 = temp_seq


                'Correggo poichà il file degli orari usa nomi diversi 
                If temp_seq.Length = 3 Then
                    Dim _img As String = temp_seq.GetValue(0)
                    Dim _img2 As String = temp_seq.GetValue(1)
                    Cambia2 = temp_seq.GetValue(2)

                    Dim _img1 As String = temp_seq1.GetValue(0)
                    Dim _img21 As String = temp_seq1.GetValue(1)
                    Dim _int1 As String = temp_seq1.GetValue(2)

                    Dim path As String = String.Format("{0}{1}/{2}.png", perc_slide, tip(Val(_img) - 1), _img2)
                    ' If the next entry's first part is outside 1 to 3, this line fails; the catch
                    ' returns 15 and neither image is changed.
                    Dim path1 As String = String.Format("{0}{1}/{2}.png", perc_slide, tip(Val(_img1) - 1), _img21)

                    'Cambio l'immagine della slide
                    p_gestore.GestInterfacce.Slide.CambiaImmagine(path)
                    ' The secondary entry's duration is read but not used.
                    p_gestore.GestInterfacce.Slide.CambiaImmagineSecondaria(path1)

                End If

                m_avanza += 1

                'Gestisco i vari conteggi
                AvanzaContatori()

                Return Cambia2

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
                Cambia2 = 15
            End Try

        End Function

#End Region

#Region "Gestione animazione3"

        'Avvio l'animazione3
        Private Sub InizioAnimazione3()
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                delay = New DispatcherTimer
                AddHandler delay.Tick, AddressOf Animazione3
                attesa = New DispatcherTimer
                AddHandler attesa.Tick, AddressOf FineAnimazione3
                Animazione3(Nothing, Nothing)

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Animazione slide3
        Private Sub Animazione3(ByVal _sender As Object, ByVal _e As EventArgs)
            ' Same steps as Animazione2, with its own copy of the change logic in Cambia3; the
            ' modes differ in FineAnimazione3.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                delay.Stop()

                p_gestore.GestInterfacce.Slide.StopAnimazione()

                Dim _int As Integer = Cambia3()

                attesa.Interval = New TimeSpan(0, 0, 0, _int)
                attesa.Start()

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try
        End Sub

        'Alla fine dell'animazione avanza contatori e attende il successivo cambio
        Private Sub FineAnimazione3(ByVal _sender As Object, ByVal _e As EventArgs)
            ' Instead of a single exit animation, this plays one of the four directional
            ' animations in turn, so successive slides use al_sx, al_dx, bs_dx, bs_sx and then
            ' start over.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo
            Try
                attesa.Stop()

                ' The wrap is checked before use, so the field may hold 4 between calls.
                If m_alterna_animazione > m_enum_animazioni.Length - 1 Then
                    m_alterna_animazione = 0
                End If

                'Avvio l'animazione successiva
                p_gestore.GestInterfacce.Slide.Animazione(m_enum_animazioni(m_alterna_animazione))
                m_alterna_animazione += 1

                delay.Interval = New TimeSpan(0, 0, 0, 1, 500)
                TermineAnimazione()

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
            End Try

        End Sub

        'Avanza la slide nella sequenza (solo nomi slide)
        Private Function Cambia3() As Integer
            ' Same steps as Cambia2: the current and following entries give the main and secondary
            ' images, and the current entry's seconds are returned, or 15 on a malformed entry or
            ' any failure.
            Dim _metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim _percorso As String = m_nomeclasse & "." & _metodo

            Try
                Cambia3 = 15
                Dim temp_avanza As Integer = 0

                If m_avanza > m_sequenza.Length - 1 Then
                    m_avanza = 0
                End If

                temp_avanza = m_avanza + 1
                If temp_avanza > m_sequenza.Length - 1 Then
                    temp_avanza = 0
                End If


                Dim temp_seq() As String = m_sequenza(m_avanza).Split("_")
                Dim temp_seq1() As String = m_sequenza(temp_avanza).Split("_")
                ' An incomplete next entry falls back to the current one, so both images show the
                ' same slide.
                If temp_seq1.Length <> 3 Then temp_seq1 = temp_seq


                'Correggo poichà il file degli orari usa nomi diversi 
                If temp_seq.Length = 3 Then
                    Dim _img As String = temp_seq.GetValue(0)
                    Dim _img2 As String = temp_seq.GetValue(1)
                    Cambia3 = temp_seq.GetValue(2)

                    Dim _img1 As String = temp_seq1.GetValue(0)
                    Dim _img21 As String = temp_seq1.GetValue(1)
                    Dim _int1 As String = temp_seq1.GetValue(2)

                    Dim path As String = String.Format("{0}{1}/{2}.png", perc_slide, tip(Val(_img) - 1), _img2)
                    Dim path1 As String = String.Format("{0}{1}/{2}.png", perc_slide, tip(Val(_img1) - 1), _img21)

                    'Cambio l'immagine della slide
                    p_gestore.GestInterfacce.Slide.CambiaImmagine(path)
                    p_gestore.GestInterfacce.Slide.CambiaImmagineSecondaria(path1)

                End If

                m_avanza += 1

                'Gestisco i vari conteggi
                AvanzaContatori()

                Return Cambia3

            Catch ex As Exception
                Dim _err As New Errori
                _err.RegistraErrore(ex.ToString, _percorso)
                Cambia3 = 15
            End Try
        End Function

#End Region

#End Region

#Region "Enumeratori"

        'Sequenza animazioni visualizzate
        Public Enum e_animazioni
            ''' <summary>
            ''' Passed to AvviaAnimazione to choose the loop: entry and exit animations, main plus
            ''' secondary image with exit only, or the same with rotating directional animations.
            ''' </summary>
            e_animazione1 = 0
            e_animazione2 = 1
            e_animazione3 = 2
        End Enum

#End Region

    End Class

End Namespace

' Drives the weather slide as a timed sequence of phases. A start method creates the weather
' content and shows it, then reads its data on a BackgroundWorker whose completion runs the first
' phase. After that, two DispatcherTimers alternate: the entry step shows one zone and day and
' starts attesa, whose tick plays the exit, advances m_fase and starts delay, whose tick runs the
' entry step again. When m_fase passes the last phase, the slide sequence is told to load its next
' start and no timer is restarted. Every method logs its own exceptions under class and method
' name and does not rethrow them.
Imports BradeNor.Comunicazione
Imports BradeNor.GestoreContenutiEsterni
Imports System.Windows.Threading
Imports System.ComponentModel

Namespace GestioneAnimazioni
Public Class AnimazioneMeteo

    ''' <summary>
    ''' Initialised while the object is built, so the reflected type is this class; its full name
    ''' prefixes the method name in every error log entry.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    ''' <summary>
    ''' Display timer: its interval is how long a phase stays on screen, and its tick runs the exit
    ''' step for the current phase.
    ''' </summary>
    Dim attesa As DispatcherTimer
    ''' <summary>
    ''' Gap timer: the exit step sets it to 1 s, and its tick runs the entry of the next phase.
    ''' </summary>
    Dim delay As DispatcherTimer
    Private m_meteo As GestoreContenutiEsterni.Meteo
    Private m_video As GestoreContenutiEsterni.Video
    ''' <summary>
    ''' WithEvents, so the Handles clause wires DoWork; RunWorkerCompleted is attached by the start
    ''' methods instead, which decides which sequence runs first.
    ''' </summary>
    Private WithEvents bgworker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Phase counter shared by the entry and exit steps; it starts at 0 as a field default and only
    ''' the exit steps advance it.
    ''' </summary>
    Dim m_fase As Byte

    Enum e_animazioni
        e_animazione1
        e_animazione2
    End Enum

    ''' <summary>
    ''' Picks which sequence to run; a value outside the two members matches no case and does
    ''' nothing.
    ''' </summary>
    Public Sub AvviaAnimazione(ByVal anim As e_animazioni)
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try

            Select Case anim

                Case e_animazioni.e_animazione1
                    Call InizioAnimazione1()

                Case e_animazioni.e_animazione2
                    Call InizioAnimazione2()
            End Select

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

#Region "Inizio"

#Region "Animazione 1 - Settimanale"

    ''' <summary>
    ''' Loads the weather video from the Movies folder plus the configured weather file name; the
    ''' sequences in this class do not call it.
    ''' </summary>
    Public Sub InizioAnimazioneVideo()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_video = New GestoreContenutiEsterni.Video

            Dim playList As String = p_gestore.Percorsi.Movies + p_gestore.FileVideo.Meteo
            m_video.CaricaVideo(playList, GestoreContenutiEsterni.Video.e_contenuto.e_meteo)

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub


    ''' <summary>
    ''' Runs on the worker thread through DoWork; a failure is logged here, so the worker still
    ''' completes normally and the first phase still runs.
    ''' </summary>
    Private Sub EsecuzioneBackground()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_meteo.LeggiDatiMeteo()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try

    End Sub

    Private Sub bgworker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles bgworker.DoWork
        Call EsecuzioneBackground()
    End Sub

#Region "Dispose"
    ''' <summary>
    ''' Releases the weather content and stops both timers. If nothing has been started, m_meteo is
    ''' Nothing, the first call throws, and the catch logs it without reaching the timer steps.
    ''' </summary>
    Public Sub Dispose()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_meteo.Dispose()
            m_meteo = Nothing

            delay.Stop()
            delay = Nothing

            attesa.Stop()
            attesa = Nothing

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Sets up the weekly sequence. The handlers take no parameters, and VB's relaxed delegate
    ''' conversion lets AddressOf attach them to Tick and RunWorkerCompleted anyway.
    ''' </summary>
    Private Sub InizioAnimazione1()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_meteo = New GestoreContenutiEsterni.Meteo

            ''creo dei delay per scorrere
            delay = New DispatcherTimer
            AddHandler delay.Tick, AddressOf Animazione1

            attesa = New DispatcherTimer
            AddHandler attesa.Tick, AddressOf FineAnimazione1

            ' The content is shown before the data read starts; the phases begin only when the
            ' worker completes.
            m_meteo.VisualizzaMeteo()

            ' Completion triggers phase 0. BackgroundWorker raises it through the synchronization
            ' context captured by RunWorkerAsync, so a start from the UI thread runs the phase
            ' there.
            AddHandler bgworker.RunWorkerCompleted, AddressOf Animazione1
            bgworker.WorkerSupportsCancellation = True
            bgworker.RunWorkerAsync()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

    ''' <summary>
    ''' Entry step for the weekly sequence: eight phases cover four zones, each shown for today and
    ''' then tomorrow. Even phases switch zone and bring the map in; odd phases keep the map and
    ''' only restyle for tomorrow.
    ''' </summary>
    Private Sub Animazione1()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            ' Stops the gap timer so its tick does not rerun this step while the phase is on
            ' screen; on the first call from the worker it has not been started yet.
            delay.Stop()

            Dim d As Integer
            Dim esci As Boolean = False
            Select Case m_fase

                Case 0
                    d = 5

                    ' Set only in phase 0, and the 5 s stays for all later phases because nothing
                    ' else changes it. Eight phases of 5 s plus a 1 s gap give about 48 s before
                    ' the slide moves on.
                    attesa.Interval = New TimeSpan(0, 0, 0, d)

                    m_meteo.CambiaZona(Meteo.e_zona.e_nord)
                    m_meteo.ApplicaStili(Meteo.e_zona.e_nord, Meteo.e_giorno.e_oggi)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata_mappa)

                Case 1
                    m_meteo.ApplicaStili(Meteo.e_zona.e_nord, Meteo.e_giorno.e_domani)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata)

                Case 2
                    m_meteo.CambiaZona(Meteo.e_zona.e_centro)
                    m_meteo.ApplicaStili(Meteo.e_zona.e_centro, Meteo.e_giorno.e_oggi)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata_mappa)

                Case 3
                    m_meteo.ApplicaStili(Meteo.e_zona.e_centro, Meteo.e_giorno.e_domani)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata)

                Case 4
                    m_meteo.CambiaZona(Meteo.e_zona.e_sud)
                    m_meteo.ApplicaStili(Meteo.e_zona.e_sud, Meteo.e_giorno.e_oggi)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata_mappa)

                Case 5
                    m_meteo.ApplicaStili(Meteo.e_zona.e_sud, Meteo.e_giorno.e_domani)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata)

                Case 6
                    m_meteo.CambiaZona(Meteo.e_zona.e_isole)
                    m_meteo.ApplicaStili(Meteo.e_zona.e_isole, Meteo.e_giorno.e_oggi)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata_mappa)

                Case 7
                    m_meteo.ApplicaStili(Meteo.e_zona.e_isole, Meteo.e_giorno.e_domani)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata)

                ' Reached when m_fase is 8, after the last exit step; no timer is restarted, so
                ' the sequence stops here.
                Case Else
                    esci = True
                    p_gestore.GestioneSlide.CaricaInizioSlide()

            End Select

            ' Starting attesa hands control to FineAnimazione1 once the display time has passed.
            If esci = False Then attesa.Start()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

    ''' <summary>
    ''' Exit step: plays the exit for the current phase, advances m_fase, and starts the 1 s gap
    ''' timer whose tick runs the next entry.
    ''' </summary>
    Private Sub FineAnimazione1()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            attesa.Stop()
            delay.Interval = New TimeSpan(0, 0, 0, 1)

            ' Exits mirror the entries: even phases leave without the map and odd phases leave
            ' with it. The map therefore stays up across today and tomorrow of one zone and goes
            ' after tomorrow.
            Select Case m_fase

                Case 0
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita)

                Case 1
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita_mappa)

                Case 2
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita)

                Case 3
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita_mappa)

                Case 4
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita)

                Case 5
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita_mappa)

                Case 6
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita)

                Case 7
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita_mappa)

            End Select

            ' Advanced after the switch so the switch still sees the phase that is ending; 7
            ' becomes 8, which the entry step treats as the end.
            m_fase += 1

            delay.Start()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

#End Region

#Region "Animazione 2 - Oggi "

    ''' <summary>
    ''' Sets up the daily sequence in the same order as the weekly one, with Animazione2 and
    ''' FineAnimazione2 as the handlers.
    ''' </summary>
    Private Sub InizioAnimazione2()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_meteo = New GestoreContenutiEsterni.Meteo

            ''creo dei delay per scorrere
            delay = New DispatcherTimer
            AddHandler delay.Tick, AddressOf Animazione2

            attesa = New DispatcherTimer
            AddHandler attesa.Tick, AddressOf FineAnimazione2

            m_meteo.VisualizzaMeteo()

            AddHandler bgworker.RunWorkerCompleted, AddressOf Animazione2
            bgworker.WorkerSupportsCancellation = True
            bgworker.RunWorkerAsync()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

    ''' <summary>
    ''' Entry step for the daily sequence, which uses one zone read from settings instead of cycling
    ''' through four.
    ''' </summary>
    Private Sub Animazione2()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            delay.Stop()

            Dim d As Integer
            Dim esci As Boolean = False

            'recupero il dato della zona meteo della regione
            Dim zonameteo As Byte = p_gestore.Imp.ZonaMeteo

            ' Two phases, today then tomorrow, each 15 s plus 1 s, about 32 s in all. The map and
            ' the styles follow the configured zone.
            Select Case m_fase

                Case 0
                    d = 15

                    attesa.Interval = New TimeSpan(0, 0, 0, d)

                    ' The Byte from settings is passed where a zone is expected and converts
                    ' implicitly to the zone enumeration, so the zone is the member with that
                    ' underlying value.
                    m_meteo.CambiaZona(zonameteo)
                    m_meteo.ApplicaStili(zonameteo, Meteo.e_giorno.e_oggi)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata_mappa)

                Case 1
                    m_meteo.ApplicaStili(zonameteo, Meteo.e_giorno.e_domani)
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_entrata)

                ' Reached when m_fase is 2, after tomorrow's exit; no timer is restarted.
                Case Else
                    esci = True
                    p_gestore.GestioneSlide.CaricaInizioSlide()

            End Select

            If esci = False Then attesa.Start()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

    ''' <summary>
    ''' Exit step for the daily sequence: phase 0 leaves without the map and phase 1 with it, then
    ''' the counter advances and the 1 s gap starts.
    ''' </summary>
    Private Sub FineAnimazione2()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            attesa.Stop()
            delay.Interval = New TimeSpan(0, 0, 0, 1)

            Select Case m_fase

                Case 0
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita)

                Case 1
                    p_gestore.GestInterfacce.Meteo.Animazione(Meteo.e_animazione.e_uscita_mappa)

            End Select

            ' 1 becomes 2, which the entry step treats as the end.
            m_fase += 1

            delay.Start()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

#End Region

#End Region

End Class
End Namespace

' Runs the horoscope slide as three timed phases, each showing one block of signs. The start
' method resets the phase counter, shows the horoscope content and reads its data on a new
' BackgroundWorker, whose completion runs the first entry. Entry and exit then alternate through
' two DispatcherTimers: attesa holds a phase on screen for 12 s and then runs the exit, and delay
' waits 1 s and then runs the next entry. After the third exit, the slide sequence is told to load
' its next start and no timer is restarted. Each method logs its own errors and does not rethrow
' them.
Imports BradeNor.Comunicazione
Imports BradeNor.GestoreContenutiEsterni
Imports System.Windows.Threading
Imports System.ComponentModel

Namespace GestioneAnimazioni
Public Class AnimazioneOroscopo

    ''' <summary>
    ''' Built during construction, so the reflected type is this class; its name prefixes every
    ''' error log entry.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    Dim attesa As DispatcherTimer
    Dim delay As DispatcherTimer
    Private m_oroscopo As GestoreContenutiEsterni.Oroscopo
    Private m_video As GestoreContenutiEsterni.Video
    ''' <summary>
    ''' WithEvents, so when the start method assigns a new worker, the Handles clause moves the
    ''' DoWork handler to the new instance.
    ''' </summary>
    Private WithEvents bgworker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Phase counter shared by the entry and exit steps; the start method zeroes it and only the
    ''' exit step advances it.
    ''' </summary>
    Dim m_fase As Byte

    Enum e_animazioni
        e_animazione1
    End Enum

    ''' <summary>
    ''' The only member dispatches to the single sequence; any other value does nothing.
    ''' </summary>
    Public Sub AvviaAnimazione(ByVal anim As e_animazioni)

        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            Select Case anim

                Case e_animazioni.e_animazione1
                    Call InizioAnimazione1()

            End Select

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try

    End Sub

#Region "Inizio"

#Region "Animazione 1 - Settimanale"

    ''' <summary>
    ''' Loads the horoscope video from the Movies folder plus the configured horoscope file name;
    ''' the sequence here does not call it.
    ''' </summary>
    Public Sub InizioAnimazioneVideo()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_video = New GestoreContenutiEsterni.Video
            Dim playList As String = p_gestore.Percorsi.Movies + p_gestore.FileVideo.Oroscopo
            m_video.CaricaVideo(playList, GestoreContenutiEsterni.Video.e_contenuto.e_oroscopo)

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread; a failure is logged here, so the worker completes normally and
    ''' the first phase still runs.
    ''' </summary>
    Private Sub EsecuzioneBackground()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_oroscopo.LeggiDatiOroscopo()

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
    ''' Releases the content and stops both timers; before any start, the first call throws on
    ''' Nothing and is logged.
    ''' </summary>
    Public Sub Dispose()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_oroscopo.Dispose()
            m_oroscopo = Nothing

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
    ''' The handlers take no parameters and attach through VB's relaxed delegate conversion.
    ''' </summary>
    Private Sub InizioAnimazione1()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            ' Every start runs the three phases from the first.
            m_fase = 0
            m_oroscopo = New GestoreContenutiEsterni.Oroscopo

            ''creo dei delay per scorrere
            delay = New DispatcherTimer
            AddHandler delay.Tick, AddressOf Animazione1

            attesa = New DispatcherTimer
            AddHandler attesa.Tick, AddressOf FineAnimazione1

            m_oroscopo.VisualizzaOroscopo()

            ' A new worker for each start, so one completion runs Animazione1 once.
            bgworker = New System.ComponentModel.BackgroundWorker
            AddHandler bgworker.RunWorkerCompleted, AddressOf Animazione1
            bgworker.WorkerSupportsCancellation = True
            bgworker.RunWorkerAsync()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

    ''' <summary>
    ''' Entry step: phase 0 brings in the whole panel with the first block, while phases 1 and 2
    ''' swap to the next block with a plain entry.
    ''' </summary>
    Private Sub Animazione1()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            delay.Stop()

            Dim d As Integer
            Dim esci As Boolean = False

            Select Case m_fase

                Case 0
                    d = 12

                    ' Set only in phase 0 and kept afterwards: three phases of 12 s plus a 1 s gap
                    ' take about 39 s in all.
                    attesa.Interval = New TimeSpan(0, 0, 0, d)

                    m_oroscopo.VisualizzaSegni(Oroscopo.e_segni.e_blocco1)
                    p_gestore.GestInterfacce.Orsocopo.Animazione(Oroscopo.e_animazione.e_entrata_totale)


                Case 1
                    m_oroscopo.VisualizzaSegni(Oroscopo.e_segni.e_blocco2)
                    p_gestore.GestInterfacce.Orsocopo.Animazione(Oroscopo.e_animazione.e_entrata)

                Case 2
                    m_oroscopo.VisualizzaSegni(Oroscopo.e_segni.e_blocco3)
                    p_gestore.GestInterfacce.Orsocopo.Animazione(Oroscopo.e_animazione.e_entrata)

                ' m_fase is 3 after the last exit, so the sequence ends here.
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
    ''' Exit step: plays the exit for the ending phase, advances m_fase and starts the 1 s gap timer
    ''' that runs the next entry.
    ''' </summary>
    Private Sub FineAnimazione1()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            attesa.Stop()
            delay.Interval = New TimeSpan(0, 0, 0, 1)

            ' The first two phases remove only their block; the last removes the whole panel,
            ' matching the full entry of phase 0.
            Select Case m_fase

                Case 0
                    p_gestore.GestInterfacce.Orsocopo.Animazione(Oroscopo.e_animazione.e_uscita)

                Case 1
                    p_gestore.GestInterfacce.Orsocopo.Animazione(Oroscopo.e_animazione.e_uscita)

                Case 2
                    p_gestore.GestInterfacce.Orsocopo.Animazione(Oroscopo.e_animazione.e_uscita_totale)

            End Select

            ' Advanced after the switch so the switch still sees the ending phase; 2 becomes 3,
            ' which ends the sequence.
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

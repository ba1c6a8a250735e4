' Shows a news web page for a set time and then hands control back to the slide sequence.
' AvviaAnimazione stores the link, and InizioAnimazione1 creates the News object and a single
' DispatcherTimer. Animazione1 then navigates to the link and starts the timer, whose interval is
' GestioneSlide.NewsTempo seconds. On the tick, FineAnimazione1 stops the timer, removes the page
' and calls CaricaInizioSlide. InizioAnimazioneVideo is a separate entry point that loads the news
' video through a Video object and does not use the timer.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Media.Animation


Namespace GestioneAnimazioni
Public Class AnimazioneNews

    'Definizione della classe
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    'Timers
    Private attesa As DispatcherTimer

    Private m_news As BradeNor.GestoreContenutiEsterni.News
    Private m_video As BradeNor.GestoreContenutiEsterni.Video

    'PARAMETRI PER L'ANIMAZIONE SELEZIONATA
    Private m_link As String

#Region "Metodi pubblici"

    Public Enum e_animazioni
        e_animazione1
    End Enum

    ''' <summary>
    ''' Stores the link and starts the chosen display. Exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub AvviaAnimazione(ByVal anim As e_animazioni, ByVal _link As String)

        Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

        Try

            ' Stored first because Animazione1 navigates to m_link straight away.
            m_link = _link

            Select Case anim

                Case e_animazioni.e_animazione1
                    InizioAnimazione1()

            End Select

        Catch ex As Exception
            Dim er As New Comunicazione.Errori
            er.RegistraErrore(ex.ToString, NomeMetodo)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the video path from configuration and loads it as news content. Failures are only
    ''' logged.
    ''' </summary>
    Public Sub InizioAnimazioneVideo()

        Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

        Try
            m_video = New BradeNor.GestoreContenutiEsterni.Video()
            ' The folder and the file name are joined without a separator, so the path is complete
            ' only if Movies ends with one.
            Dim percorso As String = p_gestore.Percorsi.Movies & p_gestore.FileVideo.News
            m_video.CaricaVideo(percorso, GestoreContenutiEsterni.Video.e_contenuto.e_news)
        Catch ex As Exception
            Dim er As New Comunicazione.Errori
            er.RegistraErrore(ex.ToString, NomeMetodo)
        End Try

    End Sub

    ''' <summary>
    ''' Needs InizioAnimazione1 to have run, because m_news and attesa are created only there.
    ''' </summary>
    Public Sub Dispose()

        Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

        Try
            m_news.Dispose()
            m_news = Nothing
            attesa.Stop()
            attesa = Nothing
        Catch ex As Exception
            Dim er As New Comunicazione.Errori
            er.RegistraErrore(ex.ToString, NomeMetodo)
        End Try

    End Sub

#End Region

#Region "Metodi provati ---> NON TOCCO a meno di necessità!!"

    Private Sub InizioAnimazione1()

        Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

        Try
            m_news = New BradeNor.GestoreContenutiEsterni.News()
            attesa = New DispatcherTimer()
            ' The tick ends the page display. No second timer exists, so the page is shown once
            ' per start.
            AddHandler attesa.Tick, AddressOf FineAnimazione1
            Animazione1()
        Catch ex As Exception
            Dim er As New Comunicazione.Errori
            er.RegistraErrore(ex.ToString, NomeMetodo)
        End Try

    End Sub

    Private Sub Animazione1()

        Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

        Try
            ' Four-argument TimeSpan is days, hours, minutes, seconds, so NewsTempo is a number of
            ' seconds.
            attesa.Interval = New TimeSpan(0, 0, 0, p_gestore.GestioneSlide.NewsTempo)
            m_news.NavigaSito(m_link)
            ' Started after navigation begins, so the display time runs from the request for the
            ' page.
            attesa.Start()
        Catch ex As Exception
            Dim er As New Comunicazione.Errori
            er.RegistraErrore(ex.ToString, NomeMetodo)
        End Try

    End Sub

    Private Sub FineAnimazione1()

        Dim MetodoCorrente As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim NomeMetodo As String = m_nomeclasse & "." & MetodoCorrente

        Try
            ' Stopped first so the repeating timer does not end the page a second time.
            attesa.Stop()
            m_news.TogliPageNews()
            ' Returns control to the start of the slide sequence.
            p_gestore.GestioneSlide.CaricaInizioSlide()
        Catch ex As Exception
            Dim er As New Comunicazione.Errori
            er.RegistraErrore(ex.ToString, NomeMetodo)
        End Try

    End Sub

#End Region

End Class
End Namespace

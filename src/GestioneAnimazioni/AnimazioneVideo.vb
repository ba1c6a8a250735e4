' Plays a custom video named by the caller. The start method stores the name, and the chain of
' entry methods loads the file with that name from the VideoP folder as generic content. No timers
' are involved: the video ends only when FineAnimazioneVideo is called from outside, which removes
' the video page and loads the next slide start. Each method logs its own errors and does not
' rethrow them.
Imports BradeNor.Comunicazione
Imports BradeNor.GestoreContenutiEsterni

Namespace GestioneAnimazioni
Public Class AnimazioneVideo

    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    Private m_video As GestoreContenutiEsterni.Video
    ''' <summary>
    ''' File name without its extension; AvviaAnimazione sets it and the path builder reads it.
    ''' </summary>
    Private m_source As String
    Dim m_fase As Byte

    Enum e_animazioni
        e_animazione1
    End Enum

    ''' <summary>
    ''' Stores the name before dispatching so the path can be built from it; the only sequence goes
    ''' straight to loading the video.
    ''' </summary>
    Public Sub AvviaAnimazione(ByVal anim As e_animazioni, ByVal _source As String)

        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_source = _source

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

#Region "Animazione 1 - Video Personalizzato"

    Public Sub InizioAnimazioneVideo()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try

            m_video = New GestoreContenutiEsterni.Video

            ' For a source of "promo", the path is the base directory, then VideoP\, then
            ' promo.wmv; a name that already ends in .wmv gets the extension twice.
            Dim playList As String = p_gestore.Percorsi.Video + m_source + ".wmv"

            m_video.CaricaVideo(playList, GestoreContenutiEsterni.Video.e_contenuto.e_generico)

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

    ''' <summary>
    ''' InizioAnimazioneVideo must have run first; otherwise m_video is Nothing, the call throws,
    ''' the error is logged and the next slide start is not loaded.
    ''' </summary>
    Public Sub FineAnimazioneVideo()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try

            m_video.TogliPageVideo()

            p_gestore.GestioneSlide.CaricaInizioSlide()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub

#Region "Dispose"
    ''' <summary>
    ''' Before any video has been loaded, m_video is Nothing, so the call throws and the catch logs
    ''' it.
    ''' </summary>
    Public Sub Dispose()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try
            m_video.Dispose()
            m_video = Nothing

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub
#End Region

    Private Sub InizioAnimazione1()

        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try

            Animazione1()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try
    End Sub


    Private Sub Animazione1()
        Dim nf As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim n_metodo As String = m_nomeclasse + "." + nf

        Try

            InizioAnimazioneVideo()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, n_metodo)
        End Try

    End Sub

#End Region

#End Region

End Class
End Namespace

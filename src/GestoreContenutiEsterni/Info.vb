Imports System.Windows.Threading
Imports BradeNor.GestioneAnimazioni


Namespace GestoreContenutiEsterni
    ''' <summary>
    ''' Starts the info animation with the list already held by GestioneSlide.Info. Nothing is
    ''' downloaded here.
    ''' </summary>
    Public Class Info
        Private m_nomeclasse As String              'variabile contenente il namespace e il nome della classe
        Private m_link As String                    'variabile contenente il link all'xml
        Private m_perc As String                    'variabile contenente il percorso dell'xml locale
        Private m_tmp_perc As String                'variabile contenete il percorso dell'xml temporaneo
        Private m_animazione As AnimazioneInfo      'variabile contenente le logiche di animazione.

        Public Sub New()
            'imposto il nome della classe
            m_nomeclasse = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
        End Sub

        ''' <summary>
        ''' Always uses e_animazione1. The list is read at call time, so changes made to it later
        ''' are not seen by this call.
        ''' </summary>
        Public Sub InizioAnimazioneInfo()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                'istanzio l'oggetto contente le logiche di animazione
                m_animazione = New AnimazioneInfo
                'prendo la lista delle info
                Dim notizie As GestioneDati.ListInfo = Generale.p_gestore.GestioneSlide.Info
                'avvio l'animazione
                m_animazione.AvviaAnimazione(AnimazioneInfo.e_animazioni.e_animazione1, notizie)
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        ''' <summary>
        ''' The field is reset to Nothing, so a second call does nothing.
        ''' </summary>
        Public Sub Dispose()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                If m_animazione IsNot Nothing Then
                    m_animazione.Dispose()
                End If
                m_animazione = Nothing
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub
    End Class
End Namespace

' Shows a news panel with two text lines, a source line (txtFonte) and an image (imgNews), each
' filled by its own public setter. Set Larghezza and Altezza before calling AdattaGrandezza, which
' scales the control against a 700 by 132 base; GrandezzaFont applies the size setting from
' Generale.p_gestore to both text lines. Animazione runs one storyboard at a time from the
' control's resources and keeps it in m_animazione for StopAnimazione and Dispose. Each method
' logs any exception through Comunicazione.Errori under a "Class.Method" subject instead of
' letting it escape.
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Partial Public Class RSS2

#Region "Dichiarazioni"

    ''' <summary>
    ''' Evaluated in the constructor, so ReflectedType names this class and builds the prefix of
    ''' each logged subject.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    ''' <summary>
    ''' Used as an index into m_lista_animazioni; adding a value means adding a key at the matching
    ''' position.
    ''' </summary>
    Enum e_animazione
        e_entrata
        e_uscita
        e_entrata_al_scorre
    End Enum

    ''' <summary>
    ''' Private here, so callers can affect the storyboard only through Animazione, StopAnimazione
    ''' and Dispose.
    ''' </summary>
    Private m_animazione As Storyboard
    Dim m_lista_animazioni As String() = { _
                                   "entrata",
                                   "uscita",
                                   "entrata_al_scorre"}

    Private m_larghezza As Single
    Public Property Larghezza() As Single
        Set(ByVal value As Single)
            Me.m_larghezza = value
        End Set
        Get
            Return Me.m_larghezza
        End Get
    End Property

    Private m_altezza As Single
    Public Property Altezza() As Single
        Set(ByVal value As Single)
            Me.m_altezza = value
        End Set
        Get
            Return Me.m_altezza
        End Get
    End Property

#End Region

#Region "Metodi"

    Public Sub AdattaGrandezza()
        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo
        Try
            ' Both sizes must be positive, otherwise the transform is left unchanged. For example,
            ' 1400 by 264 gives ScaleTransform(2, 2), and 350 by 132 gives (0.5, 1), which
            ' squeezes the panel horizontally only.
            If m_larghezza > 0 And m_altezza > 0 Then
                Dim trasformata As New ScaleTransform(m_larghezza / 700, m_altezza / 132)
                Me.LayoutTransform = trasformata
            End If

        Catch ex As Exception
            Dim gestoreErrori As New Comunicazione.Errori
            gestoreErrori.RegistraErrore(ex.ToString, _soggettodebug)
        End Try
    End Sub

    Public Sub GrandezzaFont()
        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo
        Try
            ' 1, 2 and 3 select 17.333, 21.333 and 24.333; any other value gives 16.
            Select Case Generale.p_gestore.Imp.DimRigaRSS
                Case 1
                    txtNotizia.FontSize = 17.333
                    txtNotizia2.FontSize = 17.333
                Case 2
                    txtNotizia.FontSize = 21.333
                    txtNotizia2.FontSize = 21.333
                Case 3
                    txtNotizia.FontSize = 24.333
                    txtNotizia2.FontSize = 24.333
                Case Else
                    txtNotizia.FontSize = 16
                    txtNotizia2.FontSize = 16
            End Select

        Catch ex As Exception
            Dim gestoreErrori As New Comunicazione.Errori
            gestoreErrori.RegistraErrore(ex.ToString, _soggettodebug)
        End Try
    End Sub

    Public Sub Animazione(ByVal _animazione As e_animazione)

        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo

        Try
            ' Stopping first means calling Animazione twice in a row restarts cleanly instead of
            ' overlapping two storyboards.
            If Not m_animazione Is Nothing Then
                m_animazione.Stop()
            End If
            ' The enum's integer value picks the key, e.g. e_entrata_al_scorre (2) gives
            ' "entrata_al_scorre". If no resource has that key, DirectCast of Nothing yields
            ' Nothing and nothing begins.
            m_animazione = DirectCast(Me.Resources(Me.m_lista_animazioni(_animazione)), Storyboard)
            If Not m_animazione Is Nothing Then
                m_animazione.Begin()
            End If
        Catch ex As Exception
            Dim gestoreErrori As New Comunicazione.Errori
            gestoreErrori.RegistraErrore(ex.ToString, _soggettodebug)
        End Try

    End Sub

    Public Sub CambiaNotizia(ByVal _source As String)
        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo

        Try
            ' If the element is Nothing, the text is dropped without an error.
            If Not txtNotizia Is Nothing Then
                txtNotizia.Text = _source
            End If
        Catch ex As Exception
            Dim gestoreErrori As New Comunicazione.Errori
            gestoreErrori.RegistraErrore(ex.ToString, _soggettodebug)
        End Try
    End Sub

    Public Sub CambiaNotizia2(ByVal _source As String)
        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo

        Try
            If Not txtNotizia2 Is Nothing Then
                txtNotizia2.Text = _source
            End If
        Catch ex As Exception
            Dim gestoreErrori As New Comunicazione.Errori
            gestoreErrori.RegistraErrore(ex.ToString, _soggettodebug)
        End Try
    End Sub

    Public Sub CambiaFonte(ByVal _source As String)
        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo

        Try
            ' The source line is separate from the two news lines, so it can change on its own.
            If Not txtFonte Is Nothing Then
                txtFonte.Text = _source
            End If
        Catch ex As Exception
            Dim gestoreErrori As New Comunicazione.Errori
            gestoreErrori.RegistraErrore(ex.ToString, _soggettodebug)
        End Try
    End Sub

    Public Sub CambiaLogo(ByVal _source As String)
        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo

        Try
            If Not imgNews Is Nothing Then
                ' The string is handed to Generale.CreaBitmapImage, and the result replaces the
                ' current image. A failure there is logged and leaves the previous image in place.
                imgNews.Source = Generale.CreaBitmapImage(_source, False, False, False)
            End If
        Catch ex As Exception
            Dim gestoreErrori As New Comunicazione.Errori
            gestoreErrori.RegistraErrore(ex.ToString, _soggettodebug)
        End Try
    End Sub

    Public Sub StopAnimazione()
        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo

        Try
            ' The condition needs both text elements as well as a storyboard, and it keeps
            ' m_animazione so a later Animazione call can stop it again.
            If Not txtNotizia Is Nothing And Not txtNotizia2 Is Nothing And Not m_animazione Is Nothing Then
                m_animazione.Stop()
            End If
        Catch ex As Exception
            Dim gestoreErrori As New Comunicazione.Errori
            gestoreErrori.RegistraErrore(ex.ToString, _soggettodebug)
        End Try
    End Sub

    Public Sub Dispose()
        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo

        Try
            ' Stops the storyboard and drops the reference. A later Animazione call can still look
            ' up and start a fresh one.
            If Not Me.m_animazione Is Nothing Then
                m_animazione.Stop()
                m_animazione = Nothing
            End If
        Catch ex As Exception
            Dim gestoreErrori As New Comunicazione.Errori
            gestoreErrori.RegistraErrore(ex.ToString, _soggettodebug)
        End Try
    End Sub

#End Region

End Class

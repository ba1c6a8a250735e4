' Shows a strip with two text lines, txtNotizia and txtNotizia2, driven from outside through
' public methods. Set Larghezza and Altezza before calling AdattaGrandezza, which scales the whole
' control; GrandezzaFont sizes both lines from a setting read through Generale.p_gestore.
' Animazione keeps one resource storyboard in m_animazione, which StopAnimazione and Dispose later
' stop. Each method catches any exception and passes it to Comunicazione.Errori.RegistraErrore
' under a "Class.Method" subject.
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Partial Public Class RSS

#Region "Dichiarazioni"

    ''' <summary>
    ''' Runs as an instance initializer, so GetCurrentMethod is the constructor and ReflectedType is
    ''' this class; its full name prefixes every logged subject.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    ''' <summary>
    ''' The values 0, 1 and 2 index m_lista_animazioni, so both lists must keep the same order and
    ''' length.
    ''' </summary>
    Enum e_animazione
        e_entrata
        e_uscita
        e_entrata_al_scorre
    End Enum

    ''' <summary>
    ''' The storyboard started last; each Animazione call replaces it and Dispose clears it.
    ''' </summary>
    Public m_animazione As Storyboard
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
            ' If either size is zero or negative, the current LayoutTransform is left as it is.
            ' For example, 1920 by 75 gives ScaleTransform(1.875, 1.5) against the 1024 by 50
            ' base.
            If m_larghezza > 0 And m_altezza > 0 Then
                Dim trasformata As New ScaleTransform(m_larghezza / 1024, m_altezza / 50)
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
            ' Values 1 to 3 pick larger sizes; any other value, including 0, falls back to 16.
            ' Each branch gives both lines the same size.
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
            ' Stopping the previous storyboard first keeps two animations from running on the same
            ' elements.
            If Not m_animazione Is Nothing Then
                m_animazione.Stop()
            End If
            ' For example, e_uscita (1) looks up the "uscita" resource. A missing key yields
            ' Nothing, so nothing begins and m_animazione is left empty. An out-of-range value
            ' throws and is logged.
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

    Public Sub StopAnimazione()
        Dim _nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim _soggettodebug As String = Me.m_nomeclasse & "." & _nomemetodo

        Try
            ' Stops the storyboard but keeps the reference, so a later Animazione call can still
            ' stop it.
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
            ' Clears the reference, so StopAnimazione does nothing until Animazione starts another
            ' storyboard.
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

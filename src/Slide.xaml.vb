' Shows a slide page with a primary picture, a secondary picture and a logo, and plays storyboards
' defined in the page resources. Callers set Larghezza and Altezza and then call AdattaGrandezza
' to size the page. They load pictures with CambiaImmagine and CambiaImmagineSecondaria and start
' a transition with Animazione. Animazione keeps the running storyboard in m_animazione so
' StopAnimazione and Dispose can halt it. Every public method traps its own exceptions and logs
' them through Comunicazione.Errori with a "FullClassName.MethodName" label, so errors never reach
' the caller.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation

Partial Public Class Slide
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Full name of this class, read by reflection and used as the prefix of every error label.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName()
    ''' <summary>
    ''' The storyboard currently playing. It stays Nothing until Animazione finds one, and Dispose
    ''' sets it back to Nothing.
    ''' </summary>
    Private m_animazione As Storyboard = Nothing
    ''' <summary>
    ''' Resource keys of the storyboards. An e_animazione value is used directly as the index into
    ''' this array, so e_entrata (0) picks entrata and e_entrata_bs_sx (5) picks entrata_bs_sx.
    ''' </summary>
    Private m_lista_animazioni() As String = {"entrata", _
                                            "uscita", _
                                            "entrata_al_sx", _
                                            "entrata_al_dx", _
                                            "entrata_bs_dx", _
                                            "entrata_bs_sx"}
    Public Enum e_animazione
        e_entrata = 0
        e_uscita = 1
        e_entrata_al_sx = 2
        e_entrata_al_dx = 3
        e_entrata_bs_dx = 4
        e_entrata_bs_sx = 5
        e_entrata_sx = 6

    End Enum
    Private m_larghezza As Single
    Public Property Larghezza() As Single
        Get
            Return m_larghezza
        End Get
        Set(ByVal value As Single)
            m_larghezza = value
        End Set
    End Property
    Private m_altezza As Single
    Public Property Altezza() As Single
        Get
            Return m_altezza
        End Get
        Set(ByVal value As Single)
            m_altezza = value
        End Set
    End Property
    ''' <summary>
    ''' Copies the stored size onto the page. A value of zero or less leaves that dimension
    ''' unchanged, so a caller can set only one of the two.
    ''' </summary>
    Public Sub AdattaGrandezza()
        Dim m_nome_funzione As String = System.Reflection.MethodBase.GetCurrentMethod().Name()
        Dim m_messaggio_errore As String = m_nomeclasse & "." & m_nome_funzione
        Try
            If m_larghezza > 0 Then
                Me.Width = m_larghezza
            End If
            If m_altezza > 0 Then
                Me.Height = m_altezza
            End If
        Catch ex As Exception
            Dim objErrori As New Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString(), m_messaggio_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the logo whose path is in p_gestore.Imp.LogoSlide, and leaves imgLogo untouched when
    ''' the path is Nothing or empty. Width and height both take GrandezzaLogo, and Stretch.Uniform
    ''' fits the picture inside that square without distorting it.
    ''' </summary>
    Public Sub CaricaLogo()
        Dim m_nome_funzione As String = System.Reflection.MethodBase.GetCurrentMethod().Name()
        Dim m_messaggio_errore As String = m_nomeclasse & "." & m_nome_funzione
        Try
            If p_gestore.Imp.LogoSlide IsNot Nothing Then
                If p_gestore.Imp.LogoSlide <> "" Then
                    imgLogo.Source = CreaBitmapImage(p_gestore.Imp.LogoSlide, True, False, False)
                    imgLogo.Width = p_gestore.Imp.GrandezzaLogo
                    imgLogo.Height = p_gestore.Imp.GrandezzaLogo
                    imgLogo.Margin = New Thickness(0, 0, 0, 0)
                    imgLogo.Stretch = Stretch.Uniform
                End If
            End If
        Catch ex As Exception
            Dim objErrori As New Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString(), m_messaggio_errore)
        End Try
    End Sub
    Public Sub ClearSlide()
        Dim m_nome_funzione As String = System.Reflection.MethodBase.GetCurrentMethod().Name()
        Dim m_messaggio_errore As String = m_nomeclasse & "." & m_nome_funzione
        Try
            Me.imgSlide.Source = Nothing
            Me.imgSlide2.Source = Nothing
        Catch ex As Exception
            Dim objErrori As New Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString(), m_messaggio_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Stops the previous storyboard before starting the new one, so two transitions never drive
    ''' the same elements at the same time. For example, e_uscita (1) selects the key uscita.
    ''' </summary>
    Public Sub Animazione(ByVal _animazione As e_animazione)
        Dim m_nome_funzione As String = System.Reflection.MethodBase.GetCurrentMethod().Name()
        Dim m_messaggio_errore As String = m_nomeclasse & "." & m_nome_funzione
        Try
            If m_animazione IsNot Nothing Then
                m_animazione.Stop()
            End If
            ' When the key is not defined in the page's own resources the indexer yields Nothing,
            ' and the check below then skips Begin.
            m_animazione = Me.Resources(m_lista_animazioni(_animazione))

            If m_animazione IsNot Nothing Then
                m_animazione.Begin()
            End If
        Catch ex As Exception
            Dim objErrori As New Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString(), m_messaggio_errore)
        End Try
    End Sub
    ''' <summary>
    ''' If loading fails, the assignment does not happen, so the previous picture stays and the
    ''' error is logged.
    ''' </summary>
    Public Sub CambiaImmagine(ByVal _source As String)
        Dim m_nome_funzione As String = System.Reflection.MethodBase.GetCurrentMethod().Name()
        Dim m_messaggio_errore As String = m_nomeclasse & "." & m_nome_funzione
        Try
            If imgSlide IsNot Nothing Then
                imgSlide.Source = CreaBitmapImage(_source, True, False, False)
            End If
        Catch ex As Exception
            Dim objErrori As New Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString(), m_messaggio_errore)
        End Try
    End Sub
    Public Sub CambiaImmagineSecondaria(ByVal _source As String)
        Dim m_nome_funzione As String = System.Reflection.MethodBase.GetCurrentMethod().Name()
        Dim m_messaggio_errore As String = m_nomeclasse & "." & m_nome_funzione
        Try

            If imgSlide IsNot Nothing Then
                imgSlide2.Source = CreaBitmapImage(_source, True, False, False)
            End If
        Catch ex As Exception
            Dim objErrori As New Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString(), m_messaggio_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Halts the current storyboard, restores the primary picture to full opacity and puts the grid
    ''' back at z-index 0, wherever the animation stopped. It does nothing if either picture or the
    ''' storyboard is missing.
    ''' </summary>
    Public Sub StopAnimazione()
        Dim m_nome_funzione As String = System.Reflection.MethodBase.GetCurrentMethod().Name()
        Dim m_messaggio_errore As String = m_nomeclasse & "." & m_nome_funzione
        Try
            If imgSlide IsNot Nothing And imgSlide2 IsNot Nothing And m_animazione IsNot Nothing Then
                m_animazione.Stop()
                imgSlide.Opacity = 1
                Panel.SetZIndex(grdGrid, 0)
            End If
        Catch ex As Exception
            Dim objErrori As New Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString(), m_messaggio_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Clearing the field means a later StopAnimazione does nothing until Animazione runs again.
    ''' </summary>
    Public Sub Dispose()
        Dim m_nome_funzione As String = System.Reflection.MethodBase.GetCurrentMethod().Name()
        Dim m_messaggio_errore As String = m_nomeclasse & "." & m_nome_funzione

        Try
            If m_animazione IsNot Nothing Then
                m_animazione.Stop()
                m_animazione = Nothing
            End If

        Catch ex As Exception
            Dim objErrori As New Comunicazione.Errori
            objErrori.RegistraErrore(ex.ToString(), m_messaggio_errore)
        End Try
    End Sub
End Class

' Shows one image and one caption on a page that can be scaled to a target size and animated in or
' out. The caller sets Larghezza and Altezza before calling AdattaGrandezza. CambiaInfo fills
' imgFoto and txtTesto. Animazione, StopAnimazione and Dispose all work on the single storyboard
' held in m_animazione, so starting one animation first stops the previous one. Every public
' routine catches its own exceptions and logs them through Comunicazione.Errori, labelled with the
' class and method name.
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Partial Public Class Info
    Inherits Page

    ''' <summary>
    ''' The full type name is found by reflection and put in front of each method name in error
    ''' logs.
    ''' </summary>
    Private m_nomeclasse As String = MethodBase.GetCurrentMethod().ReflectedType.FullName

    Private m_animazione As Storyboard
    ''' <summary>
    ''' This is indexed by the e_animazione value, so the order must match the enum: 0 gives the
    ''' "entrata" resource key and 1 gives "uscita".
    ''' </summary>
    Private m_lista_animazioni As String() = New String() {"entrata", "uscita"}
    'variabili private dimensioni
    Private m_larghezza As Single
    Private m_altezza As Single

    'costruttore
    Public Sub New()
        InitializeComponent()
    End Sub
#Region "Proprieta"
    Public Property Larghezza() As Single
        Set(ByVal value As Single)
            m_larghezza = value
        End Set
        Get
            Return m_larghezza
        End Get
    End Property

    Public Property Altezza() As Single
        Set(ByVal value As Single)
            m_altezza = value
        End Set
        Get
            Return m_altezza
        End Get
    End Property

#End Region

#Region "Funzioni/Sub"
    Public Sub AdattaGrandezza()
        Dim _method_name As String = MethodBase.GetCurrentMethod().Name
        Dim _descr_method As String = m_nomeclasse + "." + _method_name
        Try
            ' Both sizes must be positive; otherwise the current LayoutTransform is left
            ' unchanged. "And" evaluates both sides, which is harmless here.
            If m_larghezza > 0 And m_altezza > 0 Then
                ' The scale is relative to a 1024 x 93 layout. For example, Larghezza 512 and
                ' Altezza 186 give factors of 0.5 and 2.0.
                Dim _sk As New ScaleTransform(m_larghezza / 1024.0, m_altezza / 93.0)
                Me.LayoutTransform = _sk
            End If
        Catch ex As Exception
            Dim objerror As New Comunicazione.Errori
            objerror.RegistraErrore(ex.ToString, _descr_method)
        End Try
    End Sub

    Public Sub CambiaInfo(ByVal _img As String, ByVal _testo As String)
        Dim _method_name As String = MethodBase.GetCurrentMethod().Name
        Dim _descr_method As String = m_nomeclasse + "." + _method_name
        Try
            ' The folder and file name are joined by plain concatenation, with no separator added.
            Dim _path_complete As String = p_gestore.Percorsi.Foto + _img
            ' In promo mode the name is passed straight to CreaBitmapImage without any existence
            ' check. Otherwise the full disk path is used.
            If p_gestore.GestioneSlide.Info.IoPromo = True Then
                'Leggo l'immagine dalla risorse
                If imgFoto IsNot Nothing Then _
                imgFoto.Source = Generale.CreaBitmapImage(_img, False, True, False)

            Else
                ' If the file is missing, the image shown before is kept.
                If imgFoto IsNot Nothing And IO.File.Exists(_path_complete) Then _
                    imgFoto.Source = Generale.CreaBitmapImage(p_gestore.Percorsi.Foto + _img, False, True, False)
            End If
            ' The caption is updated whatever happened with the image.
            If txtTesto IsNot Nothing Then txtTesto.Text = _testo

        Catch ex As Exception
            Dim objerror As New Comunicazione.Errori
            objerror.RegistraErrore(ex.ToString, _descr_method)
        End Try
    End Sub
    'Funzioni di animazione
    Public Enum e_animazione
        e_entrata = 0
        e_uscita = 1
    End Enum

    Public Sub Animazione(ByVal _animazione As e_animazione)
        Dim _method_name As String = MethodBase.GetCurrentMethod().Name
        Dim _descr_method As String = m_nomeclasse + "." + _method_name
        Try
            ' The running storyboard is stopped before the reference is replaced, so it cannot
            ' keep playing untracked.
            If m_animazione IsNot Nothing Then m_animazione.Stop()
            ' A missing resource key gives Nothing, so Begin is skipped. An out-of-range enum
            ' value throws on the array index and is logged.
            m_animazione = CType(Me.Resources(m_lista_animazioni(_animazione)), Storyboard)
            If m_animazione IsNot Nothing Then m_animazione.Begin()
        Catch ex As Exception
            Dim objerror As New Comunicazione.Errori
            objerror.RegistraErrore(ex.ToString, _descr_method)
        End Try
    End Sub

    Public Sub StopAnimazione()
        Dim _method_name As String = MethodBase.GetCurrentMethod().Name
        Dim _descr_method As String = m_nomeclasse + "." + _method_name
        Try
            ' This only stops when grdInfo is also present.
            If grdInfo IsNot Nothing And m_animazione IsNot Nothing Then m_animazione.Stop()

        Catch ex As Exception
            Dim objerror As New Comunicazione.Errori
            objerror.RegistraErrore(ex.ToString, _descr_method)
        End Try
    End Sub

    ''' <summary>
    ''' The storyboard is stopped and its reference dropped, so a later Animazione call starts
    ''' fresh.
    ''' </summary>
    Public Sub Dispose()
        Dim _method_name As String = MethodBase.GetCurrentMethod().Name
        Dim _descr_method As String = m_nomeclasse + "." + _method_name
        Try
            If m_animazione IsNot Nothing Then
                m_animazione.Stop()
                m_animazione = Nothing
            End If
        Catch ex As Exception
            Dim objerror As New Comunicazione.Errori
            objerror.RegistraErrore(ex.ToString, _descr_method)
        End Try
    End Sub
#End Region
End Class

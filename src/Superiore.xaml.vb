''' <summary>
''' Sizes this control and its content from a stored width and height. Callers set Larghezza and
''' Altezza, then call AdattaGrandezza, which copies both onto the control and grdBlocco. When both
''' are positive, it also scales grdFondo horizontally by width over a reference of 1024, or 714
''' when p_gestore.Imp.Layout is 2, and vertically by height over 70. For example, 2048 by 140
''' outside layout 2 gives a 2 by 2 scale. CambiaNome writes the text into txtNome when it exists.
''' Each method logs exceptions through Comunicazione.Errori, tagged with class and method name,
''' instead of rethrowing them.
''' </summary>
Public Class Superiore
    'SE CAMBI NOME o CLASSE DI QUESTO MODULO ASSICURATI DI PROPAGARE LE 
    'MODIFICHE IN TUTTE LE ALTRE CLASSI
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    Private m_larghezza As Single
    Private m_altezza As Single

    'LARGHEZZA
    Public Property Larghezza() As Single
        Get
            Return Me.m_larghezza
        End Get
        Set(ByVal _larg As Single)
            Me.m_larghezza = _larg
        End Set
    End Property

    'ALTEZZA
    Public Property Altezza() As Single
        Get
            Return Me.m_altezza
        End Get
        Set(ByVal _alt As Single)
            Me.m_altezza = _alt
        End Set
    End Property

    'Permette alla finestra di adattarsi 
    Public Sub AdattaGrandezza()
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo

        Try
            Dim media_width As Double = 1024
            If p_gestore.Imp.Layout = 2 Then media_width = 714

            Me.grdBlocco.Width = Me.m_larghezza
            Me.grdBlocco.Height = Me.m_altezza

            Me.Width = Me.m_larghezza
            Me.Height = Me.m_altezza

            If Me.m_larghezza > 0 And Me.m_altezza > 0 Then
                Dim scala_orizzontale As Double = Me.m_larghezza / media_width
                Dim scala_verticale As Double = Me.m_altezza / 70

                Dim newScaleTransform As New System.Windows.Media.ScaleTransform(scala_orizzontale, scala_verticale)
                Me.grdFondo.LayoutTransform = newScaleTransform
                Me.grdFondo.UpdateLayout()
            End If

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try

    End Sub

    Public Sub CambiaNome(ByVal _nome As String)
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo

        Try
            If Not txtNome Is Nothing Then
                txtNome.Text = _nome
            End If
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try

    End Sub

End Class

' Page that shows four entries at a time, each with a title, a text and an image, and plays
' storyboard animations stored in its resources. Callers set Larghezza and Altezza and then call
' AdattaGrandezza to fit the page to that area. VisualizzaSegni picks one column of the shared
' Segni table and uses each name in it both as a key into the supplied list and as an image file
' name. Animazione keeps one storyboard at a time in m_animazione, which Dispose stops and
' releases. Each method logs exceptions through Comunicazione.Errori, tagged with class and method
' name, instead of raising them.
Partial Public Class Oroscopo
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Each value is used as the column index into the Segni table, so the member order selects the
    ''' column.
    ''' </summary>
    Enum e_segni
        e_blocco1
        e_blocco2
        e_blocco3
    End Enum

    ''' <summary>
    ''' Each value indexes the resource key array in Animazione, so the member order must match that
    ''' array.
    ''' </summary>
    Enum e_animazione
        e_entrata
        e_uscita
        e_entrata_totale
        e_uscita_totale
    End Enum

    ''' <summary>
    ''' Full type name, joined with the method name to label logged errors.
    ''' </summary>
    Private m_nomeclasse As String = Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    ''' <summary>
    ''' Storyboard last started, kept so the next call or Dispose can stop it.
    ''' </summary>
    Private m_animazione As System.Windows.Media.Animation.Storyboard
    Private m_larghezza As Single
    Private m_altezza As Single

    Public Sub New()
        ' Chiamata richiesta dalla finestra di progettazione.
        Me.InitializeComponent()
    End Sub

    Public Property Larghezza() As Single
        Get
            Return Me.m_larghezza
        End Get
        Set(ByVal value As Single)
            Me.m_larghezza = value
        End Set
    End Property

    Public Property Altezza() As Single
        Get
            Return Me.m_altezza
        End Get
        Set(ByVal value As Single)
            Me.m_altezza = value
        End Set
    End Property

    Public Sub AdattaGrandezza()
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome As String = Me.m_nomeclasse & "." & metodo

        Try
            ' Up to 1024 wide the page is scaled from a 1024 by 760 base; wider areas resize it
            ' instead. For example, 800 by 600 gives factors 0.78125 and about 0.789.
            If Me.m_larghezza <= 1024.0 Then
                ' Both sizes must be positive, otherwise no transform is set and the page keeps
                ' its current scale.
                If Me.m_larghezza > 0 And Me.m_altezza > 0 Then
                    Dim scale As New System.Windows.Media.ScaleTransform(Me.m_larghezza / 1024.0, Me.m_altezza / 760.0)
                    Me.LayoutTransform = scale
                End If
            Else
                ' Each dimension is applied only when positive, so a zero height leaves the
                ' current height unchanged.
                If Me.m_larghezza > 0 Then
                    Me.Width = Me.m_larghezza
                End If
                If Me.m_altezza > 0 Then
                    Me.Height = Me.m_altezza
                End If
            End If
        Catch ex As Exception
            Dim gestore_errori As New Comunicazione.Errori
            gestore_errori.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    'imposta l'animazione 
    '_animazione = specifica il tipo di animazione
    Public Sub Animazione(ByVal _animazione As e_animazione)
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome As String = Me.m_nomeclasse & "." & metodo
        Try
            ' Stopping the previous storyboard first keeps two animations from running on the page
            ' together.
            If Not Me.m_animazione Is Nothing Then
                Me.m_animazione.Stop()
            End If
            ' Keys are in the same order as e_animazione, so the enum value indexes them directly.
            Dim s As String() = {"entrata", "uscita", "entrata_totale", "uscita_totale"}
            ' A missing key yields Nothing and no animation starts; a resource that is not a
            ' Storyboard fails the assignment and is logged.
            Me.m_animazione = Me.Resources.Item(s(_animazione))
            If Not Me.m_animazione Is Nothing Then
                Me.m_animazione.Begin()
            End If

        Catch ex As System.Exception
            Dim gestore_errori As New Comunicazione.Errori
            gestore_errori.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    Public Sub VisualizzaSegni(ByVal _blocco As e_segni, ByVal _lista_oroscopo As GestioneDati.ListOroscopo)
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome As String = Me.m_nomeclasse & "." & metodo
        Try
            Me.grdNuvola.Visibility = System.Windows.Visibility.Collapsed

            ' Rows 0 to 3 of the chosen column hold the four names for this block.
            Dim segni As String(,) = Generale.p_gestore.TabelleOroscopo.Segni
            Dim chiavi(3) As String
            Dim valori(3) As String
            'ciclo for per popolare l'array delle chiavi e l'array dei valori
            Dim i As Integer
            For i = 0 To 3
                Dim val As String = segni(i, _blocco)
                chiavi(i) = val
                ' The name is the key into the list, and that entry supplies the text shown.
                valori(i) = _lista_oroscopo.Item(val)
            Next


            Me.txtTitolo1.Text = chiavi(0)
            Me.txtTitolo2.Text = chiavi(1)
            Me.txtTitolo3.Text = chiavi(2)
            Me.txtTitolo4.Text = chiavi(3)

            Me.txtTesto1.Text = valori(0)
            Me.txtTesto2.Text = valori(1)
            Me.txtTesto3.Text = valori(2)
            Me.txtTesto4.Text = valori(3)

            ' The image file is the lower-cased name, so each name needs a matching PNG under
            ' immagini/oroscopo.
            Me.imgSegno1.Source = Generale.CreaBitmapImage("pack://application:,,,/immagini/oroscopo/" & chiavi(0).ToLower & ".png", False, False, False)
            Me.imgSegno2.Source = Generale.CreaBitmapImage("pack://application:,,,/immagini/oroscopo/" & chiavi(1).ToLower & ".png", False, False, False)
            Me.imgSegno3.Source = Generale.CreaBitmapImage("pack://application:,,,/immagini/oroscopo/" & chiavi(2).ToLower & ".png", False, False, False)
            Me.imgSegno4.Source = Generale.CreaBitmapImage("pack://application:,,,/immagini/oroscopo/" & chiavi(3).ToLower & ".png", False, False, False)


        Catch ex As Exception
            Dim gestore_errori As New Comunicazione.Errori
            gestore_errori.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    Public Sub Dispose()
        Dim metodo As String = Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome As String = Me.m_nomeclasse & "." & metodo

        Try
            ' Clearing the field lets a later Animazione start fresh without stopping a released
            ' storyboard.
            If Not Me.m_animazione Is Nothing Then
                Me.m_animazione.Stop()
                Me.m_animazione = Nothing
            End If
        Catch ex As Exception
            Dim gestore_errori As New Comunicazione.Errori
            gestore_errori.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub
End Class

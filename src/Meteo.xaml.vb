' Code-behind for a weather page that shows one of four zone maps with a weather icon per city.
' The caller sets Larghezza and Altezza and then calls AdattaGrandezza to scale or size the page.
' CambiaZona picks the map style and shows one zone grid. ApplicaStiliIcone styles each city image
' from a weather list and updates the day label through CambiaGiorno. Animazione plays a
' storyboard taken from the page resources, and Dispose stops it. Every method apart from the
' constructor and properties logs any exception through Errori under "class.method" and does not
' rethrow it.
Imports System.Windows.Controls.Grid
Imports System.Windows.Media.Animation
Imports BradeNor.Comunicazione
Imports BradeNor.GestioneDati

Partial Public Class Meteo
#Region " dichiarazioni "
  'enumeratore dell'animazione da eseguire (le pagine che hanno possibilità di transizione)
  Public Enum e_animazione
    ''' <summary>
    ''' Each value is used as an index into the s_animazione key array in Animazione, so this order
    ''' must match that array.
    ''' </summary>
    e_entrata
    e_uscita
    e_entrata_mappa
    e_uscita_mappa
  End Enum


  'enumeratore della zona da visualizzare di questa pagina
  Public Enum e_zona
    ''' <summary>
    ''' Each value is an index both into grdParti.Children and into the zona name array in
    ''' CambiaZona, so all three orders must agree.
    ''' </summary>
    e_nord
    e_centro
    e_sud
    e_isole
  End Enum

  'enumeratore dei giorni
  Public Enum e_giorno
    ''' <summary>
    ''' e_oggi (0) and e_domani (1) index each city's weather value array.
    ''' </summary>
    e_oggi
    e_domani
  End Enum


  'variabile di classe per gestione errori
  Dim m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName
  'variabile di classe per gestione dell'animazione
  Private m_animazione As Storyboard

  ''' <summary>
  ''' Zero means unset, and AdattaGrandezza then skips that dimension.
  ''' </summary>
  Private m_larghezza As Single
  Private m_altezza As Single
#End Region

#Region " proprietà "
  Public Property Larghezza() As Single
    Get
      Return m_larghezza
    End Get
    Set(ByVal value As Single)
      m_larghezza = value
    End Set
  End Property
  Public Property Altezza() As Single
    Get
      Return m_altezza
    End Get
    Set(ByVal value As Single)
      m_altezza = value
    End Set
  End Property
#End Region

#Region " costruttore "
  Public Sub New()
    InitializeComponent()
  End Sub
#End Region

#Region " funzionalita "
  'adatta la pagina a una risoluzione a scelta fra:
  Public Sub AdattaGrandezza()
    'Res.Widescreen.1680.1050	1680	1050	16:10
    'Res.Widescreen.1440.900	1440	900	16:10
    'Res.Widescreen.1280.800	1280	800	16:10
    'Res.1024.768	1024	768
    'Res.800.600	    800	    600
    Dim __nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod.Name
    Dim __nomecompleto As String = m_nomeclasse & "." & __nomemetodo
    Try
      ' Small screens are scaled against a 1024x760 reference; for example, 800x600 gives a scale
      ' of 0.78125 by about 0.789. Wider screens set Width and Height directly.
      If (m_larghezza <= 1024) Then
        ' Both values must be positive, or no transform is applied.
        If m_larghezza > 0 And m_altezza > 0 Then
          Dim stile2 As ScaleTransform = New ScaleTransform(m_larghezza / 1024, m_altezza / 760)
          Me.LayoutTransform = stile2
        End If
      Else
        '512  altezza
        '670  larghezza
        If m_larghezza > 0 Then Me.Width = m_larghezza
        If m_altezza > 0 Then Me.Height = m_altezza
      End If
    Catch ex As Exception
      ' The exception is only logged, so the caller never learns that resizing failed.
      Dim _errore As New Errori
      _errore.RegistraErrore(ex.ToString, __nomecompleto)
    End Try
  End Sub

  'applica lo stile alle righe scritte della pagina
  Public Overloads Sub ApplicaStiliIcone(ByVal _listameteo As GestioneDati.ListMeteo, ByVal _zona As e_zona, ByVal _giorno As e_giorno)
    Dim __nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod.Name
    Dim __nomecompleto As String = m_nomeclasse & "." & __nomemetodo
    Try
      'In caso di allarme
      grdNuvola.Visibility = Windows.Visibility.Hidden

      ' Every child of the zone grid is cast to Image, so any other control throws and ends the
      ' loop.
      Dim griglia As Grid = Me.grdParti.Children(_zona)
      For n As Integer = 0 To griglia.Children.Count - 1 Step 1
        Dim immagine As Image = griglia.Children(n)
        ' The lookup key is the control name with underscores removed; for example, "a_b" becomes
        ' "ab".
        Dim nome_citta As String = immagine.Name.Replace("_", "")
        Dim valori_meteo() As String = _listameteo.Item(nome_citta)
        If Not valori_meteo Is Nothing Then
          ' At least two values are required so that both the today and tomorrow indexes exist.
          If (valori_meteo.Length > 1) Then
            Dim tempo As String = valori_meteo(_giorno)
            ' The label is rewritten once per city that has data, so it stays unchanged if no city
            ' has data.
            CambiaGiorno(_giorno)
            ' The style key is "stlImg" plus the upper-cased weather value; a missing key yields
            ' Nothing.
            Dim stile As Style = Me.Resources("stlImg" & tempo.ToUpper)
            immagine.Style = stile
          End If
        End If
      Next
    Catch ex As Exception
      Dim _errore As New Errori
      _errore.RegistraErrore(ex.ToString, __nomecompleto)
    End Try
  End Sub

#Region " gestione animazione "
  Private Sub CambiaGiorno(ByVal _giorno As e_giorno)
    Dim __nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod.Name
    Dim __nomecompleto As String = m_nomeclasse & "." & __nomemetodo
    Try
      'mi calcolo il numero del giorno da rappresentare nella scritta
      Dim giorni As String() = {"", "Lunedi", "Martedi", "Mercoledi", "Giovedi", "Venerdi", "Sabato", "Domenica"}
      Dim n_mese As Integer
      Dim n_giorno As Integer
      Dim s_data As String
      Select Case _giorno
        Case e_giorno.e_oggi
          ' n_mese holds the weekday number and n_giorno holds the day of the month.
          n_mese = DateTime.Now.DayOfWeek
          n_giorno = DateTime.Now.Day
        Case e_giorno.e_domani
          Dim data As DateTime = DateTime.Now.AddDays(1)
          n_mese = data.DayOfWeek
          n_giorno = data.Day
        ' This branch is reached only for a value outside the enum, and it shows the day of the
        ' year.
        Case Else
          n_mese = DateTime.Now.DayOfWeek
          n_giorno = DateTime.Now.DayOfYear
      End Select
      'la domenica vale 0
      If n_mese = 0 Then n_mese = 7

      ' For example, a Sunday the 14th gives 0→7, which produces "Domenica 14".
      s_data = giorni(n_mese) & " " & n_giorno.ToString
      lblOggi.Text = s_data
    Catch ex As Exception
      Dim _errore As New Errori
      _errore.RegistraErrore(ex.ToString, __nomecompleto)
    End Try
    
  End Sub

  'applica l'animazione richiesta
  Public Sub Animazione(ByVal _animazione As e_animazione)
    Dim __nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod.Name
    Dim __nomecompleto As String = m_nomeclasse & "." & __nomemetodo
    Try
      ' The previous storyboard is stopped before the field is replaced, so two animations never
      ' run at once.
      If m_animazione IsNot Nothing Then m_animazione.Stop()
      Dim s_animazione As String() = {"entrata", _
                                      "uscita", _
                                      "entrata_mappa", _
                                      "uscita_mappa"}
      ' A missing resource gives Nothing, which is guarded below; a value outside 0..3 throws and
      ' is logged.
      m_animazione = CType(Me.Resources(s_animazione(_animazione)), Storyboard)
      If m_animazione IsNot Nothing Then
        m_animazione.Begin()
      End If
    Catch ex As Exception
      Dim _errore As New Errori
      _errore.RegistraErrore(ex.ToString, __nomecompleto)
    End Try
  End Sub
#End Region

  Public Sub CambiaZona(ByVal _zona As e_zona)
    Dim __nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod.Name
    Dim __nomecompleto As String = m_nomeclasse & "." & __nomemetodo
    Try
      Dim zona As String() = {"Nord", _
                              "Centro", _
                              "Sud", _
                              "Isole"}
      ' Map styles share the "stlImg" prefix with the weather icon styles, such as stlImgNord.
      Dim stile As Style = Me.Resources("stlImg" & zona(_zona))
      imgMappa.Style = stile

      ' All four grids are hidden first, so only the chosen zone stays visible.
      grdNord.Visibility = Windows.Visibility.Hidden
      grdCentro.Visibility = Windows.Visibility.Hidden
      grdSud.Visibility = Windows.Visibility.Hidden
      grdIsole.Visibility = Windows.Visibility.Hidden
      Select Case _zona
        Case e_zona.e_nord
          grdNord.Visibility = Windows.Visibility.Visible
        Case e_zona.e_centro
          grdCentro.Visibility = Windows.Visibility.Visible
        Case e_zona.e_sud
          grdSud.Visibility = Windows.Visibility.Visible
        Case e_zona.e_isole
          grdIsole.Visibility = Windows.Visibility.Visible
      End Select
    Catch ex As Exception
      Dim _errore As New Errori
      _errore.RegistraErrore(ex.ToString, __nomecompleto)
    End Try
  End Sub


  'dispose della classe
  Public Sub Dispose()
    Dim __nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod.Name
    Dim __nomecompleto As String = m_nomeclasse & "." & __nomemetodo
    Try
      ' The field is cleared after stopping, so a second call does nothing.
      If m_animazione IsNot Nothing Then
        m_animazione.Stop()
        m_animazione = Nothing
      End If
    Catch ex As Exception
      Dim _errore As New Errori
      _errore.RegistraErrore(ex.ToString, __nomecompleto)
    End Try
  End Sub
#End Region
End Class

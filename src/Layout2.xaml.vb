' Lays out and drives a full-screen display. ImpostaProporzioni scales the slide, header, info,
' RSS and number areas from a 1024x768 reference to the current resolution. The Carica* methods
' then create pages through p_gestore.GestInterfacce, size them with those stored values and
' navigate the frames to them, while BloccaPageSlide disposes the pages and shows a Nuvola page
' instead. A two-digit counter in txtNumero can be advanced locally behind a debounce timer,
' advanced from another thread through an Aggiorna helper and the dispatcher, or set from a given
' value; each change can be saved as one byte in Numero.dat and announced with WAV files, and
' local advances also blink. LeggiNumero must run before the network and file paths, since it
' restores the saved value and creates the Aggiorna they use. Most methods catch every exception
' and log it with the type and method name instead of rethrowing.
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Win32.SafeHandles
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows

Public Class Layout2
    ''' <summary>
    ''' Full name of this type, found through reflection and prefixed to each method name, so every
    ''' logged error names both the type and the method that failed.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
#Region "Variabili"
    ''' <summary>
    ''' Size of the slide area, computed by ImpostaProporzioni and read by the page loaders and
    ''' BloccaPageSlide; the fields below hold the same height and width pair for the RSS, header,
    ''' info, number and margin areas.
    ''' </summary>
    Private m_larghezza, m_altezza As Single
    Private m_altezza_RSS As Single
    Private m_altezza_superiore As Single
    Private m_altezza_info As Single
    Private m_altezza_numero As Single
    Private m_altezza_margine As Single
    Private m_larghezza_RSS As Single
    Private m_larghezza_superiore As Single
    Private m_larghezza_info As Single
    Private m_larghezza_numero As Single
    Private m_larghezza_margine As Single

    ''' <summary>
    ''' Created only in LeggiNumero; until then AvanzaNumeroRete and AvanzaNumeroFile fail on it and
    ''' only log the error.
    ''' </summary>
    Private m_aggiorna As Aggiorna
    Private m_animazione As System.Windows.Media.Animation.Storyboard

    Private m_slide As Slide
    Private m_news As News
    Private m_meteo As Meteo
    Private m_oroscopo As Oroscopo
    Private m_video As Video
    ''' <summary>
    ''' Debounce timer for AvanzaNumero: while m_sw_avanza is True, a further local advance is
    ''' ignored until the tick resets the flag.
    ''' </summary>
    Private m_sensibilita As DispatcherTimer
    Private m_sw_avanza As Boolean
#End Region
    ''' <summary>
    ''' Signature of the Aggiorna methods that are run on the UI thread through Dispatcher.Invoke
    ''' and BeginInvoke.
    ''' </summary>
    Public Delegate Sub d_aggiorna()

    Public Sub New()
        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Sizes this control to the full screen resolution kept in the globals; the area proportions
    ''' are computed separately by ImpostaProporzioni.
    ''' </summary>
    Public Sub AdattaDimensione()
        Const NOME_FUNZIONE As String = "AdattaDimensione"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            Me.Width = p_gestore.Globali.LarghezzaRisoluzione
            Me.Height = p_gestore.Globali.AltezzaRisoluzione
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Must run before the Carica* methods, because it reads the frames' current Height and Width,
    ''' which those methods later overwrite; calling it again after loading would scale already
    ''' scaled sizes.
    ''' </summary>
    Public Sub ImpostaProporzioni(ByVal _visualizza_rss As Boolean)
        Const NOME_FUNZIONE As String = "ImpostaProporzioni"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            Dim l As Double = p_gestore.Globali.LarghezzaRisoluzione
            Dim h As Double = p_gestore.Globali.AltezzaRisoluzione
            ' Each size is its design value scaled by the ratio of the current resolution to
            ' 1024x768. At 1280x1024, for example, a frame 300 high becomes 1024*300/768 = 400.
            If _visualizza_rss = True Then
                'Qui imposto una percentuale per poter ingrandire l'informazione nella pagina RSS
                'e quindi aumentare la leggibilità
                m_altezza_RSS = h * fraRSS.Height / 768
                m_larghezza_RSS = l * fraRSS.Width / 1024
                m_altezza_info = h * fraInfo.Height / 768
                m_larghezza_info = l * fraInfo.Width / 1024
                m_altezza_numero = h * grdNumero.Height / 768
                m_larghezza_numero = l * grdNumero.Width / 1024
                ' The margin is a fixed 10 design units, scaled the same way: 10 at 768 high,
                ' 14.0625 at 1080.
                m_altezza_margine = h * 10 / 768
                m_larghezza_margine = l * 10 / 1024
                m_altezza_superiore = h * fraSuperiore.Height / 768
                m_larghezza_superiore = l * fraSuperiore.Width / 1024
                m_altezza = h * fraSlide.Height / 768
                m_larghezza = l * fraSlide.Width / 1024
            Else
                'l'RSS viene nascosto
                fraRSS.Visibility = Visibility.Hidden
                ' The RSS size is still computed so that a quarter of its height, d_aggiunta, can
                ' go to the other areas. With h = 768 and fraRSS.Height = 80 it is 20, so info and
                ' header grow by 20, number and slide by 38, and each vertical margin by 10;
                ' widths stay as in the visible case.
                m_altezza_RSS = h * fraRSS.Height / 768
                m_larghezza_RSS = l * fraRSS.Width / 1024
                Dim d_aggiunta As Single = m_altezza_RSS / 4
                m_altezza_info = h * fraInfo.Height / 768 + d_aggiunta
                m_larghezza_info = l * fraInfo.Width / 1024
                m_altezza_numero = h * grdNumero.Height / 768 + (d_aggiunta * 1.9)
                m_larghezza_numero = l * grdNumero.Width / 1024
                m_altezza_margine = h * 10 / 768 + (d_aggiunta / 2)
                m_larghezza_margine = l * 10 / 1024
                m_altezza_superiore = h * fraSuperiore.Height / 768 + d_aggiunta
                m_larghezza_superiore = l * fraSuperiore.Width / 1024
                m_altezza = h * fraSlide.Height / 768 + (d_aggiunta * 1.9)
                m_larghezza = l * fraSlide.Width / 1024
            End If
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Disposes the pages loaded into the slide, RSS and info frames and leaves the slide frame
    ''' showing a Nuvola page sized to the slide area.
    ''' </summary>
    Public Sub BloccaPageSlide()
        Const NOME_FUNZIONE As String = "BloccaPageSlide"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            'qui distruggo le pagine dello slide
            Dim oggetti() As Object = {m_slide, m_news, m_meteo, m_oroscopo, m_video}
            ' Pages that were never loaded are Nothing and are skipped; Dispose is resolved at run
            ' time because the array is typed as Object.
            For i As Integer = 0 To oggetti.Length - 1
                If oggetti(i) IsNot Nothing Then
                    oggetti(i).Dispose()
                    oggetti(i) = Nothing
                End If
            Next
            ' The frame content is cleared before navigating so the disposed page is no longer
            ' displayed.
            fraSlide.Content = Nothing
            'faccio comparire la Nuvola nel riquadro dello schermo
            Dim k As Nuvola
            k = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_nuvola), Nuvola)
            k.Altezza = m_altezza
            k.Larghezza = m_larghezza
            k.AdattaGrandezza()
            fraSlide.Navigate(k)
            'qui distruggo la pagina dell'RSS
            Dim p As RSS = CType(fraRSS.Content, RSS)
            ' If fraRSS holds content of another type, the CType above throws; the Catch logs it,
            ' and the info frame is then left untouched.
            If p IsNot Nothing Then
                p.Dispose()
            End If
            fraRSS.Content = Nothing
            'qui distruggo la pagina delle Info
            Dim i2 As Info = CType(fraInfo.Content, Info)
            If i2 IsNot Nothing Then
                i2.Dispose()
            End If
            fraInfo.Content = Nothing
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the slide page and lays out the slide, info, number and header areas with the sizes
    ''' from ImpostaProporzioni.
    ''' </summary>
    Public Sub CaricaPageSlide()
        Const NOME_FUNZIONE As String = "CaricaPageSlide"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            Dim s As Slide = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_slide), Slide)
            m_slide = s
            s.Altezza = m_altezza
            s.Larghezza = m_larghezza
            s.AdattaGrandezza()
            s.ClearSlide()
            'tolgo eventuali elementi dalla pagina slide
            fraSlide.Height = m_altezza
            fraSlide.Width = m_larghezza
            ' Thickness is left, top, right, bottom, so the slide gets vertical margins from
            ' m_altezza_margine and a right margin from m_larghezza_margine.
            fraSlide.Margin = New Thickness(0, m_altezza_margine, m_larghezza_margine, m_altezza_margine)
            fraSlide.Navigate(s)
            fraInfo.Height = m_altezza_info
            fraInfo.Width = m_larghezza_info
            fraInfo.Margin = New Thickness(0, 0, 0, m_altezza_margine)
            ' Placed after the info frame is sized, and it reuses the same margin values.
            PosizionaBloccoNumero()
            ' A new header page is created on every load and given the name from GestioneSlide.
            Dim sup As Superiore = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_superiore), Superiore)
            sup.Larghezza = m_larghezza_superiore
            sup.Altezza = m_altezza_superiore
            sup.AdattaGrandezza()
            Dim nome As String = p_gestore.GestioneSlide.NomeFarmacia
            sup.CambiaNome(nome)
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(sup)
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' The page is kept in m_news so BloccaPageSlide can dispose it. The frame height is read back
    ''' from the page after AdattaGrandezza, so any change the page makes to its own height is
    ''' followed; the width stays as CaricaPageSlide set it.
    ''' </summary>
    Public Sub CaricaPageNews()
        Const NOME_FUNZIONE As String = "CaricaPageNews"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            Dim p As News = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_news), News)
            m_news = p
            p.Larghezza = m_larghezza
            p.Altezza = m_altezza
            p.AdattaGrandezza()
            fraSlide.Height = p.Altezza
            fraSlide.Navigate(p)
            Dim sup As Superiore = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_superiore), Superiore)
            sup.Larghezza = m_larghezza_superiore
            sup.Altezza = m_altezza_superiore
            sup.AdattaGrandezza()
            Dim nome As String = p_gestore.GestioneSlide.NomeFarmacia
            sup.CambiaNome(nome)
            ' Unlike CaricaPageSlide, this loader also makes the header visible again.
            fraSuperiore.Visibility = Visibility.Visible
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(sup)
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Same sequence as CaricaPageNews, with the page kept in m_meteo.
    ''' </summary>
    Public Sub CaricaPageMeteo()
        Const NOME_FUNZIONE As String = "CaricaPageMeteo"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            Dim p As Meteo = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_meteo), Meteo)
            m_meteo = p
            p.Larghezza = m_larghezza
            p.Altezza = m_altezza
            p.AdattaGrandezza()
            fraSlide.Height = p.Altezza
            fraSlide.Navigate(p)
            Dim sup As Superiore = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_superiore), Superiore)
            sup.Larghezza = m_larghezza_superiore
            sup.Altezza = m_altezza_superiore
            sup.AdattaGrandezza()
            Dim nome As String = p_gestore.GestioneSlide.NomeFarmacia
            sup.CambiaNome(nome)
            fraSuperiore.Visibility = Visibility.Visible
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(sup)
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Same sequence as CaricaPageNews, with the page kept in m_oroscopo.
    ''' </summary>
    Public Sub CaricaPageOroscopo()
        Const NOME_FUNZIONE As String = "CaricaPageOroscopo"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            Dim p As Oroscopo = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_oroscopo), Oroscopo)
            m_oroscopo = p
            p.Larghezza = m_larghezza
            p.Altezza = m_altezza
            p.AdattaGrandezza()
            fraSlide.Height = p.Altezza
            fraSlide.Navigate(p)
            Dim sup As Superiore = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_superiore), Superiore)
            sup.Larghezza = m_larghezza_superiore
            sup.Altezza = m_altezza_superiore
            sup.AdattaGrandezza()
            Dim nome As String = p_gestore.GestioneSlide.NomeFarmacia
            sup.CambiaNome(nome)
            fraSuperiore.Visibility = Visibility.Visible
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(sup)
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' The page is not kept in a field; BloccaPageSlide finds it again through fraInfo.Content.
    ''' </summary>
    Public Sub CaricaPageInfo()
        Const NOME_FUNZIONE As String = "CaricaPageInfo"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            Dim p As Info = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_info), Info)
            p.Altezza = m_altezza_info
            p.Larghezza = m_larghezza_info
            p.AdattaGrandezza()
            fraInfo.Height = m_altezza_info
            fraInfo.Width = m_larghezza_info
            fraInfo.Margin = New Thickness(0, 0, 0, m_altezza_margine)
            fraInfo.Navigate(p)
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Same sequence as CaricaPageNews, with the page kept in m_video.
    ''' </summary>
    Public Sub CaricaPageVideo()
        Const NOME_FUNZIONE As String = "CaricaPageVideo"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            Dim p As Video = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_video), Video)
            m_video = p
            p.Larghezza = m_larghezza
            p.Altezza = m_altezza
            p.AdattaGrandezza()
            fraSlide.Height = p.Altezza
            fraSlide.Navigate(p)
            Dim sup As Superiore = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_superiore), Superiore)
            sup.Larghezza = m_larghezza_superiore
            sup.Altezza = m_altezza_superiore
            sup.AdattaGrandezza()
            Dim nome As String = p_gestore.GestioneSlide.NomeFarmacia
            sup.CambiaNome(nome)
            fraSuperiore.Visibility = Visibility.Visible
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(sup)
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Scales grdNumero by the ratio of the computed size to fixed reference sizes; for example,
    ''' m_larghezza_numero = 471 gives an X scale of 471/314 = 1.5.
    ''' </summary>
    Private Sub PosizionaBloccoNumero()
        Const NOME_FUNZIONE As String = "PosizionaBloccoNumero"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            grdNumero.Margin = New Thickness(0, m_altezza_margine, 0, m_altezza_margine)
            Dim st As New Media.ScaleTransform(m_larghezza_numero / 314.0, m_altezza_numero / 525.0)
            ' A LayoutTransform, unlike a RenderTransform, makes WPF lay out the surrounding
            ' elements around the scaled size.
            grdNumero.LayoutTransform = st
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' The page is reached later only through fraRSS.Content; GrandezzaFont runs after
    ''' AdattaGrandezza so the text fits the new size.
    ''' </summary>
    Public Sub CaricaPageRSS()
        Const NOME_FUNZIONE As String = "CaricaPageRSS"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            Dim p As RSS = CType(p_gestore.GestInterfacce.CreaPagina(BradeNor.GestoreInterfacce.e_interfaccia.e_rss), RSS)
            p.Altezza = m_altezza_RSS
            p.Larghezza = m_larghezza_RSS
            p.AdattaGrandezza()
            p.GrandezzaFont()
            fraRSS.Height = m_altezza_RSS
            fraRSS.Width = m_larghezza_RSS
            fraRSS.Navigate(p)
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Advances the counter from the UI thread. The first call starts an 800 ms timer and then
    ''' advances; calls made before the tick clears m_sw_avanza do nothing.
    ''' </summary>
    Public Sub AvanzaNumero(ByVal _indietro As Boolean)
        Const NOME_FUNZIONE As String = "AvanzaNumero"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            If m_sw_avanza = False Then
                m_sensibilita = New System.Windows.Threading.DispatcherTimer
                AddHandler m_sensibilita.Tick, AddressOf tempoAvaTick
                m_sensibilita.Interval = New TimeSpan(0, 0, 0, 0, 800)
                m_sensibilita.Start()
            Else
                m_sw_avanza = True
            End If
            If m_sw_avanza = False Then
                m_sw_avanza = True
                ' Val returns 0 for text that is not numeric, so an unreadable display counts from
                ' 0.
                Dim i_numero As Integer = Val(txtNumero.Text)
                If _indietro = True Then 'all'indietro
                    i_numero -= 1
                    ' The counter wraps within 00 to 99: backward from 00 gives 99, and forward
                    ' from 99 gives 100, which becomes 00.
                    If i_numero < 0 Then
                        i_numero = 99
                    End If
                Else 'in avanti
                    i_numero += 1
                    If i_numero > 99 Then
                        i_numero = 0
                    End If
                End If
                ' The value is persisted only when the ScriviNumero setting is 1.
                If p_gestore.Imp.ScriviNumero = 1 Then
                    ScriviNumero(i_numero)
                End If
                ' The format keeps two digits, so 7 is shown as "07".
                txtNumero.Text = i_numero.ToString("00")
                EseguiSuono(txtNumero.Text)
                LampeggiaNumero()
            End If
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Stops the timer and detaches the handler, because AvanzaNumero builds a new timer for each
    ''' accepted advance.
    ''' </summary>
    Private Sub tempoAvaTick(ByVal sender As Object, ByVal e As EventArgs)
        m_sensibilita.Stop()
        RemoveHandler m_sensibilita.Tick, AddressOf tempoAvaTick
        m_sw_avanza = False
    End Sub
    ''' <summary>
    ''' Advances the counter for a request that may come from another thread, and shows the name of
    ''' the station given by _cassa.
    ''' </summary>
    Public Sub AvanzaNumeroRete(ByVal _indietro As Boolean, ByVal _cassa As Integer)
        Const NOME_FUNZIONE As String = "AvanzaNumeroRete"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            ' Invoke waits until LeggiTesto has run on the UI thread, so m_aggiorna.Testo is read
            ' only after that. This method may be called from a thread other than the UI one. At
            ' Normal priority the read comes after an update the previous advance still has queued.
            txtNumero.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal, New d_aggiorna(AddressOf m_aggiorna.LeggiTesto))
            Dim i_numero As Integer = Val(m_aggiorna.Testo)
            If _indietro = True Then 'all'indietro
                i_numero -= 1
                If i_numero < 0 Then
                    i_numero = 99
                End If
            Else 'in avanti
                i_numero += 1
                If i_numero > 99 Then
                    i_numero = 0
                End If
            End If
            If p_gestore.Imp.ScriviNumero = 1 Then
                ScriviNumero(i_numero)
            End If
            ' Only the Aggiorna copy changes here; the screen shows it when AggiornaTesto runs on
            ' the UI thread.
            m_aggiorna.Testo = i_numero.ToString("00")
            ' The new two-digit value is also handed to the Eliminacode component.
            p_gestore.Eliminacode.ValoreRitorno(m_aggiorna.Testo)
            'qui aggiungo l'eliminacode
            Dim postazioni() As String = p_gestore.Imp.Postazioni
            ' Cleared first, so a _cassa at or beyond the end of Postazioni, or no list at all,
            ' shows an empty station instead of the previous one.
            m_aggiorna.Testo2 = ""
            If postazioni IsNot Nothing AndAlso _cassa < postazioni.Length Then
                m_aggiorna.Testo2 = postazioni(_cassa)
            End If
            ' The sound starts before the screen update is queued, and the update is not awaited.
            EseguiSuono(m_aggiorna.Testo)
            txtNumero.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Normal, New d_aggiorna(AddressOf m_aggiorna.AggiornaTesto))
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the counter to a given number, read for example from a file, instead of stepping it.
    ''' </summary>
    Public Sub AvanzaNumeroFile(ByVal _numero As Integer, ByVal _cassa As Integer)
        Const NOME_FUNZIONE As String = "AvanzaNumeroFile"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            ' Send is the highest dispatcher priority, so the read runs ahead of work already
            ' queued on the UI thread.
            txtNumero.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Send, New d_aggiorna(AddressOf m_aggiorna.LeggiTesto))
            Dim i_numero As Integer = Val(m_aggiorna.Testo)
            ' Nothing happens when the number is already shown: _numero 12 against "12" writes no
            ' file and plays no sound.
            If _numero <> i_numero Then
                If p_gestore.Imp.ScriviNumero = 1 Then
                    ScriviNumero(_numero)
                End If
                m_aggiorna.Testo = _numero.ToString("00")
                'qui aggiungo l'eliminacode
                Dim postazioni() As String = p_gestore.Imp.Postazioni
                m_aggiorna.Testo2 = ""
                If postazioni IsNot Nothing AndAlso _cassa < postazioni.Length Then
                    m_aggiorna.Testo2 = postazioni(_cassa)
                End If
                EseguiSuono(m_aggiorna.Testo)
                ' Queued at Render priority, after higher-priority work such as input and data
                ' binding already in the queue.
                txtNumero.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Render, New d_aggiorna(AddressOf m_aggiorna.AggiornaTesto))
            End If
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Plays the call sound, the spoken number or both, as chosen by GestioneSlide.Suoni.Tipo; no
    ''' sound is played when GestioneSlide is Nothing.
    ''' </summary>
    Private Sub EseguiSuono(ByVal _numero As String)
        Const NOME_FUNZIONE As String = "EseguiSuono"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            If p_gestore.GestioneSlide IsNot Nothing Then
                Dim file_suono As String = p_gestore.Percorsi.Audio + "suoni\" _
                        + p_gestore.GestioneSlide.Suoni.Suono + ".wav"
                ' Val drops the leading zero, so "07" looks for numeri\7.wav.
                Dim file_numero As String = p_gestore.Percorsi.Audio + "numeri\" _
                        + Val(_numero).ToString + ".wav"
                ' A Tipo other than 0, 1 or 2 plays nothing.
                Select Case p_gestore.GestioneSlide.Suoni.Tipo
                    Case 0 'solo suono
                        If File.Exists(file_suono) = True Then
                            My.Computer.Audio.Play(file_suono)
                        End If
                    Case 1 'se c'è 
                        If File.Exists(file_suono) = True Then
                            My.Computer.Audio.Play(file_suono)
                        End If
                        'sfrutto un thread per poter far partire una musica e dal secondo
                        'istante osservare un silenzio, come ad intervallare una musica di attesa ed un numero
                        Dim th As New System.Threading.Thread(AddressOf SecondoSuono)
                        ' Whether the number file exists is checked inside SecondoSuono, on the
                        ' new thread.
                        th.Start(file_numero)
                    Case 2 'solo numerica
                        If File.Exists(file_numero) = True Then
                            My.Computer.Audio.Play(file_numero)
                        End If
                End Select
            End If
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a separate thread with the path of the number file as its argument; errors are
    ''' logged from that thread.
    ''' </summary>
    Private Sub SecondoSuono(ByVal sender As Object)
        Const NOME_FUNZIONE As String = "SecondoSuono"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            If File.Exists(sender) = True Then
                System.Threading.Thread.Sleep(1000)
                My.Computer.Audio.Play(sender)
            End If
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the number as a single byte. An Integer argument is converted to String, then back to
    ''' Byte on assignment, so only 0 to 255 fit; the counter stays within 0 to 99.
    ''' </summary>
    Private Sub ScriviNumero(ByVal _numero As String)
        Const NOME_FUNZIONE As String = "ScriviNumero"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            ' OpenOrCreate does not truncate and writing starts at offset 0, so only the first
            ' byte is replaced: writing 42 stores byte 42, which LeggiNumero shows as "42".
            Using fsOutput As FileStream = File.Open(p_gestore.Percorsi.System + "Numero.dat", FileMode.OpenOrCreate)
                'scrivo il valore del numero all'interno del file questo per
                'permettere il blocco della batteria e non far perdere il numero chiamato
                Dim bytOutput As Byte() = New Byte(0) {}
                bytOutput(0) = _numero
                fsOutput.Write(bytOutput, 0, bytOutput.Length)
            End Using
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    Private Sub LampeggiaNumero()
        Const NOME_FUNZIONE As String = "LampeggiaNumero"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try
            ' Blinks only when the Lampeggia setting is 1; the storyboard is looked up in the
            ' resources on each call.
            If p_gestore.Imp.Lampeggia = 1 Then
                m_animazione = CType(Me.Resources("lampeggia"), Media.Animation.Storyboard)
                If m_animazione IsNot Nothing Then
                    m_animazione.Begin()
                End If
            End If
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    ''' <summary>
    ''' Restores the last saved number into txtNumero and creates the Aggiorna helper used by the
    ''' network and file advances.
    ''' </summary>
    Public Sub LeggiNumero()
        Const NOME_FUNZIONE As String = "LeggiNumero"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE
        Try

            If System.IO.File.Exists(p_gestore.Percorsi.System + "Numero.dat") Then
                Using fsInput As System.IO.FileStream _
                        = System.IO.File.Open(p_gestore.Percorsi.System + "Numero.dat", FileMode.Open)

                    Dim bytInput As Byte() = New Byte(0) {} 'definisco il buffer
                    ' An empty file reads no bytes, so the buffer stays 0 and the display shows
                    ' "00".
                    fsInput.Read(bytInput, 0, bytInput.Length) 'gli dico quanto è grande il buffer
                    Dim s_numero As String = bytInput(0).ToString("00")
                    txtNumero.Text = s_numero
                End Using
            End If

            ' The helper is created whether or not Numero.dat exists, but not if reading the file
            ' throws, since the Catch skips these lines.
            m_aggiorna = New Aggiorna
            m_aggiorna.TextBlock = txtNumero
            m_aggiorna.TextBlock2 = txtSportello
            m_aggiorna.Animazione = CType(Me.Resources("lampeggia"), Media.Animation.Storyboard)
        Catch ex As Exception
            Dim e As New Comunicazione.Errori
            e.RegistraErrore(ex.ToString, s_metodo)
        End Try
    End Sub
    Public Sub Dispose()
        Const NOME_FUNZIONE As String = "Dispose"
        Dim s_metodo As String = m_nomeclasse + "." + NOME_FUNZIONE

    End Sub
End Class

' Runs a full-screen layout with a main content frame, a header frame, an RSS strip and a
' queue-number display. ImpostaProporzioni scales the frames' design sizes to the screen
' resolution. It must run before the CaricaPage methods, which build pages through
' p_gestore.GestInterfacce.CreaPagina, size them from those values and navigate the frames to
' them. BloccaPageSlide disposes the current pages and shows a Nuvola page instead. LeggiNumero
' restores the last number from Numero.dat and creates the Aggiorna helper that AvanzaNumeroRete
' and AvanzaNumeroFile then use to read and update the number on the UI thread.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.IO
Public Class Layout5
    ''' <summary>
    ''' Full type name of the running class, joined with each method name to label entries in the
    ''' error log.
    ''' </summary>
    Private m_nomeclasse As String = Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName
    ''' <summary>
    ''' Size given to every page shown in fraSlide, derived from fraSlide's design size by
    ''' ImpostaProporzioni.
    ''' </summary>
    Private m_larghezza As Single
    Private m_altezza As Single
    ''' <summary>
    ''' Scaled heights of the RSS strip, header, number block and margin; the matching widths follow
    ''' below, all filled by ImpostaProporzioni.
    ''' </summary>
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
    ''' Created by LeggiNumero and bound to txtNumero and txtSportello; its Testo and Testo2 are
    ''' staged by the caller's thread and applied to the UI through the dispatcher.
    ''' </summary>
    Private m_aggiorna As Aggiorna
    Private m_animazione As Animation.Storyboard

    ''' <summary>
    ''' Current content pages, kept so BloccaPageSlide can dispose whichever ones are loaded before
    ''' it replaces fraSlide's content.
    ''' </summary>
    Private m_slide As Slide
    Private m_news As News
    Private m_meteo As Meteo
    Private m_oroscopo As Oroscopo
    Private m_video As Video

    ' Tempo tra cambio numero
    Private m_sensibilita As DispatcherTimer
    ''' <summary>
    ''' True while the 800 ms lock window opened by AvanzaNumero is running; tempoAvaTick resets it.
    ''' </summary>
    Private m_sw_avanza As Boolean

    ' Flag RSS
    Private m_sw_rss As Boolean

    Public Sub New()
        ' Chiamata richiesta dalla finestra di progettazione
        InitializeComponent()
    End Sub

#Region "Inizializzazioni"
    ''' <summary>
    ''' Stretches the layout to the full configured resolution.
    ''' </summary>
    Public Sub AdattaDimensione()
        ' Like most methods here, the catch below sends this Class.Method name and the exception
        ' text to Comunicazione.Errori, so failures are logged and do not reach the caller.
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            Me.Width = p_gestore.Globali.LarghezzaRisoluzione
            Me.Height = p_gestore.Globali.AltezzaRisoluzione

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Converts design sizes to screen sizes: heights are scaled by resolution/1024 and widths by
    ''' resolution/768. For example, a 1920-high screen and a fraSlide design height of 512 give
    ''' m_altezza = 1920 * 512 / 1024 = 960. The values are computed in Double and stored in Single
    ''' fields.
    ''' </summary>
    Public Sub ImpostaProporzioni(ByVal _visualizza_rss As Boolean)
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Dim larghezza As Double
        Dim altezza As Double

        Try
            larghezza = p_gestore.Globali.LarghezzaRisoluzione
            altezza = p_gestore.Globali.AltezzaRisoluzione

            ' The design sizes are read from the frames themselves, so this must run before
            ' CaricaPageSlide or CaricaPageRss resize those frames, or it would scale
            ' already-scaled values.
            m_altezza_RSS = altezza * fraRSS.Height / 1024
            m_larghezza_RSS = larghezza * fraRSS.Width / 768

            m_altezza_numero = altezza * wrpNumero.Height / 1024
            m_larghezza_numero = larghezza * wrpNumero.Width / 768

            ' The margin is a fixed 5 design units; on a 1920-high screen it becomes 1920 * 5 /
            ' 1024 = 9.375.
            m_altezza_margine = altezza * 5 / 1024
            m_larghezza_margine = larghezza * 5 / 768

            m_altezza_superiore = altezza * fraSuperiore.Height / 1024
            m_larghezza_superiore = larghezza * fraSuperiore.Width / 768

            m_altezza = altezza * fraSlide.Height / 1024
            m_larghezza = larghezza * fraSlide.Width / 768

            ' Kept for CaricaPageRss, which replaces the RSS logo when this is False.
            m_sw_rss = _visualizza_rss
        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the content frame and the RSS strip and shows a Nuvola page sized like the slide
    ''' area in their place.
    ''' </summary>
    Public Sub BloccaPageSlide()
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            ' svuota i contenuti
            Dim oggetti() As Object = {m_slide, m_news, m_meteo, m_oroscopo, m_video}
            For i As Integer = 0 To oggetti.Length - 1
                If Not (oggetti(i) Is Nothing) Then
                    ' The array is typed Object, so Dispose is resolved at run time on each page.
                    oggetti(i).Dispose()
                    oggetti(i) = Nothing
                End If
            Next
            ' Setting an array slot to Nothing does not clear the field it was copied from, so the
            ' fields are cleared here as well.
            m_slide = Nothing : m_news = Nothing : m_meteo = Nothing : m_oroscopo = Nothing : m_video = Nothing
            fraSlide.Content = Nothing

            ' The Nuvola page uses the same scaled size as the slide area, so it fills the space
            ' the removed pages occupied.
            Dim nuvola As Nuvola = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_nuvola)
            nuvola.Altezza = m_altezza
            nuvola.Larghezza = m_larghezza
            nuvola.AdattaGrandezza()
            fraSlide.Navigate(nuvola)

            ' Whatever page fraRSS currently holds is taken as an RSS2; when the frame is empty
            ' nothing is disposed.
            Dim rss As RSS2 = fraRSS.Content
            If Not (rss Is Nothing) Then
                rss.Dispose()
            End If
            fraRSS.Content = Nothing

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the slide page, then places and scales the number block, then loads the header showing
    ''' the configured pharmacy name.
    ''' </summary>
    Public Sub CaricaPageSlide()
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            Dim slide As Slide = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_slide)
            m_slide = slide
            slide.Altezza = m_altezza
            slide.Larghezza = m_larghezza
            slide.AdattaGrandezza()
            slide.ClearSlide()
            ' Only this method sets fraSlide's width and vertical margins; the other CaricaPage
            ' methods change only its height.
            fraSlide.Height = m_altezza
            fraSlide.Width = m_larghezza
            fraSlide.Margin = New Thickness(0, m_altezza_margine, 0, m_altezza_margine)
            fraSlide.Navigate(slide)

            ' The number block is rescaled only on this path.
            PosizionaBloccoNumero()

            ' The header page is sized from the scaled header values and given the name from
            ' GestioneSlide before fraSuperiore navigates to it.
            Dim superiore As Superiore = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            Dim nome_farmacia As String = p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome_farmacia)
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the news page in fraSlide and reloads the header, as the weather, horoscope and video
    ''' loaders also do.
    ''' </summary>
    Public Sub CaricaPageNews()
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            Dim news As News = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_news)
            m_news = news
            news.Larghezza = Me.m_larghezza
            news.Altezza = Me.m_altezza
            news.AdattaGrandezza()
            ' The frame height comes from the page after AdattaGrandezza, so it follows whatever
            ' height the page settles on rather than m_altezza directly.
            fraSlide.Height = news.Altezza
            fraSlide.Navigate(news)

            Dim superiore As Superiore = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            Dim nome_farmacia As String = p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome_farmacia)
            ' The header frame is set visible explicitly on this path, unlike in CaricaPageSlide.
            fraSuperiore.Visibility = Windows.Visibility.Visible
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as CaricaPageNews, with the weather page in the content frame.
    ''' </summary>
    Public Sub CaricaPageMeteo()
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            Dim meteo As Meteo = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_meteo)
            m_meteo = meteo
            meteo.Larghezza = Me.m_larghezza
            meteo.Altezza = Me.m_altezza
            meteo.AdattaGrandezza()
            fraSlide.Height = meteo.Altezza
            fraSlide.Navigate(meteo)

            Dim superiore As Superiore = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            Dim nome_farmacia As String = p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome_farmacia)
            fraSuperiore.Visibility = Windows.Visibility.Visible
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as CaricaPageNews, with the horoscope page in the content frame.
    ''' </summary>
    Public Sub CaricaPageOroscopo()
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            Dim oroscopo As Oroscopo = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_oroscopo)
            m_oroscopo = oroscopo
            oroscopo.Larghezza = Me.m_larghezza
            oroscopo.Altezza = Me.m_altezza
            oroscopo.AdattaGrandezza()
            fraSlide.Height = oroscopo.Altezza
            fraSlide.Navigate(oroscopo)

            Dim superiore As Superiore = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            Dim nome_farmacia As String = p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome_farmacia)
            fraSuperiore.Visibility = Windows.Visibility.Visible
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the RSS2 page at the scaled RSS size and places it below a top margin in fraRSS.
    ''' </summary>
    Public Sub CaricaPageRss()
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            Dim rss As RSS2 = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_rss2)
            rss.Altezza = Me.m_altezza_RSS
            rss.Larghezza = Me.m_larghezza_RSS
            rss.AdattaGrandezza()
            ' When RSS display was turned off in ImpostaProporzioni, the strip keeps the page but
            ' swaps its logo for the application's packaged image.
            If Not (m_sw_rss) Then
                Dim url_logo As String = "pack://application:,,,/immagini/logoiopromo.png"
                rss.CambiaLogo(url_logo)
            End If
            fraRSS.Height = m_altezza_RSS
            fraRSS.Width = m_larghezza_RSS
            ' Only the top margin is set, so the strip sits one scaled margin below the element
            ' above it.
            fraRSS.Margin = New Thickness(0, m_altezza_margine, 0, 0)
            fraRSS.Navigate(rss)

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as CaricaPageNews, with the video page in the content frame.
    ''' </summary>
    Public Sub CaricaPageVideo()
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            Dim video As Video = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_video)
            m_video = video
            video.Larghezza = Me.m_larghezza
            video.Altezza = Me.m_altezza
            video.AdattaGrandezza()
            fraSlide.Height = video.Altezza
            fraSlide.Navigate(video)

            Dim superiore As Superiore = p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            Dim nome_farmacia As String = p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome_farmacia)
            fraSuperiore.Visibility = Windows.Visibility.Visible
            fraSuperiore.Height = m_altezza_superiore
            fraSuperiore.Width = m_larghezza_superiore
            fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub
#End Region
    '/////////////////////////////////////////////////////////////////////////////////////////

#Region "Posizionamente e dimensionamento blocco numero"
    ''' <summary>
    ''' Places the number block between two scaled margins and scales it with a layout transform
    ''' against a 768 by 216 reference. For example, m_larghezza_numero 1080 and m_altezza_numero
    ''' 405 give factors 1.40625 and 1.875.
    ''' </summary>
    Private Sub PosizionaBloccoNumero()
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            ' posiziona blocco numero
            wrpNumero.Margin = New Thickness(0, m_altezza_margine, 0, m_altezza_margine)

            ' Scala blocco numero
            Dim scala_info As New System.Windows.Media.ScaleTransform(m_larghezza_numero / 768.0, m_altezza_numero / 216.0)
            wrpNumero.LayoutTransform = scala_info

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub
#End Region
    '/////////////////////////////////////////////////////////////////////////////////////////

#Region "gestione numeri"
    ' Funzione avanzamento numero puntuale
    Public Sub AvanzaNumero(ByVal _indietro As Boolean)
        ' Advances on a local pulse with debouncing: only the first pulse in each 800 ms window
        ' changes the number.
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            ' gestione della sensibilita' della scheda
            If Not (m_sw_avanza) Then
                ' se non sto cambiando numero 
                ' prepara il tempo di blocco
                m_sensibilita = New DispatcherTimer
                ' A new timer is created for each window; tempoAvaTick stops it and clears
                ' m_sw_avanza when it fires. While the flag is True, the Else branch leaves it
                ' unchanged and the block below is skipped, so pulses inside the window are
                ' ignored.
                AddHandler m_sensibilita.Tick, AddressOf tempoAvaTick
                m_sensibilita.Interval = New TimeSpan(0, 0, 0, 0, 800)
                m_sensibilita.Start()
            Else
                ' lancia sempre il tempo di blocco
                m_sw_avanza = True
            End If

            ' nel tempo di blocco fa partire impulsi con gap piu larghi
            ' non considerando nessun impulso
            If Not (m_sw_avanza) Then
                ' mette il flag di avanzamento
                m_sw_avanza = True

                ' effettua l'avanzamento
                Dim numero As Integer = Val(txtNumero.Text)
                ' The number wraps within 0..99: going back from 0 gives 99, and going forward
                ' from 99 gives 0.
                If _indietro Then
                    numero -= 1
                    If numero < 0 Then
                        numero = 99
                    End If
                Else
                    numero += 1
                    If numero > 99 Then
                        numero = 0
                    End If
                End If

                ' scrive il numero su file
                If p_gestore.Imp.ScriviNumero = 1 Then
                    ' The number is saved only when the ScriviNumero setting equals 1.
                    ScriviNumero(numero)
                End If

                ' visualizza il numero
                txtNumero.Text = numero.ToString("00")

                ' lampeggia numero
                LampeggiaNumero()
            End If

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the lock window; detaching the handler lets the stopped timer be dropped, since
    ''' AvanzaNumero creates a new one each time.
    ''' </summary>
    Private Sub tempoAvaTick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' blocca il timer di intervento 
        m_sensibilita.Stop()
        RemoveHandler m_sensibilita.Tick, AddressOf tempoAvaTick

        ' toglie il blocco avanzamento
        m_sw_avanza = False
    End Sub

    ' Funzione avanzamento numero eliminacode
    Public Sub AvanzaNumeroRete(ByVal _indietro As Boolean, ByVal _cassa As Integer)
        ' Advances the number for a networked queue system, possibly from a thread other than the
        ' UI one. It reads the current text through the UI dispatcher, computes the next value,
        ' then sets the station name, plays the sound and queues the display update. It needs
        ' LeggiNumero to have created m_aggiorna first.
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            ' recupera numero attuale
            ' At Normal priority the read comes after an update the previous advance still has queued.
            Me.txtNumero.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal, New d_aggiorna(AddressOf m_aggiorna.LeggiTesto))
            ' Val yields 0 for empty or non-numeric text, so a blank display advances to 01.
            Dim numero As Integer = Val(m_aggiorna.Testo)
            If _indietro Then
                numero -= 1
                If numero < 0 Then
                    numero = 99
                End If
            Else
                ' Same 0..99 wrap as AvanzaNumero, with no debounce on this path.
                numero += 1
                If numero > 99 Then
                    numero = 0
                End If
            End If

            ' scrive il numero su file
            If p_gestore.Imp.ScriviNumero = 1 Then
                ScriviNumero(numero)
            End If

            ' visualizza il numero
            m_aggiorna.Testo = numero.ToString("00")

            ' recupera numero in formato standard
            p_gestore.Eliminacode.ValoreRitorno(m_aggiorna.Testo)

            'recupera nome postazione 
            Dim postazioni() As String = p_gestore.Imp.Postazioni
            ' Testo2 is cleared first, so the station label stays empty when there is no station
            ' list or the index is past its end.
            m_aggiorna.Testo2 = ""
            If Not (postazioni Is Nothing) Then
                ' The _cassa index selects the station name from the configured list; for example,
                ' with three stations, _cassa 3 leaves the label empty.
                If _cassa < postazioni.Length Then
                    m_aggiorna.Testo2 = postazioni(_cassa)
                End If
            End If

            ' chiarna il suono
            EseguiSuono(m_aggiorna.Testo)

            ' aggiorna testo
            Me.txtNumero.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Normal, New d_aggiorna(AddressOf m_aggiorna.AggiornaTesto))

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ' Funzione avanzamento numero file
    Public Sub AvanzaNumeroFile(ByVal _numero As Integer, ByVal _cassa As Integer)
        ' Sets the number to an explicit value received from file input. It does nothing when the
        ' value equals the one already shown, so repeated values cause no write, sound or update.
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            ' recupera numero attuale
            Me.txtNumero.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Send, New d_aggiorna(AddressOf m_aggiorna.LeggiTesto))
            ' Send is the highest dispatcher priority, so this read runs ahead of other work
            ' queued on the UI thread.
            Dim numero As Integer = Val(m_aggiorna.Testo)
            ' The comparison is numeric, so a shown "07" matches an incoming 7.
            If _numero <> numero Then


                ' scrive il numero su file
                If p_gestore.Imp.ScriviNumero = 1 Then
                    ScriviNumero(_numero)
                End If

                ' visualizza il numero
                m_aggiorna.Testo = _numero.ToString("00")

                'recupera nome postazione 
                Dim postazioni() As String = p_gestore.Imp.Postazioni
                ' Same station-name lookup as AvanzaNumeroRete.
                m_aggiorna.Testo2 = ""
                If Not (postazioni Is Nothing) Then
                    If _cassa < postazioni.Length Then
                        m_aggiorna.Testo2 = postazioni(_cassa)
                    End If
                End If

                ' chiarna il suono
                EseguiSuono(m_aggiorna.Testo)

                ' aggiorna testo
                Me.txtNumero.Dispatcher.BeginInvoke(Windows.Threading.DispatcherPriority.Render, New d_aggiorna(AddressOf m_aggiorna.AggiornaTesto))
            End If

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Plays audio for a called number, chosen by GestioneSlide.Suoni.Tipo: 0 plays only the sound
    ''' file, 1 plays the sound and then the number clip, and 2 plays only the number clip. Any
    ''' other type, or a missing GestioneSlide, plays nothing.
    ''' </summary>
    Private Sub EseguiSuono(ByVal _numero As String)
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            ' Legge numero
            If p_gestore.GestioneSlide IsNot Nothing Then

                ' determina volume audio
                Dim percorso_file_suono As String = p_gestore.Percorsi.Audio & "suoni\" & p_gestore.GestioneSlide.Suoni.Suono & ".wav"
                ' Val drops the leading zero, so "07" maps to numeri\7.wav.
                Dim percorso_file_numero As String = p_gestore.Percorsi.Audio & "numeri\" & Val(_numero).ToString & ".wav"

                ' esegui il suono
                Select Case p_gestore.GestioneSlide.Suoni.Tipo
                    ' A missing file is skipped silently rather than raising an error.
                    Case 0
                        ' suono e numero in unico file
                        If File.Exists(percorso_file_suono) Then
                            My.Computer.Audio.Play(percorso_file_suono)
                        End If
                    ' The number clip is handed to a separate thread that waits before playing it,
                    ' so this call returns without blocking the UI.
                    Case 1
                        ' suono e numero in files separati con suono prioritario
                        If (File.Exists(percorso_file_suono)) Then
                            My.Computer.Audio.Play(percorso_file_suono)
                        End If
                        ' The path is passed through Thread.Start's Object parameter, which is why
                        ' SecondoSuono takes an Object.
                        Dim t_suono As New System.Threading.Thread(AddressOf SecondoSuono)
                        t_suono.Start(percorso_file_numero)
                    ' Only the number clip is played here; the sound file path built above goes
                    ' unused on this branch.
                    Case 2
                        ' solo numero 
                        If System.IO.File.Exists(percorso_file_numero) Then
                            My.Computer.Audio.Play(percorso_file_numero)
                        End If
                End Select
            End If

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on its own thread: it waits one second after the first sound was started, then plays
    ''' the number clip at the path passed in.
    ''' </summary>
    Private Sub SecondoSuono(ByVal sender As Object)
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            If File.Exists(CStr(sender)) Then
                ' The pause gives the first sound a one-second lead before the number clip starts.
                System.Threading.Thread.Sleep(1000)
                My.Computer.Audio.Play(CStr(sender))
            End If

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ' Salva numero
    Private Sub ScriviNumero(ByVal _numero As String)
        ' Saves the number as a single byte at the start of Numero.dat, which is the format
        ' LeggiNumero reads back; callers pass Integers that are converted to this String.
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            ' OpenOrCreate keeps an existing file, and writing one byte at position 0 overwrites
            ' only the stored number.
            Using stream As FileStream = File.Open(p_gestore.Percorsi.System & "Numero.dat", FileMode.OpenOrCreate)
                ' The number becomes the raw byte value; for example, 42 is stored as the byte 42,
                ' not as the text "42".
                Dim dati() As Byte = {CByte(_numero)}
                stream.Write(dati, 0, dati.Length)
            End Using

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ' funzione di lampeggio del numero
    Private Sub LampeggiaNumero()
        ' Starts the lampeggia storyboard when the Lampeggia setting equals 1.
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            ' lampeggia numero
            If p_gestore.Imp.Lampeggia = 1 Then
                ' The resource lookup yields Nothing when the key is absent, and the check below
                ' then skips the animation.
                m_animazione = Me.Resources("lampeggia")
                If Not (m_animazione Is Nothing) Then
                    m_animazione.Begin()
                End If
            End If

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub

    ' Legge numero
    Public Sub LeggiNumero()
        ' Restores the saved number and prepares the display helpers. This must run before
        ' AvanzaNumeroRete or AvanzaNumeroFile, which dispatch through the m_aggiorna created
        ' here.
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

        Try
            ' Legge numero
            If File.Exists(p_gestore.Percorsi.System & "Numero.dat") Then
                ' Only the first byte is read; for example, a stored 7 is shown as "07".
                Using stream As FileStream = File.Open(p_gestore.Percorsi.System & "Numero.dat", FileMode.Open)
                    Dim dati(0) As Byte
                    stream.Read(dati, 0, dati.Length)
                    Dim numero As String = dati(0).ToString("00")
                    txtNumero.Text = numero
                End Using
            End If

            ' ricerca eventuale numerazione a sportelli
            m_aggiorna = New Aggiorna
            m_aggiorna.TextBlock = txtNumero
            m_aggiorna.TextBlock2 = txtSportello
            Dim postazioni() As String = p_gestore.Imp.Postazioni
            ' A non-empty station list shows txtSportello and hides txtCentra; an absent or empty
            ' list does the reverse.
            If Not (postazioni Is Nothing) Then
                If postazioni.Length > 0 Then
                    txtCentra.Visibility = Windows.Visibility.Hidden
                    txtSportello.Visibility = Windows.Visibility.Visible
                Else
                    txtCentra.Visibility = Windows.Visibility.Visible
                    txtSportello.Visibility = Windows.Visibility.Hidden
                End If
            Else
                txtCentra.Visibility = Windows.Visibility.Visible
                txtSportello.Visibility = Windows.Visibility.Hidden
            End If

            ' trova animazione
            m_aggiorna.Animazione = Me.Resources("lampeggia")

        Catch ex As Exception
            Dim oerr As New Comunicazione.Errori
            oerr.RegistraErrore(ex.ToString, nome)
        End Try
    End Sub
#End Region

    '/////////////////////////////////////////////////////////////////////////////////////////

#Region "Disposizione"
    Public Sub Dispose()
        Dim nomemetodo As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim nome As String = m_nomeclasse & "." & nomemetodo

    End Sub
#End Region
    ''' <summary>
    ''' Parameterless delegate used to run Aggiorna's LeggiTesto and AggiornaTesto on the dispatcher
    ''' of txtNumero.
    ''' </summary>
    Public Delegate Sub d_aggiorna()
End Class

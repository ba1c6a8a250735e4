' Lays out a screen of four areas whose sizes are designed for 1024 by 768 and rescaled to the
' current resolution: a main frame that shows one content page at a time, a header frame, a feed
' frame and a panel of queue numbers. ImpostaProporzioni must run first. It turns the frames'
' design sizes into the scaled fields that every CaricaPage method reads, and it creates the
' Aggiorna2 that AvanzaNumeroRete later feeds. Each CaricaPage method builds a page through the
' shared interface manager, sizes it and navigates a frame to it, and BloccaPageSlide disposes the
' kept pages and shows a Nuvola page instead. The loading, sizing, sound and number methods catch
' their own exceptions and log them with Comunicazione.Errori, so their callers never see a
' failure.
Imports System.Threading
Partial Public Class Layout3

    ''' <summary>
    ''' Full type name, joined with each method's name so the error log records where a failure
    ''' happened.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    ''' <summary>
    ''' Scaled size of the main content frame, set by ImpostaProporzioni and given to every page
    ''' shown there.
    ''' </summary>
    Private m_larghezza As Single
    Private m_altezza As Single
    Private m_altezza_RSS As Single
    Private m_altezza_superiore As Single
    Private m_altezza_numero As Single
    ''' <summary>
    ''' Margins are a fixed 10 units at the design resolution, scaled on each axis; at 1366 wide,
    ''' m_larghezza_margine is 1366 * 10 / 1024, about 13.3.
    ''' </summary>
    Private m_altezza_margine As Single
    Private m_larghezza_RSS As Single
    Private m_larghezza_superiore As Single
    Private m_larghezza_numero As Single
    Private m_larghezza_margine As Single
    ''' <summary>
    ''' Updates the number panel's text. It is created in ImpostaProporzioni, so numbers cannot be
    ''' shown before that method has run.
    ''' </summary>
    Private m_aggiorna2 As Aggiorna2
    ''' <summary>
    ''' Last page of each kind shown in the main frame, kept so BloccaPageSlide can dispose it; each
    ''' CaricaPage call overwrites its own field.
    ''' </summary>
    Private m_slide As Slide
    Private m_news As News
    Private m_meteo As Meteo
    Private m_oroscopo As Oroscopo
    Private m_video As Video
    ''' <summary>
    ''' When False, CaricaPageRss replaces the feed page's logo with the image bundled in the
    ''' application.
    ''' </summary>
    Private m_sw_rss As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shows a Slide page in the main frame and sets the frame's width, height and margins, which
    ''' the other CaricaPage methods do not do. It also sizes the number panel and loads the header.
    ''' </summary>
    Public Sub CaricaPageSlide()

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try

            Dim slide As Slide
            slide = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_slide)

            m_slide = slide
            slide.Altezza = m_altezza
            slide.Larghezza = m_larghezza
            ' AdattaGrandezza runs after both sizes are assigned so the page works from the scaled
            ' values.
            slide.AdattaGrandezza()
            slide.ClearSlide()
            Me.fraSlide.Height = m_altezza
            Me.fraSlide.Width = m_larghezza
            ' No left margin; the top, right and bottom use the scaled 10-unit margins.
            Me.fraSlide.Margin = New Thickness(0, m_altezza_margine, m_larghezza_margine, m_altezza_margine)
            Me.fraSlide.Navigate(slide)

            PosizionaBloccoNumero()
            Dim superiore As Superiore
            superiore = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            ' The header shows the name supplied by the slide manager; the same three steps repeat
            ' in every CaricaPage method.
            Dim nome As String = Generale.p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome)
            Me.fraSuperiore.Height = m_altezza_superiore
            Me.fraSuperiore.Width = m_larghezza_superiore
            Me.wrpBloccoGrande.Width = m_larghezza_superiore
            ' Forces a synchronous layout pass, so the new widths are measured before the header
            ' margin is applied and the header page is navigated.
            Me.UpdateLayout()
            Me.fraSuperiore.Margin = New Thickness(0, 0, m_larghezza_margine, 0)
            Me.fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Shows a News page in the main frame. The frame's height is read back from the page after
    ''' AdattaGrandezza rather than taken from m_altezza, and the frame's width and margin are left
    ''' as they were.
    ''' </summary>
    Public Sub CaricaPageNews()

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try

            Dim news As News
            news = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_news)
            m_news = news
            news.Larghezza = m_larghezza
            news.Altezza = m_altezza
            news.AdattaGrandezza()

            Me.fraSlide.Height = news.Altezza
            Me.fraSlide.Navigate(news)

            Dim superiore As Superiore
            superiore = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            Dim nome As String = Generale.p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome)
            Me.fraSuperiore.Visibility = Visibility.Visible
            Me.fraSuperiore.Height = m_altezza_superiore
            Me.fraSuperiore.Width = m_larghezza_superiore
            Me.fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Same sequence as CaricaPageNews, with a Meteo page kept in m_meteo.
    ''' </summary>
    Public Sub CaricaPageMeteo()

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try

            Dim meteo As Meteo
            meteo = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_meteo)
            m_meteo = meteo
            meteo.Larghezza = m_larghezza
            meteo.Altezza = m_altezza
            meteo.AdattaGrandezza()
            Me.fraSlide.Height = meteo.Altezza
            Me.fraSlide.Navigate(meteo)

            Dim superiore As Superiore
            superiore = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            Dim nome As String = Generale.p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome)
            Me.fraSuperiore.Visibility = Visibility.Visible
            Me.fraSuperiore.Height = m_altezza_superiore
            Me.fraSuperiore.Width = m_larghezza_superiore
            Me.fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Same sequence as CaricaPageNews, with an Oroscopo page kept in m_oroscopo.
    ''' </summary>
    Public Sub CaricaPageOroscopo()

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try

            Dim oroscopo As Oroscopo
            oroscopo = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_oroscopo)
            m_oroscopo = oroscopo
            oroscopo.Larghezza = m_larghezza
            oroscopo.Altezza = m_altezza
            oroscopo.AdattaGrandezza()
            Me.fraSlide.Height = oroscopo.Altezza
            Me.fraSlide.Navigate(oroscopo)

            Dim superiore As Superiore
            superiore = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            Dim nome As String = Generale.p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome)
            Me.fraSuperiore.Visibility = Visibility.Visible
            Me.fraSuperiore.Height = m_altezza_superiore
            Me.fraSuperiore.Width = m_larghezza_superiore
            Me.fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Same sequence as CaricaPageNews, with a Video page kept in m_video.
    ''' </summary>
    Public Sub CaricaPageVideo()

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try

            Dim video As Video
            video = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_video)
            m_video = video
            video.Larghezza = m_larghezza
            video.Altezza = m_altezza
            video.AdattaGrandezza()
            Me.fraSlide.Height = video.Altezza
            Me.fraSlide.Navigate(video)

            Dim superiore As Superiore
            superiore = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore)
            superiore.Larghezza = m_larghezza_superiore
            superiore.Altezza = m_altezza_superiore
            superiore.AdattaGrandezza()
            Dim nome As String = Generale.p_gestore.GestioneSlide.NomeFarmacia
            superiore.CambiaNome(nome)
            Me.fraSuperiore.Visibility = Visibility.Visible
            Me.fraSuperiore.Height = m_altezza_superiore
            Me.fraSuperiore.Width = m_larghezza_superiore
            Me.fraSuperiore.Navigate(superiore)

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Loads a new RSS2 page into the feed frame at its scaled size. It is not kept in a field, so
    ''' BloccaPageSlide finds it again through fraRSS.Content.
    ''' </summary>
    Public Sub CaricaPageRss()

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try

            Dim rss As RSS2
            rss = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_rss2)
            rss.Altezza = m_altezza_RSS
            rss.Larghezza = m_larghezza_RSS
            rss.AdattaGrandezza()
            If Not m_sw_rss Then
                ' Pack URI to an image compiled into the application's resources.
                Dim logo As String = "pack://application:,,,/immagini/logoiopromo.png"
                rss.CambiaLogo(logo)
            End If
            Me.fraRSS.Height = m_altezza_RSS
            Me.fraRSS.Width = m_larghezza_RSS
            ' No left or top margin, so the feed frame sits against the scaled right and bottom
            ' margins.
            Me.fraRSS.Margin = New Thickness(0, 0, m_larghezza_margine, m_altezza_margine)
            Me.fraRSS.Navigate(rss)

        Catch ex As Exception

            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)

        End Try

    End Sub

    ''' <summary>
    ''' Disposes every stored main page, shows a Nuvola page in their place and empties the feed
    ''' frame.
    ''' </summary>
    Public Sub BloccaPageSlide()

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try

            ' The array holds copies of the field references, so clearing its entries leaves the
            ' fields set; the statement after the loop clears the fields.
            Dim pagine() As Object = {m_slide, m_news, m_meteo, m_oroscopo, m_video}

            For i_sc = 0 To pagine.Length - 1
                If Not pagine(i_sc) Is Nothing Then
                    ' Dispose is resolved at run time on an Object, so each stored page type must
                    ' expose a Dispose method.
                    pagine(i_sc).Dispose()
                    pagine(i_sc) = Nothing
                End If
            Next
            m_slide = Nothing : m_news = Nothing : m_meteo = Nothing : m_oroscopo = Nothing : m_video = Nothing
            ' Clears the frame so it no longer holds a disposed page before the Nuvola page is
            ' navigated in.
            Me.fraSlide.Content = Nothing
            Dim slide As Nuvola
            slide = Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_nuvola)
            slide.Altezza = m_altezza
            slide.Larghezza = m_larghezza
            slide.AdattaGrandezza()
            Me.fraSlide.Navigate(slide)

            ' Content must be an RSS2 or Nothing. Any other content makes the conversion throw,
            ' which is logged, and the frame is then not cleared.
            Dim rss As RSS2 = fraRSS.Content
            If Not rss Is Nothing Then rss.Dispose()
            Me.fraRSS.Content = Nothing

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Sizes the number panel with a layout transform instead of changing its Width and Height, so
    ''' the design sizes that ImpostaProporzioni reads stay as they are.
    ''' </summary>
    Private Sub PosizionaBloccoNumero()

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione

        Try

            wrpNumeri.Margin = New Thickness(0, m_altezza_margine, 0, m_altezza_margine)
            ' Each factor is a scaled panel size divided by a fixed divisor; a scaled width of 450
            ' gives a horizontal factor of 450 / 300 = 1.5.
            Dim scala As New System.Windows.Media.ScaleTransform(Me.m_larghezza_numero / 300.0, Me.m_altezza_numero / 758.0)
            wrpNumeri.LayoutTransform = scala
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Must run before any CaricaPage method and before AvanzaNumeroRete. Each size is the frame's
    ''' current size scaled from 1024 by 768 to the screen; at 1920 by 1080, a frame 512 wide and
    ''' 384 high becomes 960 by 540. Calling it again after the CaricaPage methods have resized the
    ''' frames would scale the already-scaled sizes a second time.
    ''' </summary>
    Public Sub ImpostaProporzioni(_visualizza_rss As Boolean)

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione

        Try

            Dim larghezza_risoluzione As Double = Generale.p_gestore.Globali.LarghezzaRisoluzione
            Dim altezza_risoluzione As Double = Generale.p_gestore.Globali.AltezzaRisoluzione

            m_altezza_RSS = altezza_risoluzione * fraRSS.Height / 768
            m_larghezza_RSS = larghezza_risoluzione * fraRSS.Width / 1024
            m_altezza_numero = altezza_risoluzione * wrpNumeri.Height / 768
            m_larghezza_numero = larghezza_risoluzione * wrpNumeri.Width / 1024
            m_altezza_margine = altezza_risoluzione * 10 / 768
            m_larghezza_margine = larghezza_risoluzione * 10 / 1024
            m_altezza_superiore = altezza_risoluzione * fraSuperiore.Height / 768
            m_larghezza_superiore = larghezza_risoluzione * fraSuperiore.Width / 1024
            m_altezza = altezza_risoluzione * fraSlide.Height / 768
            m_larghezza = larghezza_risoluzione * fraSlide.Width / 1024
            m_sw_rss = _visualizza_rss
            ' A new Aggiorna2 is created on each call and bound to the number panel.
            m_aggiorna2 = New Aggiorna2
            m_aggiorna2.Wrap = wrpNumeri

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Hands the numbers to Aggiorna2, plays the call sounds unless _no_suono is True, then
    ''' refreshes the panel text. If ImpostaProporzioni has not run, m_aggiorna2 is Nothing and the
    ''' resulting exception is logged.
    ''' </summary>
    Public Sub AvanzaNumeroRete(_numeri As BradeNor.GestioneDati.NumeriEliminacodeComplesso,
                                Optional _no_suono As Boolean = False)

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try

            Dim numeri_elim As GestioneDati.NumeriEliminacodeComplesso = _numeri
            m_aggiorna2.Numeri = numeri_elim
            Dim tempo As Integer = Generale.p_gestore.Imp.ScriviNumero

            If Not _no_suono Then EseguiSuono(numeri_elim)
            ' The sound starts before the text changes. Invoke runs the update on the panel's
            ' dispatcher, so this method can be called from a non-UI thread, and waits for it, so
            ' the next call cannot replace the numbers before they are shown.
            wrpNumeri.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New d_aggiorna(AddressOf m_aggiorna2.AggiornaTesto))
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Builds three clip paths under Percorsi.Audio2: the clip named by GestioneSlide.Suoni.Suono,
    ''' a letter clip and a number clip. Suoni.Tipo then picks what plays: 0 plays the named clip
    ''' alone, 1 plays all three in sequence, and 2 plays the letter and the number. Any other Tipo
    ''' plays nothing.
    ''' </summary>
    Private Sub EseguiSuono(_numeri As BradeNor.GestioneDati.NumeriEliminacodeComplesso)

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try

            If Not Generale.p_gestore.GestioneSlide Is Nothing Then
                ' Servizio is used as an index into this array, so 0 maps to A and 8 to I. A value
                ' outside 0 to 8 throws, the exception is logged, and no sound plays.
                Dim lettere() As String = {"A", "B", "C", "D", "E", "F", "G", "H", "I"}
                _numeri.Item(0)
                Dim percorso_suono_magg As String = Generale.p_gestore.Percorsi.Audio2 + "suoni\" + Generale.p_gestore.GestioneSlide.Suoni.Suono + ".wav"
                ' Val drops leading zeros, so a Numero of "007" selects numeri\7.wav.
                Dim percorso_suono_num As String = Generale.p_gestore.Percorsi.Audio2 + "numeri\" + (Val(_numeri.Numero)).ToString + ".wav"
                Dim percorso_suono_lett As String = Generale.p_gestore.Percorsi.Audio2 + "lettere\" + lettere((CInt(_numeri.Servizio))).ToString + ".wav"
                Dim t As Byte = Generale.p_gestore.GestioneSlide.Suoni.Tipo
                Select Case t
                    Case 0
                        ' A missing file is skipped without a sound.
                        If System.IO.File.Exists(percorso_suono_magg) Then My.Computer.Audio.Play(percorso_suono_magg)

                    Case 1
                        Dim pars() As String = {percorso_suono_magg, percorso_suono_lett, percorso_suono_num}
                        ' The sequence runs on a new thread because SecondoSuono sleeps between
                        ' clips, and sleeping here would hold up the caller and the panel update
                        ' that follows.
                        Dim thr As New System.Threading.Thread(AddressOf SecondoSuono)
                        thr.Start(pars)

                    Case 2
                        Dim pars() As String = {percorso_suono_lett, percorso_suono_num}
                        Dim thr As New System.Threading.Thread(AddressOf SecondoSuono)
                        thr.Start(pars)
                End Select

            End If
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try

    End Sub

    ''' <summary>
    ''' Plays each existing file in order, starting one and waiting 800 ms before starting the next.
    ''' A missing file is skipped with no pause.
    ''' </summary>
    Private Sub SecondoSuono(sender As Object)

        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
        Try
            Dim percorsi() As String = sender
            For i_sc = 0 To percorsi.Length - 1
                If System.IO.File.Exists(percorsi(i_sc)) Then
                    My.Computer.Audio.Play(percorsi(i_sc))
                    System.Threading.Thread.Sleep(800)
                End If
            Next
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, NomeCompleto)
        End Try
    End Sub

    Public Sub Dispose()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim NomeCompleto As String = m_nomeclasse + "." + NomeFunzione
    End Sub

#Region " USER "

    ''' <summary>
    ''' Parameterless delegate matching Aggiorna2.AggiornaTesto, so the text update can be passed to
    ''' Dispatcher.Invoke.
    ''' </summary>
    Public Delegate Sub d_aggiorna()

#End Region

End Class

' Drives a WPF display page with an RSS frame and a panel of numbered grids. ImpostaProporzioni
' must run first: it sizes the ticker, records whether RSS is shown, creates the Aggiorna3 helper
' bound to wrpNumeri and applies styles. CaricaPageRss then loads the ticker page at that size.
' Each AvanzaNumeroRete call plays a sound and pushes new numbers to the helper on the UI thread.
' The ticker, sizing, styling, number and sound methods catch their own exceptions and log them
' under the class-qualified method name.
Imports System.Windows
Imports System.Windows.Controls

Public Class Layout4

    ''' <summary>
    ''' Full type name, used as the prefix of every logged function name, e.g.
    ''' "BradeNor.Layout4.AvanzaNumeroRete".
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    ''' <summary>
    ''' Matches the signature of AggiornaTesto so that method can be handed to Dispatcher.Invoke.
    ''' </summary>
    Public Delegate Sub d_aggiorna()

    Private m_larghezza As Single
    Private m_altezza As Single

    Private m_altezza_RSS As Single
    Private m_altezza_superiore As Single
    Private m_altezza_numero As Single
    Private m_altezza_margine As Single

    Private m_larghezza_RSS As Single
    Private m_larghezza_superiore As Single
    Private m_larghezza_numero As Single
    Private m_larghezza_margine As Single

    Private m_aggiorna3 As Aggiorna3

    ''' <summary>
    ''' Set by ImpostaProporzioni and read by CaricaPageRss: while it is false, the ticker page gets
    ''' the pack URI logo image.
    ''' </summary>
    Private m_sw_rss As Boolean


#Region "RSS"
    Public Sub CaricaPageRss()
        Dim nm As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_funzione As String = m_nomeclasse & "." & nm

        Try
            Dim pagina_rss As RSS2 = _
                Generale.p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_rss2)

            ' These sizes stay zero until ImpostaProporzioni has run, so loading the ticker before
            ' it passes a zero-sized frame.
            pagina_rss.Altezza = m_altezza_RSS
            pagina_rss.Larghezza = m_larghezza_RSS
            pagina_rss.AdattaGrandezza()
            If Not m_sw_rss Then
                Dim mylogo As String = "pack://application:,,,/immagini/logoiopromo.png"
                pagina_rss.CambiaLogo(mylogo)
            End If
            fraRSS.Navigate(pagina_rss)


        Catch ex As Exception
            Dim gestore_errori As New BradeNor.Comunicazione.Errori
            gestore_errori.RegistraErrore(ex.ToString, nome_funzione)
        End Try
    End Sub
#End Region

#Region "moduli"

    Private Sub PosizionaBloccoNumero()

        Dim nm As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_funzione As String = m_nomeclasse & "." & nm

    End Sub
#End Region

#Region "moduli"
    Public Sub ImpostaProporzioni(ByVal _visualizza_rss As Boolean)
        Dim nm As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_funzione As String = m_nomeclasse & "." & nm

        Try

            Dim larghezza As Double = Generale.p_gestore.Globali.LarghezzaRisoluzione
            Dim altezza As Double = Generale.p_gestore.Globali.AltezzaRisoluzione
            ' The ticker frame scaled from the 768x1024 design to the screen, as in Layout5.
            m_altezza_RSS = altezza * fraRSS.Height / 1024
            ' Width divides by 768 the same way: a frame designed 384 wide on a 1536-wide screen
            ' becomes 768.
            m_larghezza_RSS = larghezza * fraRSS.Width / 768

            'se visualizza rss_2.0
            m_sw_rss = _visualizza_rss

            'controlli
            m_aggiorna3 = New Aggiorna3
            ' This must happen before any AvanzaNumeroRete call, which otherwise hits a Nothing
            ' helper and only logs the error.
            m_aggiorna3.Wrap = Me.wrpNumeri
            ImpostaStili(_visualizza_rss)

        Catch ex As Exception
            Dim gestore_errori As New BradeNor.Comunicazione.Errori
            gestore_errori.RegistraErrore(ex.ToString, nome_funzione)

        End Try
    End Sub

#End Region

#Region "stile"
    Public Sub ImpostaStili(ByVal _rss As Boolean)
        Dim nm As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_funzione As String = m_nomeclasse & "." & nm

        Try
            Dim nome_stile As String
            Dim visibilita As Visibility
            ' With the ticker, unsuffixed resource keys are used and the fifth grid is collapsed.
            ' Without it, keys end in "24", for example "GridContenitore24", and the fifth grid
            ' shows.
            If _rss Then
                nome_stile = ""
                visibilita = Visibility.Collapsed
            Else
                nome_stile = "24"
                visibilita = Visibility.Visible
            End If


            ' Late-bound: each child must expose Style and Children, with the Rectangle at 0, the
            ' number WrapPanel at 1 and the desk WrapPanel at 2, as Aggiorna3 fills them.
            For Each grid As Object In wrpNumeri.Children
                ' FindResource throws on a missing key, which stops styling for this grid and any
                ' later ones; the error is then logged.
                grid.Style = _
                    System.Windows.Application.Current.FindResource("GridContenitore" & nome_stile)

                Dim contenitore As WrapPanel = grid.Children.Item(1)
                contenitore.Style = _
                    System.Windows.Application.Current.FindResource("WrapPanelContenitorenumero" & nome_stile)
                Dim numero As TextBlock = contenitore.Children.Item(0)
                numero.Style = _
                    System.Windows.Application.Current.FindResource("TextBlockNumero" & nome_stile)

                'testo cassa
                Dim contenitore_cassa As WrapPanel = grid.Children.Item(2)
                contenitore_cassa.Style = _
                    System.Windows.Application.Current.FindResource("WrapPanelContenitoreScritta" & nome_stile)
                Dim testo_cassa As TextBlock = contenitore_cassa.Children.Item(0)
                testo_cassa.Style = _
                    System.Windows.Application.Current.FindResource("TextBlockScritta" & nome_stile)

            Next
            ' Aggiorna3 still writes to this fifth grid while it is collapsed.
            wrpNumeri.Children.Item(4).Visibility = visibilita

        Catch ex As Exception
            Dim gestore_errori As New BradeNor.Comunicazione.Errori
            gestore_errori.RegistraErrore(ex.ToString, nome_funzione)
        End Try
    End Sub

#End Region

#Region "gestione numeri"

    Public Sub AvanzaNumeroRete(ByVal _numeri As BradeNor.GestioneDati.NumeriEliminacodeComplesso, Optional ByVal _no_suono As Boolean = False)
        Dim nm As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_funzione As String = m_nomeclasse & "." & nm

        Try
            Dim local_numeri As GestioneDati.NumeriEliminacodeComplesso = _numeri

            m_aggiorna3.Numeri = local_numeri

            'suono
            If Not _no_suono Then
                ' The sound starts before the display update; passing _no_suono as True skips it.
                EseguiSuono()
            End If


            ' Run on the panel's dispatcher so the update runs on the UI thread even when this is
            ' called from another thread; Invoke waits for it, so the next call cannot replace the
            ' numbers before they are shown.
            wrpNumeri.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Normal, New d_aggiorna(AddressOf m_aggiorna3.AggiornaTesto))


        Catch ex As Exception
            ' AggiornaTesto swallows its own exceptions, so this handler sees only failures
            ' outside it, such as a missing helper.
            Dim gestore_errori As New BradeNor.Comunicazione.Errori
            gestore_errori.RegistraErrore(ex.ToString, nome_funzione)
        End Try
    End Sub

    Private Sub EseguiSuono()
        Dim nm As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_funzione As String = m_nomeclasse & "." & nm

        Try
            ' Without slide settings no sound is attempted.
            If Not Generale.p_gestore.GestioneSlide Is Nothing Then
                ' Percorsi.Audio2, the pack fetched for layouts 2 and 3, must end with a path
                ' separator, since "suoni\" is appended directly.
                Dim myaudio As String = Generale.p_gestore.Percorsi.Audio2 & _
                                        "suoni\" & Generale.p_gestore.GestioneSlide.Suoni.Suono & _
                                        ".wav"

                ' A missing file is skipped without error; for Suono "1" the file sought is
                ' "suoni\1.wav" under Audio2. My.Computer.Audio.Play returns at once and plays in
                ' the background.
                If IO.File.Exists(myaudio) Then
                    My.Computer.Audio.Play(myaudio)
                End If
            End If
        Catch ex As Exception
            Dim gestore_errori As New BradeNor.Comunicazione.Errori
            gestore_errori.RegistraErrore(ex.ToString, nome_funzione)
        End Try
    End Sub

#End Region

#Region "dispose"
    Public Sub Dispose()
        Dim nm As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nome_funzione As String = m_nomeclasse & "." & nm

    End Sub

#End Region

End Class

' Sizes and fills the frames of a full-screen layout: fraSlide holds the main content, fraRSS a
' feed strip and fraSuperiore a top banner. ImpostaProporzioni must run before the loaders,
' because it computes the shared fields m_larghezza, m_altezza, m_altezza_RSS and
' m_altezza_superiore that they give to each page. Each loader gets a page from
' p_gestore.GestInterfacce.CreaPagina, casts it, sets its size, calls AdattaGrandezza and
' navigates a frame to it. The News, Meteo, Oroscopo and Video loaders split the height between
' the content page and a Superiore banner. Each method except Dispose catches exceptions and logs
' them through Comunicazione.Errori without rethrowing.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Interop

''' <summary>
''' Definisce il Layout di Base
''' </summary>
''' <remarks></remarks>
Partial Public Class Layout1

	''' <summary>
	''' Full type name, prefixed to each method name so logged errors show where they came from.
	''' </summary>
	Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
	''' <summary>
	''' Shadows hides any inherited member with the same name, so inside this class these fields are
	''' the content size computed by ImpostaProporzioni.
	''' </summary>
	Private Shadows m_larghezza As Single
	Private Shadows m_altezza As Single
	''' <summary>
	''' Height of the feed strip; it keeps its old value, 0 at first, when ImpostaProporzioni runs
	''' with the strip off.
	''' </summary>
	Private m_altezza_RSS As Single
	Private m_altezza_superiore As Single

	''' <summary>
	''' Ridimensiona in base alla visualizzazione o meno dell'RSS
	''' <param name="_visualizza_rss">Visualizza RSS</param>
	''' </summary>
	''' <remarks></remarks>
	Public Sub ImpostaProporzioni(ByVal _visualizza_rss As Boolean)
		Dim NomeMetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
		Dim nomecompleto As String = m_nomeclasse & "." & NomeMetodo
		Try
			' Sizes are taken from the screen resolution in the globals, not from the window's
			' current size.
			Dim lrg As Double = p_gestore.Globali.LarghezzaRisoluzione
			Dim alt As Double = p_gestore.Globali.AltezzaRisoluzione
			If _visualizza_rss Then
				' Design heights from the XAML assume a 1024x768 screen and are scaled by alt/768;
				' for example, alt 1080 and fraRSS.Height 100 give 140.625. These are the current
				' frame heights, and the loaders overwrite them, so a later call scales from the
				' changed values.
				m_altezza_RSS = alt * fraRSS.Height / 768
				m_altezza = alt * fraSlide.Height / 768
				' Width scales by lrg/1024; a 1024-wide frame on a 1920 screen becomes 1920.
				m_larghezza = lrg * fraSlide.Width / 1024

				' The banner height is computed in both branches because the News, Meteo, Oroscopo
				' and Video loaders subtract it from m_altezza.
				m_altezza_superiore = alt * fraSuperiore.Height / 768
			Else
				' With no feed strip, the content takes the whole resolution.
				m_altezza = alt
				m_larghezza = lrg
				m_altezza_superiore = alt * fraSuperiore.Height / 768
				fraRSS.Visibility = Windows.Visibility.Collapsed
			End If
			' The banner stays hidden until a loader that uses it makes it visible.
			fraSuperiore.Visibility = Windows.Visibility.Collapsed
		Catch ex As Exception
			' The error is only logged, so the caller cannot tell that the step failed.
			Dim logerr As New Comunicazione.Errori
			logerr.RegistraErrore(ex.ToString(), nomecompleto)
		End Try
	End Sub

	''' <summary>
	''' Dimensiona
	''' </summary>
	''' <remarks></remarks>
	Public Sub AdattaDimensione()
		Dim NomeMetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
		Dim nomecompleto As String = m_nomeclasse & "." & NomeMetodo
		Try
			Me.Width = p_gestore.Globali.LarghezzaRisoluzione
			Me.Height = p_gestore.Globali.AltezzaRisoluzione
		Catch ex As Exception
			Dim logerr As New Comunicazione.Errori
			logerr.RegistraErrore(ex.ToString(), nomecompleto)
		End Try
	End Sub

	''' <summary>
	''' Carica slide classica
	''' </summary>
	''' <remarks></remarks>
	Public Sub CaricaPageSlide()
		Dim NomeMetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
		Dim nomecompleto As String = m_nomeclasse & "." & NomeMetodo
		Try
			' Clears any banner left by an earlier loader and collapses it, so the classic slide
			' can use the full m_altezza.
			fraSuperiore.Navigate(Nothing)
			fraSuperiore.Source = Nothing
			fraSuperiore.Visibility = Windows.Visibility.Collapsed

			' If the page returned is not a Slide, DirectCast throws. The catch then logs the
			' error and the frame keeps its previous page.
			Dim _pg As Slide = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_slide), Slide)
			_pg.Larghezza = m_larghezza
			_pg.Altezza = m_altezza
			_pg.AdattaGrandezza()
			_pg.ClearSlide()
			_pg.CaricaLogo()
			' The frame is resized to match the page, because the loaders that use the banner
			' shrink fraSlide.Height.
			fraSlide.Height = m_altezza
			fraSlide.Width = m_larghezza
			fraSlide.Navigate(_pg)
		Catch ex As Exception
			Dim logerr As New Comunicazione.Errori
			logerr.RegistraErrore(ex.ToString(), nomecompleto)
		End Try
	End Sub

	''' <summary>
	''' Carica Pagina RSS
	''' </summary>
	''' <remarks></remarks>
	Public Sub CaricaPageRSS()
		Dim NomeMetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
		Dim nomecompleto As String = m_nomeclasse & "." & NomeMetodo
		Try
			' The RSS page gets the full content width but only m_altezza_RSS in height. That
			' value is 0 or stale when the strip was turned off, and fraRSS is then collapsed
			' anyway.
			Dim _pg As RSS = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_rss), RSS)
			_pg.Larghezza = m_larghezza
			_pg.Altezza = m_altezza_RSS
			_pg.AdattaGrandezza()
			_pg.GrandezzaFont()
			fraRSS.Height = m_altezza_RSS
			fraRSS.Width = m_larghezza
			fraRSS.Navigate(_pg)
		Catch ex As Exception
			Dim logerr As New Comunicazione.Errori
			logerr.RegistraErrore(ex.ToString(), nomecompleto)
		End Try
	End Sub

	''' <summary>
	''' Slide news
	''' </summary>
	''' <remarks></remarks>
	Public Sub CaricaPageNews()
		Dim NomeMetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
		Dim nomecompleto As String = m_nomeclasse & "." & NomeMetodo
		Try

			Dim _pg As News = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_news), News)
			_pg.Larghezza = m_larghezza
			' Content height is the total minus the banner; for example, 1080 minus 120 gives 960.
			_pg.Altezza = m_altezza - m_altezza_superiore
			_pg.AdattaGrandezza()
			fraSlide.Height = _pg.Altezza
			fraSlide.Navigate(_pg)

			' The banner is built after the content. If the content step throws, the banner is
			' skipped and may keep showing its old page.
			Dim _pm As Superiore = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore), Superiore)
			_pm.Larghezza = m_larghezza
			_pm.Altezza = m_altezza_superiore
			_pm.AdattaGrandezza()
			' NomeFarmacia is pushed into the banner through CambiaNome each time it loads.
			Dim _nome As String = p_gestore.GestioneSlide.NomeFarmacia
			_pm.CambiaNome(_nome)
			' This undoes the collapse applied by ImpostaProporzioni and CaricaPageSlide.
			fraSuperiore.Visibility = Windows.Visibility.Visible
			fraSuperiore.Height = m_altezza_superiore
			fraSuperiore.Width = m_larghezza
			fraSuperiore.Navigate(_pm)

		Catch ex As Exception
			Dim logerr As New Comunicazione.Errori
			logerr.RegistraErrore(ex.ToString(), nomecompleto)
		End Try
	End Sub

	''' <summary>
	''' Meteo
	''' </summary>
	''' <remarks></remarks>
	Public Sub CaricaPageMeteo()
		Dim NomeMetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
		Dim nomecompleto As String = m_nomeclasse & "." & NomeMetodo
		Try
			' Same split as CaricaPageNews; only the page type differs.
			Dim _pg As Meteo = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_meteo), Meteo)
			_pg.Larghezza = m_larghezza
			_pg.Altezza = m_altezza - m_altezza_superiore
			_pg.AdattaGrandezza()
			fraSlide.Height = _pg.Altezza
			fraSlide.Navigate(_pg)

			Dim _pm As Superiore = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore), Superiore)
			_pm.Larghezza = m_larghezza
			_pm.Altezza = m_altezza_superiore
			_pm.AdattaGrandezza()
			Dim _nome As String = p_gestore.GestioneSlide.NomeFarmacia
			_pm.CambiaNome(_nome)
			fraSuperiore.Visibility = Windows.Visibility.Visible
			fraSuperiore.Height = m_altezza_superiore
			fraSuperiore.Width = m_larghezza
			fraSuperiore.Navigate(_pm)

		Catch ex As Exception
			Dim logerr As New Comunicazione.Errori
			logerr.RegistraErrore(ex.ToString(), nomecompleto)
		End Try
	End Sub

	''' <summary>
	''' Oroscopo
	''' </summary>
	''' <remarks></remarks>
	Public Sub CaricaPageOroscopo()
		Dim NomeMetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
		Dim nomecompleto As String = m_nomeclasse & "." & NomeMetodo
		Try
			' Same split as CaricaPageNews; only the page type differs.
			Dim _pg As Oroscopo = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_oroscopo), Oroscopo)
			_pg.Larghezza = m_larghezza
			_pg.Altezza = m_altezza - m_altezza_superiore
			_pg.AdattaGrandezza()
			fraSlide.Height = _pg.Altezza
			fraSlide.Navigate(_pg)

			Dim _pm As Superiore = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore), Superiore)
			_pm.Larghezza = m_larghezza
			_pm.Altezza = m_altezza_superiore
			_pm.AdattaGrandezza()
			Dim _nome As String = p_gestore.GestioneSlide.NomeFarmacia
			_pm.CambiaNome(_nome)
			fraSuperiore.Visibility = Windows.Visibility.Visible
			fraSuperiore.Height = m_altezza_superiore
			fraSuperiore.Width = m_larghezza
			fraSuperiore.Navigate(_pm)

		Catch ex As Exception
			Dim logerr As New Comunicazione.Errori
			logerr.RegistraErrore(ex.ToString(), nomecompleto)
		End Try
	End Sub

	''' <summary>
	''' Video
	''' </summary>
	''' <remarks></remarks>
	Public Sub CaricaPageVideo()
		Dim NomeMetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
		Dim nomecompleto As String = m_nomeclasse & "." & NomeMetodo
		Try
			' Same split as CaricaPageNews; only the page type differs.
			Dim _pg As Video = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_video), Video)
			_pg.Larghezza = m_larghezza
			_pg.Altezza = m_altezza - m_altezza_superiore
			_pg.AdattaGrandezza()
			fraSlide.Height = _pg.Altezza
			fraSlide.Navigate(_pg)

			Dim _pm As Superiore = DirectCast(p_gestore.GestInterfacce.CreaPagina(GestoreInterfacce.e_interfaccia.e_superiore), Superiore)
			_pm.Larghezza = m_larghezza
			_pm.Altezza = m_altezza_superiore
			_pm.AdattaGrandezza()
			Dim _nome As String = p_gestore.GestioneSlide.NomeFarmacia
			_pm.CambiaNome(_nome)
			fraSuperiore.Visibility = Windows.Visibility.Visible
			fraSuperiore.Height = m_altezza_superiore
			fraSuperiore.Width = m_larghezza
			fraSuperiore.Navigate(_pm)

		Catch ex As Exception
			Dim logerr As New Comunicazione.Errori
			logerr.RegistraErrore(ex.ToString(), nomecompleto)
		End Try
	End Sub

	''' <summary>
	''' Distruzione
	''' </summary>
	''' <remarks></remarks>
	Public Sub Dispose()
		' The body only builds the qualified name. Nothing is released and the frames keep their
		' pages.
		Dim NomeMetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
		Dim nomecompleto As String = m_nomeclasse & "." & NomeMetodo
	End Sub

End Class

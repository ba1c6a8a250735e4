' Keeps one reference for each page of the main frame and for the licence window. CreaPagina and
' CreaFinestra each build a fresh instance of the requested kind, store it in the matching field
' and return it. The properties expose the instance most recently built or assigned, so other code
' can reach the page currently shown. Dispose drops every reference and calls Dispose first on the
' layouts, the slide and both RSS pages. Each method logs any exception through Errori under
' "class.method" instead of rethrowing, and the factory methods then return Nothing.
Imports BradeNor.Comunicazione
Imports System.Windows.Forms.Integration

Public Class GestoreInterfacce

#Region " MEMBRI PRIVATI"

    ''' <summary>
    ''' Full type name set in the constructor; every method prefixes it to its own name so the error
    ''' log shows where an exception was raised.
    ''' </summary>
    Private m_nomeclasse As String                          ' Nome della classe
    ''' <summary>
    ''' The only field typed as a window rather than a page; it is filled by CreaFinestra, not
    ''' CreaPagina.
    ''' </summary>
    Private m_inslicenza As InserisciLicenza                ' ed altre possibili interfacce
    Private m_caricamento As Caricamento
    Private m_layout1 As Layout1
    Private m_layout2 As Layout2
    Private m_layout3 As Layout3
    Private m_layout4 As Layout4
    Private m_layout5 As Layout5
    Private m_slide As Slide
    Private m_superiore As Superiore
    Private m_rss As RSS
    Private m_news As News
    Private m_video As Video
    Private m_meteo As Meteo
    Private m_oroscopo As Oroscopo
    Private m_info As Info
    Private m_nuvola As Nuvola
    Private m_rss2 As RSS2

#End Region


#Region " PROPRIETA"

    ' DATI DI SISTEMA
    Public Property InsLicenza() As InserisciLicenza
        Get
            Return m_inslicenza
        End Get
        Set(ByVal value As InserisciLicenza)
            m_inslicenza = value
        End Set
    End Property

    Public Property Caricamento() As Caricamento
        Get
            Return m_caricamento
        End Get
        Set(ByVal value As Caricamento)
            m_caricamento = value
        End Set
    End Property

    Public Property Layout1() As Layout1
        Get
            Return m_layout1
        End Get
        Set(ByVal value As Layout1)
            m_layout1 = value
        End Set
    End Property

    Public Property Layout2() As Layout2
        Get
            Return m_layout2
        End Get
        Set(ByVal value As Layout2)
            m_layout2 = value
        End Set
    End Property

    Public Property Layout3() As Layout3
        Get
            Return m_layout3
        End Get
        Set(ByVal value As Layout3)
            m_layout3 = value
        End Set
    End Property

    Public Property Layout4() As Layout4
        Get
            Return m_layout4
        End Get
        Set(ByVal value As Layout4)
            m_layout4 = value
        End Set
    End Property

    Public Property Layout5() As Layout5
        Get
            Return m_layout5
        End Get
        Set(ByVal value As Layout5)
            m_layout5 = value
        End Set
    End Property

    Public Property Slide() As Slide
        Get
            Return m_slide
        End Get
        Set(ByVal value As Slide)
            m_slide = value
        End Set
    End Property

    Public Property Superiore() As Superiore
        Get
            Return m_superiore
        End Get
        Set(ByVal value As Superiore)
            m_superiore = value
        End Set
    End Property

    Public Property RSS() As RSS
        Get
            Return m_rss
        End Get
        Set(ByVal value As RSS)
            m_rss = value
        End Set
    End Property

    Public Property News() As News
        Get
            Return m_news
        End Get
        Set(ByVal value As News)
            m_news = value
        End Set
    End Property

    Public Property Video() As Video
        Get
            Return m_video
        End Get
        Set(ByVal value As Video)
            m_video = value
        End Set
    End Property

    Public Property Meteo() As Meteo
        Get
            Return m_meteo
        End Get
        Set(ByVal value As Meteo)
            m_meteo = value
        End Set
    End Property

    ''' <summary>
    ''' The property is spelled Orsocopo while the field is m_oroscopo; callers must use the
    ''' property spelling.
    ''' </summary>
    Public Property Orsocopo() As Oroscopo
        Get
            Return m_oroscopo
        End Get
        Set(ByVal value As Oroscopo)
            m_oroscopo = value
        End Set
    End Property

    Public Property Info() As Info
        Get
            Return m_info
        End Get
        Set(ByVal value As Info)
            m_info = value
        End Set
    End Property

    Public Property Nuvola() As Nuvola
        Get
            Return m_nuvola
        End Get
        Set(ByVal value As Nuvola)
            m_nuvola = value
        End Set
    End Property

    Public Property RSS2() As RSS2
        Get
            Return m_rss2
        End Get
        Set(ByVal value As RSS2)
            m_rss2 = value
        End Set
    End Property

#End Region

#Region " COSTRUTTORI DELLA CLASSE"

    ''' <summary>
    ''' The constructor needs no arguments; every page field stays Nothing until CreaPagina or a
    ''' property setter fills it.
    ''' </summary>
    Public Sub New()
        ' When called from the constructor, GetCurrentMethod.ReflectedType is this class, so
        ' FullName gives its namespace-qualified name.
        m_nomeclasse = System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName
    End Sub

#End Region

#Region " METODI PUBBLICI "

    ''' ***************************************************************
    ''' RIASSEGNAZIONE DELLA PAGINA
    ''' ***************************************************************

    Public Enum e_interfaccia
        e_caricamento
        e_layout1
        e_layout2
        e_slide
        e_rss
        e_news
        e_superiore
        e_video
        e_meteo
        e_oroscopo
        e_info
        e_nuvola
        e_layout3
        e_rss2
        e_layout4
        e_layout5
    End Enum

    ''' <summary>
    ''' Separate enumeration for CreaFinestra, because windows are returned as Window rather than
    ''' Page; its single value is 0.
    ''' </summary>
    Public Enum e_interfaccia_w
        e_inserisci_licenza
    End Enum

    ''' ***************************************************************
    ''' DISTRUGGE LE INTERFACCE CREATE
    ''' ***************************************************************
    Public Sub Dispose()

        ' nomeprocedura and nomef form the location passed to RegistraErrore, the class full name
        ' followed by ".Dispose".
        Dim nomeprocedura As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim nomef As String = m_nomeclasse & "." & nomeprocedura

        ' Only Layout1 to Layout5, Slide, RSS and RSS2 have their own Dispose called; the other
        ' references are simply cleared. Steps run in order inside one Try, so if a page's Dispose
        ' throws, every later field keeps its reference.
        Try

            'Libera la pagina inserisci codice
            m_inslicenza = Nothing

            'Libera la pagina caricamento
            m_caricamento = Nothing

            'Libera la pagina layout1
            If m_layout1 IsNot Nothing Then Call m_layout1.Dispose()
            ' The IsNot Nothing check lets Dispose run when this page was never created, and
            ' clearing the field makes a second call to this Dispose skip it.
            m_layout1 = Nothing

            'Libera la pagina layout2
            If m_layout2 IsNot Nothing Then Call m_layout2.Dispose()
            m_layout2 = Nothing

            'Libera la pagina layout3
            If m_layout3 IsNot Nothing Then Call m_layout3.Dispose()
            m_layout3 = Nothing

            'Libera la pagina layout4
            If m_layout4 IsNot Nothing Then Call m_layout4.Dispose()
            m_layout4 = Nothing

            'Libera la pagina layout5
            If m_layout5 IsNot Nothing Then Call m_layout5.Dispose()
            m_layout5 = Nothing

            'Libera la pagina slide
            If m_slide IsNot Nothing Then Call m_slide.Dispose()
            m_slide = Nothing

            'Libera la pagina superiore
            m_superiore = Nothing

            'libera la pagina RSS
            If m_rss IsNot Nothing Then Call m_rss.Dispose()
            m_rss = Nothing

            'libera la pagina RSS2
            If m_rss2 IsNot Nothing Then Call m_rss2.Dispose()
            m_rss2 = Nothing

            'libera la pagina news
            m_news = Nothing

            'libera la pagina video
            m_video = Nothing

            'libera la pagina meteo
            m_meteo = Nothing

            'libera la pagina orsocopo
            m_oroscopo = Nothing

            'libera la pagina informazioni 
            m_info = Nothing

            'libera la pagina nuvola
            m_nuvola = Nothing

        Catch ex As Exception
            Dim mierr As New Errori
            mierr.RegistraErrore(ex.ToString, nomef)
        End Try
    End Sub


    ''' ***************************************************************
    ''' CREA LE PAGINE PER IL CONTROL FRAME PRINCIPALE INTERNO
    ''' ***************************************************************
    Public Function CreaPagina(ByVal _pag As e_interfaccia) As System.Windows.Controls.Page

        Dim nomeprocedura As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim nomef As String = m_nomeclasse & "." & nomeprocedura

        'Restituisce la pagina richiesta
        Try

            ' Each case builds a new instance, overwrites the matching field and returns the same
            ' object, so the property and the caller hold one instance. An instance stored earlier
            ' is replaced without its Dispose being called.
            Select Case _pag

                Case e_interfaccia.e_caricamento
                    m_caricamento = New Caricamento
                    Return m_caricamento

                Case e_interfaccia.e_layout1
                    m_layout1 = New Layout1
                    Return m_layout1

                Case e_interfaccia.e_layout2
                    m_layout2 = New Layout2
                    Return m_layout2

                ' Layout3, Layout4 and Layout5 follow the same pattern but come late in the
                ' enumeration, so their numeric values differ from their position here.
                Case e_interfaccia.e_layout3
                    m_layout3 = New Layout3
                    Return m_layout3

                Case e_interfaccia.e_layout4
                    m_layout4 = New Layout4
                    Return m_layout4

                Case e_interfaccia.e_layout5
                    m_layout5 = New Layout5
                    Return m_layout5

                Case e_interfaccia.e_slide
                    m_slide = New Slide
                    Return m_slide


                Case e_interfaccia.e_rss
                    m_rss = New RSS
                    Return m_rss

                Case e_interfaccia.e_news
                    m_news = New News
                    Return m_news


                ' Superiore is created like the other pages, but Dispose only clears its reference
                ' without calling a Dispose on it.
                Case e_interfaccia.e_superiore
                    m_superiore = New Superiore
                    Return m_superiore

                Case e_interfaccia.e_video
                    m_video = New Video
                    Return m_video

                Case e_interfaccia.e_meteo
                    m_meteo = New Meteo
                    Return m_meteo

                ' The new page is kept in m_oroscopo, which callers read through the Orsocopo
                ' property.
                Case e_interfaccia.e_oroscopo
                    m_oroscopo = New Oroscopo
                    Return m_oroscopo

                Case e_interfaccia.e_info
                    m_info = New Info
                    Return m_info

                Case e_interfaccia.e_nuvola
                    m_nuvola = New Nuvola
                    Return m_nuvola

                Case e_interfaccia.e_rss2
                    m_rss2 = New RSS2
                    Return m_rss2

                ' An enumeration value with no case, such as an integer cast to e_interfaccia
                ' outside 0 to 15, leaves every field unchanged and falls to the Return Nothing
                ' below.
                Case Else

            End Select

            ' Reached only through Case Else; callers must expect Nothing here as well as after a
            ' logged exception.
            Return Nothing


        Catch ex As Exception
            ' If a page constructor throws, the assignment to the field never happens, so the
            ' field keeps whatever instance it held before.
            Dim mierr As New Errori
            mierr.RegistraErrore(ex.ToString, nomef)
            Return Nothing
        End Try

    End Function

    ''' ***************************************************************
    ''' CREA LE PAGINE PER LE FINESTRE
    ''' ***************************************************************
    Public Function CreaFinestra(ByVal _window As e_interfaccia_w) As System.Windows.Window

        Dim nomeprocedura As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim nomef As String = m_nomeclasse & "." & nomeprocedura

        'Restituisce la finestra richiesta
        Try

            ' Same pattern as CreaPagina: the licence window is built, stored in m_inslicenza and
            ' returned, replacing any earlier instance.
            Select Case _window

                Case e_interfaccia_w.e_inserisci_licenza
                    m_inslicenza = New InserisciLicenza
                    Return m_inslicenza

                Case Else

            End Select

            ' Reached only for a value with no case; the stored window is left unchanged.
            Return Nothing

        Catch ex As Exception
            ' A constructor exception is logged under "class.CreaFinestra" and the caller receives
            ' Nothing.
            Dim mierr As New Errori
            mierr.RegistraErrore(ex.ToString, nomef)
            Return Nothing
        End Try

    End Function


#End Region

End Class

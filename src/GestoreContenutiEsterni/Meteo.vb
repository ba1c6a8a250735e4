' Reads the weather feed and caches it as Meteo.xml, with a dd/MM/yyyy stamp in data_meteo.txt,
' under the external-content folder. It then turns each city into a lowercased zone name with two
' icon URLs in a ListMeteo. LeggiDatiMeteo must run before ApplicaStili, because ApplicaStili
' hands that list to the weather interface and the list stays Nothing until the first read and
' again after Dispose. VisualizzaMeteo and CambiaZona only forward to the slide and interface
' managers. Every method logs any exception with its class.method path through
' Comunicazione.Errori instead of letting it reach the caller.
Imports System.IO
Imports System.Windows.Threading
Imports System.Xml.Linq

Namespace GestoreContenutiEsterni
    Public Class Meteo
        Private m_nomeclasse As String
        ''' <summary>
        ''' Rebuilt from scratch on every LeggiDatiMeteo call and released by Dispose.
        ''' </summary>
        Private m_lista_meteo As GestioneDati.ListMeteo

        Public Sub New()
            'imposto il nome della classe
            m_nomeclasse = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
        End Sub

        Public Sub VisualizzaMeteo()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                ' Salvo il tipo di pagine che sto caricando : "Video o News"
                Generale.p_gestore.GestioneSlide.AvvioCaricaPageMeteo()
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        ''' <summary>
        ''' Zone and day choose which icon the interface styles, and the list passed is whatever the
        ''' last LeggiDatiMeteo built.
        ''' </summary>
        Public Sub ApplicaStili(ByVal _zona As BradeNor.Meteo.e_zona, ByVal _giorno As BradeNor.Meteo.e_giorno)
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                Generale.p_gestore.GestInterfacce.Meteo.ApplicaStiliIcone(m_lista_meteo, _zona, _giorno)
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        Public Sub CambiaZona(ByVal _zona As BradeNor.Meteo.e_zona)
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                Generale.p_gestore.GestInterfacce.Meteo.CambiaZona(_zona)
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        ''' <summary>
        ''' Uses the cached file and downloads only when the stamp is missing, when it holds a
        ''' different day or month, or when the cached XML is missing or fails to load.
        ''' </summary>
        Public Sub LeggiDatiMeteo()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                Dim d_link_server As String = Generale.p_gestore.TabelleMeteo.Link
                Dim d_link_locale As String = Generale.p_gestore.Percorsi.Esterni
                'Carico la lista dei giorni
                m_lista_meteo = New GestioneDati.ListMeteo
                'Definisco le variabile
                Dim o_xml As XDocument = Nothing
                'Controllo se è il caso di scaricare l'xml
                Directory.CreateDirectory(d_link_locale)
                ' The stamp is written as dd/MM/yyyy, so it is parsed with Italian culture, whose
                ' short dates use the same day-first order.
                Dim italianCulture As New Globalization.CultureInfo("it-IT", False)
                Dim scarica As Boolean = False
                If File.Exists(d_link_locale & "data_meteo.txt") Then
                    Dim d_data As DateTime = DateTime.Parse(File.ReadAllText(d_link_locale & "data_meteo.txt"), italianCulture)
                    ' Only the day and the month are compared with today's, and either one
                    ' differing forces a download.
                    If d_data.Month <> DateTime.Now.Month Or d_data.Day <> DateTime.Now.Day Then
                        scarica = True
                    ElseIf Not File.Exists(d_link_locale & "Meteo.xml") Then
                        scarica = True
                    Else
                        Try
                            ' A load failure means the cache cannot be read, so it switches to a
                            ' download instead of ending the method.
                            o_xml = XDocument.Load(d_link_locale & "Meteo.xml")
                        Catch ex As Exception
                            scarica = True
                        End Try
                    End If
                Else
                    scarica = True
                End If
                'Scarico il file se serve
                If scarica Then
                    Dim connessione As New Comunicazione.Web
                    ' With no connection nothing is saved and o_xml keeps only what the cache
                    ' loaded. If that is Nothing, the query below throws, the outer Catch logs it
                    ' and the new list stays empty.
                    If connessione.ControlloConnessione Then
                        Dim d_link As String = d_link_server
                        Dim html As String = connessione.LeggiHtml(d_link, False)
                        o_xml = XDocument.Parse(html)
                        o_xml.Save(d_link_locale & "Meteo.xml")
                        ' The stamp is written only after the XML has been parsed and saved, so a
                        ' failed download leaves the old stamp and the next call tries again.
                        File.WriteAllText(d_link_locale & "data_meteo.txt", DateTime.Now.ToString("dd/MM/yyyy"))
                    End If
                End If
                'Leggo i dati dal file
                Dim num_fasce As Integer = (From nodi As XElement In o_xml.Descendants(XName.Get("meteo")).Elements(XName.Get("fasce")).Elements(XName.Get("time")) Select nodi).Count
                Dim giorni() As String = {"Dom", "Lun", "Mar", "Mer", "Gio", "Ven", "Sab"}
                For Each element As XElement In o_xml.Descendants(XName.Get("meteo")).Elements(XName.Get("citta"))
                    ' Zone names are stored lowercased and without spaces, as the page's image names
                    ' without "_" ("La Spezia" and la_spezia both give "laspezia").
                    ' A city without the nome attribute gives Nothing and ToLower throws.
                    Dim nome_zona As String = element.@nome
                    Dim url_icona_g1 As String = Nothing
                    Dim url_icona_g2 As String = Nothing
                    ' The number of time slots under fasce decides which icon is the second day's,
                    ' at index num_fasce - 2. So 4 slots give icons 0 and 2, 5 give 0 and 3, and 6
                    ' give 0 and 4, while any other count leaves both URLs Nothing.
                    Select Case num_fasce
                        Case 4
                            url_icona_g1 = element.Elements(XName.Get("icona")).ElementAtOrDefault(0).Value
                            url_icona_g2 = element.Elements(XName.Get("icona")).ElementAtOrDefault(2).Value
                        Case 5
                            url_icona_g1 = element.Elements(XName.Get("icona")).ElementAtOrDefault(0).Value
                            url_icona_g2 = element.Elements(XName.Get("icona")).ElementAtOrDefault(3).Value
                        Case 6
                            url_icona_g1 = element.Elements(XName.Get("icona")).ElementAtOrDefault(0).Value
                            url_icona_g2 = element.Elements(XName.Get("icona")).ElementAtOrDefault(4).Value
                    End Select
                    'aggiungo la zona e il giorno
                    m_lista_meteo.Add(nome_zona.ToLower.Replace(" ", ""), url_icona_g1, url_icona_g2)
                Next
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        ''' <summary>
        ''' Keeps _locale when it is non-empty and was last written on the same weekday as today,
        ''' and otherwise deletes it and downloads _server into that path.
        ''' </summary>
        Private Sub ScaricaDati(ByVal _locale As String, ByVal _server As String)
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                Dim andare As Boolean = False
                If Not System.IO.File.Exists(_locale) Then
                    andare = True
                Else
                    'in questo caso controllo se il file è più datato del giorno attuale
                    Dim info As New System.IO.FileInfo(_locale)
                    If info.LastWriteTime.DayOfWeek <> DateTime.Now.DayOfWeek Or info.Length = 0 Then
                        'se è più vecchio del giorno attuale lo devo rilevare e scaricare nuovamente.
                        System.IO.File.Delete(_locale)
                        andare = True
                    End If
                End If
                If andare = True Then
                    Try
                        My.Computer.Network.DownloadFile(_server, _locale)
                    Catch ex As Exception
                        ' A failed download can leave a partial file, and deleting it makes the
                        ' next call find no file and download again.
                        If System.IO.File.Exists(_locale) Then
                            System.IO.File.Delete(_locale)
                        End If
                    End Try
                End If
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub

        ''' <summary>
        ''' Setting the field to Nothing makes a second call do nothing, and ApplicaStili then
        ''' passes Nothing until the next read.
        ''' </summary>
        Public Sub Dispose()
            Dim m_nomemetodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
            Dim m_percorsometodo As String = m_nomeclasse & "." & m_nomemetodo
            Try
                If m_lista_meteo IsNot Nothing Then
                    m_lista_meteo.Dispose()
                    m_lista_meteo = Nothing
                End If
            Catch ex As Exception
                Dim obj As New Comunicazione.Errori
                obj.RegistraErrore(ex.ToString, m_percorsometodo)
            End Try
        End Sub
    End Class
End Namespace

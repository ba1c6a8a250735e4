Imports System.Xml.Linq
Imports BradeNor.Comunicazione

Namespace GestoreContenutiEsterni
''' <summary>
''' Downloads the horoscope feed at most once a day, keeps each sign's title and link-free text in a
''' list, and passes that list to the horoscope page.
''' </summary>
Public Class Oroscopo

    ''' ***************************************************************
    ''' MEMBRI PRIVATI
    ''' ***************************************************************
    Private m_nomeclasse As String                          ' Nome della classe
    ''' <summary>
    ''' Nothing until LeggiDatiOroscopo runs and again after Dispose; each read replaces it with a
    ''' new list.
    ''' </summary>
    Private m_lista_oroscopo As GestioneDati.ListOroscopo   ' Lista dei dati dell'oroscopo


    ''' ***************************************************************
    ''' COSTRUTTORE DELLA CLASSE
    ''' ***************************************************************
    Public Sub New()
        ' The full class name prefixes each procedure name in the error log, giving entries such
        ' as "Namespace.Oroscopo.VisualizzaOroscopo".
        m_nomeclasse = System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName
    End Sub


    ''' ***************************************************************
    ''' CARICA LA PAGINA DELL'ORSCOPO
    ''' ***************************************************************
    Public Sub VisualizzaOroscopo()
        Dim nomeprocedura As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim nomef As String = m_nomeclasse & "." & nomeprocedura

        ' Errors are logged and never raised, so the caller goes on even if the page fails to
        ' load.
        Try
            Generale.p_gestore.GestioneSlide.AvvioCaricaPageOroscopo()
        Catch ex As Exception
            Dim mierr As New Errori
            mierr.RegistraErrore(ex.ToString, nomef)
        End Try
    End Sub


    ''' ***************************************************************
    ''' CARICA I SEGNI ZODIACALI
    ''' ***************************************************************
    Public Sub VisualizzaSegni(ByVal _blocco As BradeNor.Oroscopo.e_segni)

        Dim nomeprocedura As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim nomef As String = m_nomeclasse & "." & nomeprocedura

        Try
            ' The list is passed as it stands, so it is Nothing if the data were never read or
            ' were disposed. If the horoscope page was never created, Orsocopo is Nothing and the
            ' call ends in the log.
            Generale.p_gestore.GestInterfacce.Orsocopo.VisualizzaSegni(_blocco, m_lista_oroscopo)
        Catch ex As Exception
            Dim mierr As New Errori
            mierr.RegistraErrore(ex.ToString, nomef)
        End Try


    End Sub


    ''' ***************************************************************
    ''' CARICA I DATI DELL'OROSCOPO DAL FILE XML LOCALE
    ''' ***************************************************************
    Public Sub LeggiDatiOroscopo()

        Dim nomeprocedura As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim nomef As String = m_nomeclasse & "." & nomeprocedura

        ' The download runs first so that the read below uses today's copy whenever one could be
        ' fetched. The list is renewed before the file check, so a missing file leaves an empty
        ' list rather than the previous day's signs.
        Try

            ' Recupera il percorso del file xml locale
            Dim percorso_oroscopo As String = Generale.p_gestore.Percorsi.Esterni & "oroscopo.xml"

            ' recupera il link del server
            Dim link_server As String = BradeNor.Generale.p_gestore.TabelleOroscopo.Link

            ' Scarica il file dal server se necessario
            Call ScaricaDati(percorso_oroscopo, link_server)

            ' Inizializza la lista dell'oroscopo
            m_lista_oroscopo = New GestioneDati.ListOroscopo


            ''''' LEGGE I DATI DAL FILE LOCALE salvato sul PC ''''''
            If IO.File.Exists(percorso_oroscopo) Then

                ' A malformed file throws here, and the catch logs it with the list still empty.
                Dim rssDoc As XDocument = XDocument.Load(percorso_oroscopo)

                ' Only items under rss/channel with no XML namespace match, and any other layout
                ' gives an empty list.
                Dim feedElements As IEnumerable(Of XElement) = _
                    rssDoc.Descendants("rss").Elements("channel").Elements("item")

                ' Value on an element sequence gives the text of the first match, or Nothing when
                ' the item has no such child.
                Dim elements = From dati As XElement In feedElements _
                       Let _titolo = dati.Elements("title").Value _
                       Let _descrizione = dati.Elements("description").Value _
                       Select New With {Key ._titolo = _titolo, Key ._descrizione = _descrizione}

                Dim tx As String       ' stringa da esaminare alla ricerca dei link da togliere 
                ' An exception partway through leaves the signs added so far in the list.
                For Each e In elements

                    Dim t As String = e._titolo
                    Dim d As String = e._descrizione
                    tx = d
                    ' A missing description reaches TogliLink as Nothing and is stored as
                    ' Nothing.
                    tx = TogliLink(tx)
                    ' Aggiunge la coppia alla lista dell'oroscopo
                    m_lista_oroscopo.Add(t, tx)

                Next


            End If


        Catch ex As Exception
            Dim mierr As New Errori
            mierr.RegistraErrore(ex.ToString, nomef)
        End Try
    End Sub


    ''' ***************************************************************
    ''' SCARICA I DATI DEL XML DALL'OROSCOPO
    ''' ***************************************************************
    Private Sub ScaricaDati(ByVal _locale As String, ByVal _server As String)

        Dim nomeprocedura As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim nomef As String = m_nomeclasse & "." & nomeprocedura

        Try

            ' Controlla se il file XML dell'oroscopo è già stato scaricato e va scaricato
            Dim ico As Boolean = False
            ' The file is fetched again when it is missing, was last written on an earlier local
            ' date, or is empty. A file written at 23:59 is therefore fetched again at 00:01 the
            ' next day.
            If Not (IO.File.Exists(_locale)) Then
                ' Il file non esiste sul file system
                ico = True
            Else
                Dim fi As New IO.FileInfo(_locale)
                ' Controlla se il file non è stato scritto oggi - La lunghezza 0 serve a controllare se il file è corrotto
                If (fi.LastWriteTime.Date <> Date.Now.Date) Or fi.Length = 0 Then
                    ' Il file è vecchio di almeno un giorno rispetto ad oggi
                    IO.File.Delete(_locale)
                    ' The old file is deleted first because DownloadFile, called without the
                    ' overwrite argument, fails when the target already exists.
                    ico = True
                End If
            End If

            ' Se è necessario scarica il file dell'oroscopo 
            If (ico) Then
                ' Download errors stop here and are not logged. Removing any partial file leaves
                ' no file, so the day's list stays empty and the next call tries again.
                Try
                    ' Scarica il file direttamente dal server
                    My.Computer.Network.DownloadFile(_server, _locale)

                Catch ex As Exception
                    ' Il server non è raggiungibile
                    ' Cancella il file in locale
                    If (IO.File.Exists(_locale)) Then IO.File.Delete(_locale)
                End Try
            End If

        Catch ex As Exception
            Dim mierr As New Errori
            mierr.RegistraErrore(ex.ToString, nomef)
        End Try
    End Sub


    ''' ***************************************************************
    ''' DISTRUGGE GLI OGGETTI CREATI PER QUESTA CLASSE
    ''' ***************************************************************
    Public Sub Dispose()

        Dim nomeprocedura As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim nomef As String = m_nomeclasse & "." & nomeprocedura

        Try
            ' Libera spazio nella lista dell'oroscopo
            If m_lista_oroscopo IsNot Nothing Then
                ' Clearing the field makes a second Dispose do nothing.
                m_lista_oroscopo.Dispose()
                m_lista_oroscopo = Nothing
            End If


        Catch ex As Exception
            Dim mierr As New Errori
            mierr.RegistraErrore(ex.ToString, nomef)
        End Try
    End Sub


    ''' ***************************************************************
    ''' TOGLIE IL LINK ALL'OROSCOPO CHE RICEVE
    ''' ***************************************************************
    Public Function TogliLink(ByVal tx As String) As String
        Dim nomeprocedura As String = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim nomef As String = m_nomeclasse & "." & nomeprocedura


        Try
            TogliLink = tx

            ' Controlla se la stringa contiene <a href
            Dim ricerca As String = "<a href"
            ' The search is case-sensitive and finds only the first link. Everything from that
            ' link onwards is cut.
            Dim x As Integer = tx.IndexOf(ricerca)

            If x > -1 Then
                ' For "Buona giornata <a href..." x is 15, and the result is the 15 characters
                ' before the link.
                TogliLink = tx.Substring(0, x)
            End If

            Return TogliLink
        Catch ex As Exception
            ' A Nothing argument also ends here and comes back as Nothing.
            Dim mierr As New Errori
            mierr.RegistraErrore(ex.ToString, nomef)
            Return tx
        End Try
    End Function

End Class
End Namespace

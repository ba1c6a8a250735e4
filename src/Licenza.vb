''' <summary>
''' Validates the serial at startup, loads the licence details into the shared DatiLicenza, and
''' checks this machine's MAC address against the licence. LeggiLicenza repeats ControlloSeriale
''' until it gets a positive result, opening the entry dialog or calling Chiusura on the other
''' outcomes. It then reads lic.xml through CaricaDatiLicenza, mails an enable request if a serial
''' was typed in during this run, and blocks the start when the MAC is not listed while online. The
''' local lic.xml in the System folder is the state shared by ControlloSeriale, which deletes and
''' re-downloads it when online, and CaricaDatiLicenza. Exceptions are logged; ControlloSeriale then
''' returns e_licenza_persistente and ControllaMac returns False.
''' </summary>
Public Class Licenza

    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    ''' <summary>
    ''' "online" and "offline" record whether the connection check passed; "positivo" means a
    ''' non-empty lic.xml was available.
    ''' </summary>
    Public Enum risultato
        e_positivo_online
        e_positivo_offline
        e_negativo_online
        e_negativo_offline
        e_licenza_persistente
        e_seriale_non_presente
    End Enum

    Public Sub LeggiLicenza()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim _result_controllo As risultato
            Dim licenza_valida As Boolean = False
            Dim _invio As Boolean = False
            ' The loop ends only on a positive result. Branches that call Chiusura leave
            ' licenza_valida False, so if Chiusura returns, the serial is checked again.
            Do
                _result_controllo = ControlloSeriale(Generale.p_gestore.Imp.Serial)
                Select Case _result_controllo
                    Case risultato.e_licenza_persistente
                        System.Windows.MessageBox.Show("Non è stato possibile avviare IO Promo Viewer poiché non è stato possibile aggiornare i dati di licenza.", "Controllo Licenza", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                        Generale.p_gestore.Chiusura()
                    Case risultato.e_negativo_offline
                        System.Windows.MessageBox.Show("La connessione intenet non risulta attiva, e non è stato possibile avviare IO Promo Viewer in versione locale.", "Controllo Licenza", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                        Generale.p_gestore.Chiusura()
                    Case risultato.e_positivo_offline
                        ' Accepting the licence offline turns on cache mode, which later makes the
                        ' sync step do nothing and keeps the MAC check from blocking the start.
                        Generale.p_gestore.Globali.SwCache = True
                        licenza_valida = True
                    Case risultato.e_negativo_online
                        InserimentoLicenza()
                        ' Records that a serial was entered, so exactly one enable request is sent
                        ' after the loop, however many attempts it took.
                        _invio = True
                    Case risultato.e_positivo_online
                        licenza_valida = True
                    Case risultato.e_seriale_non_presente
                        InserimentoLicenza()
                        _invio = True
                    Case Else
                        System.Windows.MessageBox.Show("Non è stato possibile avviare IO Promo Viewer", "Controllo Licenza", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                        Generale.p_gestore.Chiusura()
                End Select

            Loop Until licenza_valida

            ' Runs only after the loop, once lic.xml is known to exist and be non-empty, or is at
            ' least present in offline mode.
            CaricaDatiLicenza()

            If _invio Then
                InvioRichiestaAbilitazioneMac()
            End If

            ' "And" does not short-circuit, so ControllaMac always runs and stores MacAttuale and
            ' NumMAC. Only an online start with no matching MAC is stopped.
            If Not ControllaMac() And Not Generale.p_gestore.Globali.SwCache Then
                System.Windows.MessageBox.Show("Attivazione in corso. Attendere l'abilitazione di questo pc.", "Avvio IO Promo 3 Viewer", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
                Generale.p_gestore.Chiusura()
            End If
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the entry window modally. Confirming saves the typed serial, so the next
    ''' ControlloSeriale in the loop uses it. Exiting calls Chiusura. Any other result changes
    ''' nothing, and the loop prompts again.
    ''' </summary>
    Private Sub InserimentoLicenza()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim _form As InserisciLicenza = Generale.p_gestore.GestInterfacce.CreaFinestra(GestoreInterfacce.e_interfaccia_w.e_inserisci_licenza)
            _form.ShowDialog()
            Dim _risultato As InserisciLicenza.e_risultati = _form.Risultato
            Select Case _risultato
                Case InserisciLicenza.e_risultati.e_conferma
                    Generale.p_gestore.Imp.AggiornaSeriale(_form.Seriale)
                Case InserisciLicenza.e_risultati.e_esci
                    Generale.p_gestore.Chiusura()
            End Select
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' Copies five fields from the local lic.xml into DatiLicenza. An element that is missing gives
    ''' Nothing through the XML axis Value, not an exception. A missing file shows a warning and
    ''' calls Chiusura.
    ''' </summary>
    Private Sub CaricaDatiLicenza()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim PercorsoFile As String = String.Concat(Generale.p_gestore.Percorsi.System, "lic.xml")
            If System.IO.File.Exists(PercorsoFile) Then
                Dim ldl As XDocument
                ldl = XDocument.Load(PercorsoFile)

                Generale.p_gestore.DatiLicenza.Nome = ldl.<licenza>.<dati>.<nominativo>.Value
                Generale.p_gestore.DatiLicenza.PI = ldl.<licenza>.<dati>.<pi>.Value
                Generale.p_gestore.DatiLicenza.NumeroLic = ldl.<licenza>.<det>.<numlic>.Value
                Generale.p_gestore.DatiLicenza.MAC = ldl.<licenza>.<det>.<macv>.Value
                Generale.p_gestore.DatiLicenza.BloccoLicenza = ldl.<licenza>.<det>.<blocco>.Value
            Else
                System.Windows.MessageBox.Show("Non è stato possibile avviare IO Promo Viewer poiché non è stato possibile leggere i dati di licenza.", "Controllo Licenza", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
                Generale.p_gestore.Chiusura()
            End If
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    Private Sub InvioRichiestaAbilitazioneMac()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try

            ' The subject carries the licensee name and the current local time. The body lists PI,
            ' licence number and the MAC read from the hardware, one per CRLF-terminated line.
            Dim oggetto As String = String.Format("Richiesta Licenza Viewer {0} - {1}", Generale.p_gestore.DatiLicenza.Nome, CStr(Date.Now))
            Dim gh As New GestioneHardware
            Dim MacAddress As String = gh.LeggiMAC
            Dim corpo As String = String.Format("PI: {0}{3}Numero Licenza: {1}{3}MAC Address: {2}{3}", Generale.p_gestore.DatiLicenza.PI, Generale.p_gestore.DatiLicenza.NumeroLic, MacAddress, vbCrLf)
            Dim mail As New Comunicazione.Mail(corpo, oggetto)
            mail.Invio(1)
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

    ''' <summary>
    ''' An empty or Nothing serial gives e_seriale_non_presente. Otherwise the serial is decoded
    ''' into parts that form the server path. Online, the local copy is replaced by a fresh
    ''' download: non-empty means positivo_online, and empty or missing means negativo_online.
    ''' Offline, an existing non-empty local copy gives positivo_offline and anything else gives
    ''' negativo_offline. Any exception gives e_licenza_persistente.
    ''' </summary>
    Private Function ControlloSeriale(ByVal seriale As String) As risultato
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            If Not seriale Is Nothing AndAlso seriale <> "" Then
                Dim Cod As String = ""
                Dim CodPI As String = ""
                Dim CodNLic As String = ""
                Dim _decode As New Codici.Serial
                _decode.Decode(seriale, Cod, CodPI, CodNLic)

                ' The server folder name is Cod and CodPI concatenated with no separator.
                Dim _percorso_licenze As String = "licenze/" + Cod + CodPI + "/lic.xml"
                Dim _file As String = Generale.p_gestore.Percorsi.System & "lic.xml"

                Dim _web As New BradeNor.Comunicazione.Web
                Dim _connessione_web As Boolean = _web.ControlloConnessione()

                If _connessione_web Then
                    ' Deleting first means a failed download leaves no file behind, so an old
                    ' licence cannot be taken for a fresh one.
                    If System.IO.File.Exists(_file) Then
                        System.IO.File.Delete(_file)
                    End If

                    If Not System.IO.File.Exists(_file) Then
                        _web.DownloadFile(_percorso_licenze, _file, BradeNor.Comunicazione.Web.e_server.e_archivioop, False, Nothing)
                        If System.IO.File.Exists(_file) Then
                            Dim fi As New System.IO.FileInfo(_file)
                            If fi.Length = 0 Then
                                Return risultato.e_negativo_online
                            Else
                                Return risultato.e_positivo_online
                            End If
                        Else
                            Return risultato.e_negativo_online
                        End If

                    Else
                        ' Reached only when the file still exists right after the delete.
                        Return risultato.e_licenza_persistente
                    End If
                Else
                    If System.IO.File.Exists(_file) Then
                        Dim fi As New System.IO.FileInfo(_file)
                        If fi.Length = 0 Then
                            Return risultato.e_negativo_offline
                        Else
                            Return risultato.e_positivo_offline
                        End If
                    Else
                        Return risultato.e_negativo_offline
                    End If
                End If
            Else
                Return risultato.e_seriale_non_presente
            End If

        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
            Return risultato.e_licenza_persistente
        End Try
    End Function

    ''' <summary>
    ''' The licence MAC field is a ";"-separated list. Every entry is compared with the current MAC,
    ''' and NumMAC keeps the index of the last match. For example, "A;B;C" with current "B" gives
    ''' NumMAC 1 and True. A Nothing MAC field makes Split throw, so the result is False. More than
    ''' 256 entries with a match past index 255 makes CByte overflow, which also ends in False.
    ''' </summary>
    Private Function ControllaMac() As Boolean
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim _mac_licenza As String() = Generale.p_gestore.DatiLicenza.MAC.Split(";"c)
            Dim gh As New GestioneHardware
            ' The licence list is passed to LeggiMAC2, and whatever it returns is stored as
            ' MacAttuale before the comparison.
            Dim _mac_attuale As String = gh.LeggiMAC2(_mac_licenza)

            Generale.p_gestore.DatiLicenza.MacAttuale = _mac_attuale

            Dim trovato As Boolean = False
            For Q As Integer = 0 To _mac_licenza.Length - 1
                If _mac_licenza(Q) = _mac_attuale Then
                    trovato = True
                    Generale.p_gestore.DatiLicenza.NumMAC = CByte(Q)
                End If
            Next
            Return trovato
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
            Return False
        End Try
    End Function
End Class

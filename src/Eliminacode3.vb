''' <summary>
''' Listens through a socket client in viewer mode, turns each received text message into a
''' GestioneDati.NumeriEliminacodeComplesso and raises ev_avanza with it and the nosuono flag. Avvia
''' reads the address and port from the settings, falling back to fixed defaults, then attaches
''' Ricevi and ErroreSocket to the client's events and connects. Dispose detaches the handlers and
''' closes the connection, so it relies on Avvia having created the client; otherwise the null
''' dereference is caught and logged. Socket errors go to their own log file, while failures inside
''' these methods go to the default log.
''' </summary>
Public Class Eliminacode3
    Dim m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName
    Dim m_client_invia As SocketClient
    Dim m_client_ricevi As SocketClient

    ''' <summary>
    ''' richiama l'evento
    ''' </summary>
    ''' <param name="_numeri">Numero da chiamare, di che cassa, sottocassa e servizio</param>
    ''' <remarks></remarks>
    Public Event ev_avanza(_numeri As GestioneDati.NumeriEliminacodeComplesso, _nosuono As Boolean)


    Public Sub Avvia()
        Dim nome = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim full_nome As String = m_nomeclasse & "." & nome

        Try

            Dim ip As String
            ' A missing or empty setting falls back to the default below, and the port follows the
            ' same rule.
            If p_gestore.Imp.IPEliminacode IsNot Nothing AndAlso p_gestore.Imp.IPEliminacode <> "" Then
                ip = p_gestore.Imp.IPEliminacode
            Else
                ip = "192.168.1.8"
            End If

            Dim port As String
            If p_gestore.Imp.PortaEliminacode IsNot Nothing AndAlso p_gestore.Imp.PortaEliminacode <> "" Then
                port = p_gestore.Imp.PortaEliminacode
            Else
                port = "22859"
            End If

            m_client_ricevi = New SocketClient(ip, port, 0)
            m_client_ricevi.Verso = SocketClient.e_verso.e_viewer
            m_client_ricevi.Servizio = -1

            AddHandler m_client_ricevi.ev_ricevi, AddressOf Ricevi
            AddHandler m_client_ricevi.ev_errore, AddressOf ErroreSocket

            m_client_ricevi.Connetti()
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, full_nome)
        End Try
    End Sub

    Public Sub Invia(_numero_pulsante As Integer)

    End Sub

    Private Sub Ricevi(_messaggio As String, _pulsante As Integer)
        Dim nome = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim full_nome As String = m_nomeclasse & "." & nome

        Try

            If _messaggio IsNot Nothing Then
                ' A message is four "_"-separated groups, optionally followed by a fifth part
                ' "start". For example, "a-b-c_d-e-f_g-h-i_j-k-l_start" is trimmed to its first
                ' four groups and sets nosuono to True.
                Dim stringhe As String() = _messaggio.Split("_")
                Dim nosuono As Boolean = False

                If stringhe.Length = 5 Then
                    If stringhe(4) = "start" Then
                        ReDim Preserve stringhe(3)
                        nosuono = True
                    End If
                End If

                ' Any other part count raises no event, including a five-part message whose last
                ' part is not "start".
                If stringhe.Length = 4 Then
                    Dim numeri As New GestioneDati.NumeriEliminacodeComplesso


                    For y = 0 To stringhe.Length - 1
                        Dim sotto_stringhe() As String = stringhe(y).Split("-")
                        ' A group is added only when it splits into exactly three "-" parts.
                        ' Malformed groups are skipped silently, and the event is still raised
                        ' with the remaining groups, possibly none.
                        If sotto_stringhe.Length = 3 Then
                            numeri.Add(sotto_stringhe(0), sotto_stringhe(1), sotto_stringhe(2))
                        End If
                    Next

                    RaiseEvent ev_avanza(numeri, nosuono)
                End If
            End If

        Catch ex As Exception
            ' Registra l'errore ricevuto
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, full_nome)
        End Try
    End Sub

    Private Sub ErroreSocket(_ex As String)
        Dim nome = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim full_nome As String = m_nomeclasse & "." & nome

        Try

            Dim errore As New Comunicazione.Errori
            ' Setting Percorso before RegistraErrore sends socket errors to a separate log file
            ' instead of the default one.
            errore.Percorso = "SocketLog.log"
            errore.RegistraErrore(_ex.ToString, full_nome)

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, full_nome)
        End Try
    End Sub

    Public Sub Dispose()
        Dim nome = System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim full_nome As String = m_nomeclasse & "." & nome

        Try

            RemoveHandler m_client_ricevi.ev_ricevi, AddressOf Ricevi
            RemoveHandler m_client_ricevi.ev_errore, AddressOf ErroreSocket
            m_client_ricevi.CloseConnection()
            m_client_ricevi = Nothing

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, full_nome)
        End Try
    End Sub

End Class

''' <summary>
''' Runs a TCP server that binds one IPv4 endpoint, starts one worker thread per client slot, and
''' exchanges ASCII messages ended by "$". Each worker owns one index of m_socket_ricevuto: it
''' accepts a client into that slot, reads messages with ReceiveStart and reports them through
''' ev_ricevuto, while progress goes out as ev_operazione and caught exceptions as ev_errore. In the
''' single-message modes the worker replies with whatever the ev_ricevuto handler stored through
''' ValoreRitorno, then disconnects and accepts again; in stay-connected mode it keeps reading from
''' one client and sends no reply. A received "exit" makes that worker close the listener and every
''' slot, and Dispose closes the sockets before aborting the workers.
''' </summary>
Public Class SocketServer
    'Dichiarazione eventi
    Public Event ev_ricevuto(_messaggio As String)
    Public Event ev_operazione(_testo As String)
    Public Event ev_errore(_ex As String)
    'Dichiarazione private
    Private m_numero_client As Integer = 10, m_porta, m_indirizzo, m_val_ritorno, m_errore As String
    Private m_socket_listener As System.Net.Sockets.Socket
    ''' <summary>
    ''' One accepted socket per worker, indexed by the number each thread receives at start; the
    ''' ReDim in the Start methods resets it.
    ''' </summary>
    Private m_socket_ricevuto As System.Net.Sockets.Socket()
    Private m_thread As System.Threading.Thread()
    ''' <summary>
    ''' Guards the pair "raise ev_ricevuto, then send m_val_ritorno", so one worker's handler cannot
    ''' replace the reply another worker is about to send.
    ''' </summary>
    Private ReadOnly m_blocco As New Object
    'Properties
    Public Property Porta() As String
        Get
            Return m_porta
        End Get
        Set(ByVal value As String)
            m_porta = value
        End Set
    End Property
    Public Property Indirizzo() As String
        Get
            Return m_indirizzo
        End Get
        Set(ByVal value As String)
            m_indirizzo = value
        End Set
    End Property
    Public Property NumeroClient() As Integer
        Get
            Return m_numero_client
        End Get
        Set(ByVal value As Integer)
            m_numero_client = value
        End Set
    End Property
    'Funzioni e Sub
    Public Sub New(_indirizzo As String, _porta As String, Optional _client As String = "1")
        m_indirizzo = _indirizzo
        m_porta = _porta
        ' CInt throws on text that is not a number, so a bad client count makes the constructor
        ' itself fail.
        m_numero_client = CInt(_client)
    End Sub
    ''' <summary>
    ''' Meant to be called from an ev_ricevuto handler: handlers run on the raising thread, and the
    ''' worker raises that event and sends m_val_ritorno inside the same SyncLock, so the value set
    ''' here is the reply to the message just received.
    ''' </summary>
    Public Sub ValoreRitorno(_value As String)
        Try
            m_val_ritorno = _value
        Catch ex As Exception
            m_errore = ex.ToString
            RaiseEvent ev_errore(m_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Same startup as StartListen, except that Listen is not called here; the single-message
    ''' workers call it themselves before every Accept. A bad port or address fails Parse once and
    ''' is reported through ev_errore, and only socket creation and bind are retried.
    ''' </summary>
    Public Sub StartListenMod(_rimane_connesso As Boolean)
        Dim int_porta, x As Integer, i_ind As Net.IPAddress, End_Point_Socket As Net.IPEndPoint
        Try
            int_porta = Integer.Parse(m_porta)
            i_ind = Net.IPAddress.Parse(m_indirizzo)
            End_Point_Socket = New System.Net.IPEndPoint(i_ind, int_porta)
            ' Retries every 500 ms with no limit until the bind succeeds, for example while the
            ' port is still held; the failed socket is closed first so each try starts from a new
            ' one.
            While (True)
                Try
                    m_socket_listener = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    m_socket_listener.Bind(End_Point_Socket)
                    RaiseEvent ev_operazione("Indirizzo " + m_indirizzo + " e porta " + m_porta + " associati al socket.")
                    RaiseEvent ev_operazione("Socket in ascolto. " + CStr(m_numero_client) + " connessioni in ingresso possibili da accodare per l'accettazione")
                    ' Example: with NumeroClient 10 both arrays get indices 0 to 9 and ten threads
                    ' start, each given its own index through Start.
                    ReDim m_thread(m_numero_client - 1)
                    ReDim m_socket_ricevuto(m_numero_client - 1)
                    For x = 0 To m_numero_client - 1
                        If _rimane_connesso Then
                            m_thread(x) = New System.Threading.Thread(AddressOf AggiungiAccept)
                        Else
                            m_thread(x) = New System.Threading.Thread(AddressOf AggiungiAcceptSingoloMod)
                        End If
                        m_thread(x).Start(x)
                    Next
                    Exit While
                Catch ex As Exception
                    If m_socket_listener IsNot Nothing Then m_socket_listener.Close()
                    Threading.Thread.Sleep(500)
                End Try
            End While
        Catch ex As Exception
            m_errore = ex.ToString
            RaiseEvent ev_errore(m_errore)
        End Try
    End Sub
    Private Sub AggiungiAcceptSingoloMod(sender As Object)
        Dim cmd_ric As String, num_thread As Integer
        Try
            Dim i_addr_client_tmp As String
            Do
                ' Puts the listener in listening state before each Accept, with a backlog one
                ' below the client count.
                m_socket_listener.Listen(m_numero_client - 1)
                num_thread = CInt(Val(sender))
                RaiseEvent ev_operazione("Thread " + CStr(num_thread) + " avviato.")
                ' Blocks until a client connects; every worker accepts on the same listener, and
                ' each connection goes to just one of them.
                m_socket_ricevuto(num_thread) = m_socket_listener.Accept 'riconnessione dopo comando ricevuto
                i_addr_client_tmp = (CType(m_socket_ricevuto(num_thread).RemoteEndPoint, System.Net.IPEndPoint)).Address.ToString
                RaiseEvent ev_operazione("Client connesso dall'indirizzo " + i_addr_client_tmp + ".")
                cmd_ric = ReceiveStart(num_thread)
                RaiseEvent ev_operazione("Testo " + cmd_ric + " ricevuto dal client dall'indirizzo " + i_addr_client_tmp + ".")
                SyncLock m_blocco
                    RaiseEvent ev_ricevuto(cmd_ric)
                    SendStart(m_val_ritorno, num_thread)
                End SyncLock
                RaiseEvent ev_operazione("Valore di ritorno inviato al client all'inidirizzo " + i_addr_client_tmp + ".")
                ' Each connection carries one request and one reply; closing it here lets the loop
                ' accept the next client into the same slot.
                DisconnectConnection(num_thread)
                RaiseEvent ev_operazione("Socket disconnesso.")
            Loop Until cmd_ric = "exit"
            ' Closing the listener and all slots here also makes the other workers' pending Accept
            ' or Receive throw, which each reports through ev_errore.
            DisposeConnection()
            RaiseEvent ev_operazione("Connessioni interrotte e chiuse")
        Catch ex As Exception
            m_errore = ex.ToString
            RaiseEvent ev_errore(m_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Binds and listens once, then starts one worker per slot: AggiungiAccept when the client
    ''' stays connected, AggiungiAcceptSingolo for one request per connection.
    ''' </summary>
    Public Sub StartListen(_rimane_connesso As Boolean)
        Dim int_porta, x As Integer, i_ind As Net.IPAddress, End_Point_Socket As Net.IPEndPoint
        Try
            int_porta = Integer.Parse(m_porta)
            i_ind = Net.IPAddress.Parse(m_indirizzo)
            End_Point_Socket = New System.Net.IPEndPoint(i_ind, int_porta)
            While (True)
                Try
                    m_socket_listener = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
                    m_socket_listener.Bind(End_Point_Socket)
                    RaiseEvent ev_operazione("Indirizzo " + m_indirizzo + " e porta " + m_porta + " associati al socket.")
                    RaiseEvent ev_operazione("Socket in ascolto. " + CStr(m_numero_client) + " connessioni in ingresso possibili da accodare per l'accettazione")
                    ' Example: the default client count of 1 gives one worker thread and a backlog
                    ' of 0.
                    m_socket_listener.Listen(m_numero_client - 1)
                    ReDim m_thread(m_numero_client - 1)
                    ReDim m_socket_ricevuto(m_numero_client - 1)
                    For x = 0 To m_numero_client - 1
                        If _rimane_connesso Then
                            m_thread(x) = New System.Threading.Thread(AddressOf AggiungiAccept)
                        Else
                            m_thread(x) = New System.Threading.Thread(AddressOf AggiungiAcceptSingolo)
                        End If
                        m_thread(x).Start(x)
                    Next
                    Exit While
                Catch ex As Exception
                    If m_socket_listener IsNot Nothing Then m_socket_listener.Close()
                    Threading.Thread.Sleep(500)
                End Try
            End While
        Catch ex As Exception
            m_errore = ex.ToString
            RaiseEvent ev_errore(m_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Stay-connected worker: accepts a single client into its slot and reads messages until
    ''' "exit", raising ev_ricevuto for each. Once this client leaves, the thread ends and the slot
    ''' is not accepted again.
    ''' </summary>
    Private Sub AggiungiAccept(sender As Object)
        Dim cmd_ric As String
        Try
            Dim indice_socket As Integer = CInt(Val(sender))
            m_socket_ricevuto(indice_socket) = m_socket_listener.Accept
            Do
                cmd_ric = ReceiveStart(indice_socket)
                ' A client that closed its connection ends this thread only.
                If Not m_socket_ricevuto(indice_socket).Connected Then Return
                RaiseEvent ev_ricevuto(cmd_ric)
            Loop Until cmd_ric = "exit"
            DisposeConnection()
        Catch ex As Exception
            m_errore = ex.ToString
            RaiseEvent ev_errore(m_errore)
        End Try
    End Sub
    ''' <summary>
    ''' One request per connection: accept, read one "$"-terminated message, raise ev_ricevuto,
    ''' reply with m_val_ritorno, disconnect, and repeat until the message is "exit".
    ''' </summary>
    Private Sub AggiungiAcceptSingolo(sender As Object)
        Dim cmd_ric As String, num_thread As Integer
        Try
            Dim i_addr_client_tmp As String
            Do
                num_thread = CInt(Val(sender))
                RaiseEvent ev_operazione("Thread " + CStr(num_thread) + " avviato.")
                m_socket_ricevuto(num_thread) = m_socket_listener.Accept 'riconnessione dopo comando ricevuto
                i_addr_client_tmp = (CType(m_socket_ricevuto(num_thread).RemoteEndPoint, System.Net.IPEndPoint)).Address.ToString
                RaiseEvent ev_operazione("Client connesso dall'indirizzo " + i_addr_client_tmp + ".")
                cmd_ric = ReceiveStart(num_thread)
                RaiseEvent ev_operazione("Testo " + cmd_ric + " ricevuto dal client dall'indirizzo " + i_addr_client_tmp + ".")
                SyncLock m_blocco
                    RaiseEvent ev_ricevuto(cmd_ric)
                    SendStart(m_val_ritorno, num_thread)
                End SyncLock
                RaiseEvent ev_operazione("Valore di ritorno inviato al client all'inidirizzo " + i_addr_client_tmp + ".")
                DisconnectConnection(num_thread)
                RaiseEvent ev_operazione("Socket disconnesso.")
            Loop Until cmd_ric = "exit"
            DisposeConnection()
            RaiseEvent ev_operazione("Connessioni interrotte e chiuse")
        Catch ex As Exception
            m_errore = ex.ToString
            RaiseEvent ev_errore(m_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Sends the text followed by the "$" terminator that ReceiveStart looks for; if the array is
    ''' missing or the slot is not connected, nothing is sent and no error is raised.
    ''' </summary>
    Public Sub SendStart(_messaggio As String, ind As Integer)
        Try
            ' ASCII encoding turns any character outside 0-127 into "?", and a "$" inside the text
            ' would end the message early on the reading side.
            Dim data() As Byte = System.Text.Encoding.ASCII.GetBytes(_messaggio & "$")
            If Not m_socket_ricevuto Is Nothing Then
                If m_socket_ricevuto(ind).Connected Then
                    ' A send blocked for more than two seconds throws, and the exception goes to
                    ' ev_errore instead of the caller.
                    m_socket_ricevuto(ind).SendTimeout = 2000
                    m_socket_ricevuto(ind).Send(data, 0, data.Length, Net.Sockets.SocketFlags.None)
                End If
            End If
        Catch ex As Exception
            m_errore = ex.ToString
            RaiseEvent ev_errore(m_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the text before the first "$"; for the bytes "ok$" it returns "ok". It returns
    ''' Nothing when the client closes before any "$" or when a read fails.
    ''' </summary>
    Public Function ReceiveStart(ind As Integer) As String
        Dim message As String, carattere() As Byte, stringa_ric As String, index As Integer
        Try
            message = Nothing
            carattere = New Byte(0) {}
            stringa_ric = ""
            ' If no byte arrives within two seconds, Receive throws; the catch below reports it
            ' and returns Nothing, which never compares equal to "exit" in the callers' loops.
            m_socket_ricevuto(ind).ReceiveTimeout = 2000
            ' One byte at a time up to the "$": a message split across reads, or longer than one
            ' read, arrives whole, and a following message stays on the socket for the next call.
            Do While m_socket_ricevuto(ind).Receive(carattere, 0, 1, System.Net.Sockets.SocketFlags.None) > 0
                stringa_ric &= System.Text.Encoding.ASCII.GetString(carattere)
                index = stringa_ric.IndexOf("$")
                If index > -1 Then
                    message = stringa_ric.Substring(0, index)
                    Return message
                End If
            Loop
            ' The client closed the connection before a "$".
            DisconnectConnection(ind)
            Return message
        Catch ex As Exception
            m_errore = ex.ToString
            RaiseEvent ev_errore(m_errore)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Shuts down both directions of the slot's socket only if it is still connected.
    ''' </summary>
    Public Sub DisconnectConnection(ind As Integer)
        Try
            If Not m_socket_ricevuto(ind) Is Nothing Then
                If m_socket_ricevuto(ind).Connected Then
                    m_socket_ricevuto(ind).Shutdown(Net.Sockets.SocketShutdown.Both)
                    m_socket_ricevuto(ind).Disconnect(True)
                End If
            End If
        Catch ex As Exception
            m_errore = ex.ToString
            RaiseEvent ev_errore(m_errore)
        Finally
            ' The next Accept puts a new socket in this slot, so this one is released here.
            If Not m_socket_ricevuto(ind) Is Nothing Then m_socket_ricevuto(ind).Close()
        End Try
    End Sub
    ''' <summary>
    ''' Closes the listener and all accepted sockets first, so workers blocked in Accept or Receive
    ''' fail out of their calls, then aborts each worker thread and leaves m_thread as an empty
    ''' array.
    ''' </summary>
    Public Sub Dispose()
        DisposeConnection()
        If Not m_thread Is Nothing Then
            Dim i As Integer
            For i = 0 To m_thread.Length - 1
                m_thread(i).Abort()
                m_thread(i) = Nothing
            Next
            ReDim m_thread(-1)
        End If
    End Sub
    ''' <summary>
    ''' Used by Dispose and by any worker that receives "exit"; each socket is closed and its field
    ''' or slot set to Nothing, so a second call finds nothing left to close.
    ''' </summary>
    Private Sub DisposeConnection()
        If Not m_socket_listener Is Nothing Then
            ' A listening socket reports Connected as False, so for the listener this normally
            ' goes straight to Close.
            If m_socket_listener.Connected Then
                m_socket_listener.Shutdown(Net.Sockets.SocketShutdown.Both)
                m_socket_listener.Disconnect(False)
            End If
            m_socket_listener.Close()
            m_socket_listener = Nothing
        End If
        If Not m_socket_ricevuto Is Nothing Then
            Dim i As Integer
            For i = 0 To m_socket_ricevuto.Length - 1
                If Not m_socket_ricevuto(i) Is Nothing Then
                    If m_socket_ricevuto(i).Connected Then
                        m_socket_ricevuto(i).Shutdown(Net.Sockets.SocketShutdown.Both)
                        m_socket_ricevuto(i).Disconnect(False)
                    End If
                    m_socket_ricevuto(i).Close()
                    m_socket_ricevuto(i) = Nothing
                End If
            Next
        End If
    End Sub
End Class

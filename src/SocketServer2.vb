Imports System.Net
Imports System.Net.Sockets
Imports System.Text


''' <summary>
''' Single-shot request/reply TCP server: each accepted client gets its own thread, one
''' "$"-terminated ASCII message is read, the stored reply is sent, then the connection is closed.
''' All events are raised on worker threads, so UI handlers must marshal to their own thread.
''' </summary>
Public Class SocketServer2

    Private m_porta As String
    Private m_indirizzo As String
    Private m_val_ritorno As String
    Private m_time_out As Integer
    Private m_socket_listener As Socket
    Private ReadOnly m_blocco As New Object

#Region "Proprietà"
    Public Property Porta As String
        Get
            Return m_porta
        End Get
        Set(ByVal value As String)
            m_porta = value
        End Set
    End Property

    Public Property Indirizzo As String
        Get
            Return m_indirizzo
        End Get
        Set(ByVal value As String)
            m_indirizzo = value
        End Set
    End Property

    Public Property TimeOut As Integer
        Get
            Return m_time_out
        End Get
        Set(ByVal value As Integer)
            m_time_out = value
        End Set
    End Property
#End Region

#Region "Eventi"
    Public Event ev_ricevuto(ByVal _messaggio As String)
    Public Event ev_operazione(ByVal _testo As String)
    Public Event ev_errore(ByVal _ex As String)
#End Region

#Region "Costruttori"
    ''' <summary>
    ''' Porta and Indirizzo are parsed only in AvviaServerAscolto, so invalid text surfaces there
    ''' through ev_errore, not here.
    ''' </summary>
    Public Sub New(ByVal _indirizzo As String, ByVal _porta As String, Optional ByVal _time_out As Integer = 2000)
        m_indirizzo = _indirizzo
        m_porta = _porta
        m_time_out = _time_out
    End Sub
#End Region

#Region "Funzioni/Sub"

    Public Sub AvviaServerAscolto()
        Try
            'Definisco il punto di ascolto (indirizzo e porta)
            Dim _num_porta As Integer = Integer.Parse(m_porta)
            ' Only a literal IPv4 address fits here, because the socket below is created for
            ' InterNetwork. A host name fails to parse, and an IPv6 literal fails at Bind.
            Dim _ip_indirizzo As IPAddress = System.Net.IPAddress.Parse(m_indirizzo)
            Dim addrLocal As New IPEndPoint(_ip_indirizzo, _num_porta)
            'Creo l'istanza del socket
            m_socket_listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            'Bind the socket to an IPEndPoint
            m_socket_listener.Bind(addrLocal)
            'evento
            RaiseEvent ev_operazione("Socket di ascolto avviato e connesso")
            'Avvio il thread in ascolto sul socket
            Dim _thread As New System.Threading.Thread(AddressOf AvviaAscolto)
            _thread.Name = "Avvia ascolto"
            _thread.Start()
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Closing the listener makes the blocked Accept throw a SocketException, which AvviaAscolto
    ''' reports as a normal shutdown rather than as an error.
    ''' </summary>
    Public Sub StopAscolto()
        Try
            'Disconnetto il socket
            Disconnetti(m_socket_listener)
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Accept loop that ends only when Accept throws. A SocketException is taken as the stop signal
    ''' from StopAscolto; any other exception goes to ev_errore.
    ''' </summary>
    Private Sub AvviaAscolto()
        Dim _socketlocal As Socket
        Try
            While (True)
                RaiseEvent ev_operazione("Socket di ascolto in attesa di connessione di un nuovo client")
                'Listen 
                m_socket_listener.Listen(0)
                'Accept the connection
                _socketlocal = m_socket_listener.Accept()
                'starto il thread di accept
                Dim _thread As New System.Threading.Thread(AddressOf StartAccept)
                _thread.Name = "StartAccept"
                _thread.Start(_socketlocal)
                'evento
                RaiseEvent ev_operazione("Connessione client avviata")
            End While
        Catch ex As SocketException
            'generato a seguito dello stop del socket listener
            RaiseEvent ev_operazione("Chiusura del socket di ascolto")
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
        End Try
    End Sub


    'Thread per la gestione di un client
    Private Sub StartAccept(ByVal _sender As Object)
        ' ev_ricevuto runs synchronously before Invia, so a handler that calls ValoreRitorno sets
        ' the reply sent for this same message; the lock keeps another client's handler from
        ' setting it in between. If nothing valid was received, the handler gets Nothing.
        Try
            'Ricevo la risposta dal client
            RaiseEvent ev_operazione("In attesa di messaggio da parte del clint")
            Dim _messaggio As String = Ricevi(_sender)
            RaiseEvent ev_operazione("Messaggio del client ricevuto")
            SyncLock m_blocco
                'genero l'evento delle notifiche ricevute
                RaiseEvent ev_ricevuto(_messaggio)
                'invio un messaggio di ritorno
                RaiseEvent ev_operazione("Invio del messaggio di ritorno al client")
                ' If no reply was ever set, Nothing + "$" yields "$", so the client still receives a
                ' bare terminator.
                Invia(m_val_ritorno, _sender)
            End SyncLock
            RaiseEvent ev_operazione("Messaggio di ritorno inviato al client")
            'Chiudo la connessione con il client
            Disconnetti(_sender)
            RaiseEvent ev_operazione("Client disconnesso")
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
        End Try
    End Sub

    Public Sub ValoreRitorno(ByVal _value As String)
        m_val_ritorno = _value
    End Sub

#Region "Metodi Send Receive"

    ''' <summary>
    ''' "$" marks the end of the message, so the text must not contain "$" itself: the receiver cuts
    ''' at the first one. Non-ASCII characters are encoded as "?". Nothing is sent when the socket
    ''' is Nothing or not connected.
    ''' </summary>
    Public Sub Invia(ByVal _messaggio As String, ByVal _socket As Socket)
        Try
            'creazione del messaggio protocollare
            Dim msg As Byte() = Encoding.ASCII.GetBytes(_messaggio + "$")
            'Invio del messaggio
            If _socket IsNot Nothing AndAlso _socket.Connected Then
                _socket.SendTimeout = 2000
                _socket.Send(msg, 0, msg.Length, SocketFlags.None)
            End If
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reads, with a 2000 ms timeout for each read, until a "$" arrives. For example, the bytes
    ''' "PING$xyz" return "PING". The result is Nothing when the client closes before a "$", or
    ''' on timeout or error.
    ''' </summary>
    Public Function Ricevi(ByVal _socket As Socket) As String
        Try
            Dim _ret As String = Nothing
            'Ricezione picca piu messaggio con timeOut
            Dim _byte(255) As Byte
            _socket.ReceiveTimeout = 2000
            Dim _messaggio As String = ""
            Dim _eom As Integer = -1
            Dim _letti As Integer
            Do
                _letti = _socket.Receive(_byte, 0, 255, SocketFlags.None)
                'Traduco il messaggio nella stringa del file
                _messaggio &= Encoding.ASCII.GetString(_byte, 0, _letti)
                'cerco il carattere tappo del messaggio
                _eom = _messaggio.IndexOf("$")
            Loop Until _eom > -1 OrElse _letti = 0
            If (_eom > -1) Then
                _ret = _messaggio.Substring(0, _eom)
            End If
            Return _ret
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shutdown and Disconnect run only on a connected socket, but Close always runs, so half-open
    ''' sockets are released too.
    ''' </summary>
    Private Sub Disconnetti(ByVal _socket As Socket)
        Try
            If _socket Is Nothing Then
            Else
                If _socket.Connected Then
                    _socket.Shutdown(SocketShutdown.Both)
                    _socket.Disconnect(False)
                End If
                _socket.Close()
                _socket = Nothing
            End If
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
        Finally
            ' Reached with the socket still set only when Shutdown or Disconnect threw.
            If _socket IsNot Nothing Then _socket.Close()
        End Try
    End Sub

#End Region

#End Region

End Class

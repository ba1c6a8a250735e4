Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text

Public Class SocketClient

#Region "Enums"
    Public Enum e_verso As Integer
        e_invia = 0
        e_ricevi = 1
        e_viewer = 2
    End Enum
#End Region

#Region "Events"
    ''' <summary>
    ''' Carries NumeroPulsante so the handler knows which button the message is for.
    ''' </summary>
    Public Event ev_ricevi(ByVal _messaggio As String, ByVal _numero_pulsante As Integer)
    Public Event ev_non_connesso(ByVal _numero_pulsante As Integer)
    Public Event ev_errore(ByVal _ex As String)
#End Region

#Region "Variables"
    Private m_porta As String
    Private m_indirizzo As String

    Private m_time_out As Integer

    Private m_verso As e_verso
    Private m_servizio As Integer
    Private m_numero_pulsante As Integer
    Private m_socket As Socket
#End Region

#Region "Properties"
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

    ''' <summary>
    ''' Used as milliseconds for send and receive and as microseconds for the Poll check.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            Return m_time_out
        End Get
        Set(ByVal value As Integer)
            m_time_out = value
        End Set
    End Property

    Public Property Verso() As e_verso
        Get
            Return m_verso
        End Get
        Set(ByVal value As e_verso)
            m_verso = value
        End Set
    End Property

    Public Property Servizio() As Integer
        Get
            Return m_servizio
        End Get
        Set(ByVal value As Integer)
            m_servizio = value
        End Set
    End Property

    Public Property NumeroPulsante() As Integer
        Get
            Return m_numero_pulsante
        End Get
        Set(ByVal value As Integer)
            m_numero_pulsante = value
        End Set
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Inizializza il socket client per l'utilizzo.
    ''' </summary>
    ''' <param name="_indirizzo">Indirizzo del server a cui connettersi.</param>
    ''' <param name="_porta">Porta del server a cui connettersi.</param>
    ''' <param name="_time_out">Tempo massimo di attesa per l'instaurazione della connessione (può essere omesso).</param>
    Public Sub New(ByVal _indirizzo As String, ByVal _porta As String, Optional ByVal _time_out As Integer = 2000)
        m_indirizzo = _indirizzo
        m_porta = _porta
        m_time_out = _time_out
    End Sub
#End Region

#Region "Connection function"
    ''' <summary>
    ''' Crea il socket e tenta la connessione al server in una thread separata.
    ''' </summary>
    Public Sub Connetti()
        Try
            Dim p As Integer = Integer.Parse(m_porta)
            ' Indirizzo must be a literal IP address, because host names are not resolved, and the
            ' socket is IPv4 only. Parse errors are reported before any thread starts.
            Dim ip_add As IPAddress = IPAddress.Parse(m_indirizzo)
            Dim ip_ep As IPEndPoint = New IPEndPoint(ip_add, p)
            m_socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            ' All events are raised on this thread, not the UI thread, so form handlers must
            ' marshal before touching controls.
            Dim sc_th As Thread = New Thread(AddressOf AvviaClient)
            sc_th.Name = "Avvia Client"
            sc_th.Start(ip_ep)
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
        End Try
    End Sub
#End Region

#Region "Start session function"
    ''' <summary>
    ''' Metodo che si occupa di instaurare un ciclo non bloccante per l'apertura e la manutenzione della sessione.
    ''' </summary>
    ''' <param name="_sender">Istanzia l'oggetto contenente le info su indirizzo e porta del server a cui connettersi.</param>
    ''' <remarks>Termina l'esecuzione quando il server invia il comando "exit".</remarks>
    Private Sub AvviaClient(ByVal _sender As Object)
        Try
            Dim ip_ep As IPEndPoint = CType(_sender, IPEndPoint)

            ' Connect blocks this worker thread. A refused or unreachable server raises
            ' SocketException, which is reported as ev_non_connesso with the button number.
            m_socket.Connect(ip_ep)

            'invia "1_servizio" quando sono la thread ricevente
            'invia "0_servizio" e successivamente termina con "exit2" quando sono la thread mittente
            Invia(CStr(CInt(m_verso)) & "_" & CStr(m_servizio))

            Dim str_buff As String = ""

            Do
                If m_socket IsNot Nothing And m_socket.Connected Then
                    ' An e_invia client stops after the announcement with "exit2" and leaves the
                    ' socket open for later Invia calls. Only "exit" closes it.
                    If m_verso = e_verso.e_invia Then
                        str_buff = "exit2"
                    Else
                        str_buff = Ricevi()
                        ' Nothing (a receive timeout) is no message: the loop keeps waiting.
                        If str_buff IsNot Nothing Then RaiseEvent ev_ricevi(str_buff, m_numero_pulsante)
                    End If
                Else
                    str_buff = "exit"
                End If
            Loop While str_buff <> "exit" And str_buff <> "exit2"

            If str_buff = "exit" Then
                CloseConnection()
            End If
        Catch ex As SocketException
            CloseConnection()
            RaiseEvent ev_non_connesso(m_numero_pulsante)
        Catch ex As Exception
            CloseConnection()
            RaiseEvent ev_errore(ex.ToString)
        End Try
    End Sub
#End Region

#Region "Send methods"
    ''' <summary>
    ''' Invia il messaggio specificato al server.
    ''' </summary>
    ''' <param name="_messaggio">L'informazione da inviare.</param>
    ''' <returns>True se l'invio è andato a buon fine, false se ci sono stati errori (ex. connessione chiusa).</returns>
    ''' <remarks>Al messaggio viene accodato il carattere '$' affinchè la ricezione dell'informazione sia completa a tutte le estremità.</remarks>
    Public Function Invia(ByVal _messaggio As String) As Boolean
        Invia = False
        Try
            ' '$' is the message terminator, so a message that contains '$' is cut short by the
            ' receiver. ASCII turns non-ASCII characters into '?'. For example, Invia("1_7") sends
            ' the five bytes "1_7$".
            Dim tmp_buff As Byte() = System.Text.Encoding.ASCII.GetBytes(_messaggio & "$")
            ' When not connected this returns False without raising ev_errore.
            If m_socket IsNot Nothing AndAlso m_socket.Connected AndAlso CheckConnessione() Then
                m_socket.SendTimeout = m_time_out
                m_socket.Send(tmp_buff, 0, tmp_buff.Length, SocketFlags.None)
                Invia = True
            End If
            Return Invia
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
            Return False
        End Try
    End Function
#End Region

#Region "Receive methods"
    ''' <summary>
    ''' Funzione bloccante in attesa del ricevimento di informazioni sul socket.
    ''' </summary>
    ''' <returns>Restituisce la stringa inviata dal server, termina l'esecuzione al primo carattere '$'.</returns>
    Public Function Ricevi() As String
        Try
            Ricevi = Nothing
            Dim buff(0) As Byte
            If m_socket IsNot Nothing And m_socket.Connected Then
                m_socket.ReceiveTimeout = m_time_out
                ' One byte at a time up to the first '$': a message split across reads arrives
                ' whole, and the text after the '$' stays on the socket for the next call.
                Dim tmp_string As String = ""
                Do While m_socket.Receive(buff, 0, 1, SocketFlags.None) > 0
                    tmp_string &= System.Text.Encoding.ASCII.GetString(buff)
                    Dim pos As Integer = tmp_string.IndexOf("$")
                    If pos > -1 Then
                        Ricevi = tmp_string.Substring(0, pos)
                        Return Ricevi
                    End If
                Loop
                ' Zero bytes means the server closed the stream; "exit" makes the loop in
                ' AvviaClient close the socket.
                Ricevi = "exit"
            Else
                Ricevi = "exit"
            End If
            Return Ricevi
        Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut
            ' A receive timeout yields Nothing rather than "exit", so the receive loop keeps
            ' waiting; it is no error.
            Return Nothing
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Close connection"
    ''' <summary>
    ''' Chiude il socket ed esce dalla funzione.
    ''' </summary>
    ''' <remarks>Fa anche un shutdown nel caso in cui sia ancora uno stato di connessione.</remarks>
    Public Sub CloseConnection()
        Try
            If m_socket IsNot Nothing Then
                If m_socket.Connected Then m_socket.Shutdown(SocketShutdown.Both)
                m_socket.Close()
            End If
        Catch ex As Exception
            RaiseEvent ev_errore(ex.ToString)
        End Try
    End Sub
#End Region

#Region "Check connection"
    ''' <summary>
    ''' Verifica lo stato di connessione del socket.
    ''' </summary>
    ''' <returns>True in caso positivo, false in caso negativo.</returns>
    Public Function CheckConnessione() As Boolean
        If m_socket.Connected Then
            ' Poll's timeout is in microseconds while Send/ReceiveTimeout take milliseconds, so
            ' the default 2000 waits 2 ms here. A readable socket with no bytes available means
            ' the peer has closed, so this counts as not connected.
            If m_socket.Available = 0 And m_socket.Poll(m_time_out, SelectMode.SelectRead) Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function
#End Region
End Class

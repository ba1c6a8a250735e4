' Receives messages over a socket server and turns them into forward or backward ev_avanza events
' for a cassa number. Avvia must run first: it picks the address and port, creates the
' SocketServer2, attaches Ricevuto and ErroreSocket and starts listening. ValoreRitorno and
' Dispose then act on that same server, and errors are logged through Errori rather than thrown.
Imports BradeNor.Comunicazione

''' <summary>Classe utilizzata per gestire la comunicazione I/O tra l'eliminacode e i video.</summary>
Public Class Eliminacode

    Private m_nomeclasse As String
    ''' <summary>
    ''' Created by Avvia; ValoreRitorno and Dispose use it, so they expect Avvia to have run.
    ''' </summary>
    Private m_server As SocketServer2

    Sub New()
        m_nomeclasse = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    End Sub


#Region " Eventi "

    ''' <summary>
    ''' _indietro True means a step back and False a step forward; _cassa is the number taken from
    ''' the message.
    ''' </summary>
    Public Event ev_avanza(ByVal _indietro As Boolean, ByVal _cassa As Integer)

#End Region

#Region " PROPRIETÀ "


#End Region

#Region " METODI "

#Region " Generali "

    ''' <summary>Avvia la gestione dell'eliminacode.</summary>
    Public Sub Avvia()
        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo
        Try

            Dim ip As String
            ' An IP set in Imp wins; otherwise the address read from the local hardware is used.
            If Generale.p_gestore.Imp.IPEliminacode IsNot Nothing AndAlso Generale.p_gestore.Imp.IPEliminacode <> "" Then
                ip = Generale.p_gestore.Imp.IPEliminacode
            Else
                Dim gestHW As New GestioneHardware
                ip = gestHW.LeggiIndirizzoIP
            End If

            Dim porta As String
            If Generale.p_gestore.Imp.PortaEliminacode IsNot Nothing AndAlso Generale.p_gestore.Imp.PortaEliminacode <> "" Then
                porta = Generale.p_gestore.Imp.PortaEliminacode
            Else
                ' Port used when none is configured.
                porta = "22859"
            End If

            m_server = New SocketServer2(ip, porta, 2000)
            AddHandler m_server.ev_ricevuto, AddressOf Ricevuto
            AddHandler m_server.ev_errore, AddressOf ErroreSocket


            m_server.AvviaServerAscolto()

        Catch ex As Exception
            Dim errori As New Comunicazione.Errori
            errori.RegistraErrore(ex.ToString, nomefunzione)
        End Try
    End Sub

    Private Sub Ricevuto(ByVal _testo As String)
        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo

        Try

            If _testo Is Nothing Then Exit Sub

            ' Three parts are read as prefix_cassa_step and two as cassa_step, so "3_-1" raises
            ' ev_avanza(True, 3); any other step or part count raises nothing, and a non-numeric
            ' cassa makes CInt throw and is logged.
            Dim tok() As String = _testo.Split("_"c)

            If tok.Length = 3 Then

                Select Case tok(2)
                    Case "1"

                        RaiseEvent ev_avanza(False, CInt(tok(1)))

                    Case "-1"

                        RaiseEvent ev_avanza(True, CInt(tok(1)))

                End Select

            End If

            If tok.Length = 2 Then
                Select Case tok(1)
                    Case "1"

                        RaiseEvent ev_avanza(False, CInt(tok(0)))

                    Case "-1"

                        RaiseEvent ev_avanza(True, CInt(tok(0)))

                End Select


            End If

        Catch ex As Exception
            Dim errori As New Comunicazione.Errori
            errori.RegistraErrore(ex.ToString, nomefunzione)
        End Try
    End Sub

    ''' <summary>Ritorna il valore della ricezione (Utilizzabile solo dopo l'evento).</summary>
    Public Sub ValoreRitorno(ByVal _value As String)
        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo
        Try

            m_server.ValoreRitorno(_value)

        Catch ex As Exception
            Dim errori As New Comunicazione.Errori
            errori.RegistraErrore(ex.ToString, nomefunzione)
        End Try
    End Sub

    Private Sub ErroreSocket(ByVal _ex As String)
        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo
        Try

            Dim err As New Comunicazione.Errori
            ' Socket errors go to SocketLog.log, separately from errors in this class's own
            ' methods.
            err.Percorso = "SocketLog.log"
            err.RegistraErrore(_ex.ToString, nomefunzione)

        Catch ex As Exception
            Dim errori As New Comunicazione.Errori
            errori.RegistraErrore(ex.ToString, nomefunzione)
        End Try
    End Sub

    Public Sub Dispose()
        Dim metodo As String = System.Reflection.MethodBase.GetCurrentMethod().Name
        Dim nomefunzione As String = m_nomeclasse & "." & metodo
        Try

            ' Handlers are detached before listening stops, so no late message or error reaches
            ' this object.
            RemoveHandler m_server.ev_ricevuto, AddressOf Ricevuto
            RemoveHandler m_server.ev_errore, AddressOf ErroreSocket
            If m_server IsNot Nothing Then

                m_server.StopAscolto()

            End If

            m_server = Nothing


        Catch ex As Exception
            Dim errori As New Comunicazione.Errori
            errori.RegistraErrore(ex.ToString, nomefunzione)
        End Try
    End Sub


#End Region

#End Region

End Class

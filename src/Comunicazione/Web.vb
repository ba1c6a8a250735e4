' Transfers files to and from FTP servers, reads a web page as text and checks Internet access.
' Each FTP method reads the credentials for the chosen e_server entry and builds the remote URI
' from the credentials' Percorso, a separator and the remote path. Failures are logged through
' Errori and retried rather than thrown to the caller. DownloadFile calls GrandezzaFile first when
' progress is asked for, so it can turn bytes written into whole percentages sent through
' ev_avanza. The methods share no state besides the class name used in log entries and the event.
Imports System.IO
Imports System.Net
Imports System.Threading

Namespace Comunicazione

Public Class Web
    ''' <summary>
    ''' The initializer runs inside the constructor, so ReflectedType is this class. Each method
    ''' joins its full name with its own method name to tell RegistraErrore where an error came
    ''' from.
    ''' </summary>
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    ''' <summary>
    ''' Raised synchronously on the caller's thread. DownloadFile sends (100, whole percentage),
    ''' while DownloadFileOld sends (size in bytes, bytes written so far).
    ''' </summary>
    Public Event ev_avanza(ByVal max As Long, ByVal value As Long)
    ''' <summary>
    ''' Picks the credential set that LeggiCredenziali returns for every FTP call.
    ''' </summary>
    Public Enum e_server
        e_archivioop
    End Enum
    ''' <summary>
    ''' Makes at most two attempts, pausing one second after a failure. Errors are logged and
    ''' swallowed, so the caller cannot tell success from failure without checking the local file.
    ''' </summary>
    Public Sub DownloadFile(_addr As String, _percfile As String, _e_cred As e_server, _avanzamento As Boolean, Optional _oggetto As Object = Nothing)

        Dim FtpServer As FtpWebRequest
        Dim tag As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim descrizione_errore As String = Me.m_nomeclasse & "." & tag
        Dim bisogna_riprovare = False

        ' Read once, outside the Try, so a failure here reaches the caller instead of being
        ' retried.
        Dim cred As BradeNor.GestioneDati.Credenziali = Generale.p_gestore.Arch_Credenziali.LeggiCredenziali(_e_cred)
        For tentativo = 0 To 1
            Dim Risposta As FtpWebResponse = Nothing
            Dim F_Download As FileStream = Nothing
            Dim stream_interno As System.IO.Stream = Nothing
            Try
                Dim separatore As Char = Path.AltDirectorySeparatorChar
                Dim max As Long
                If _avanzamento Then
                    ' GrandezzaFile makes its own two attempts and returns 0 when the size cannot
                    ' be read.
                    max = GrandezzaFile(_addr, _e_cred)
                End If
                Dim file_locale As FileInfo = New FileInfo(_percfile)
                Dim indirizzo As String = "ftp://" + cred.Percorso + separatore + _addr
                Dim prefisso As String = "ftp://"
                If indirizzo.Substring(0, prefisso.Length) <> prefisso Then
                    indirizzo = prefisso + indirizzo
                End If
                ' Backslashes from Windows-style paths become URI path separators.
                indirizzo = indirizzo.Replace("\", "/")
                FtpServer = WebRequest.Create(indirizzo)
                FtpServer.Credentials = New NetworkCredential(cred.User, cred.Password)
                FtpServer.Method = WebRequestMethods.Ftp.DownloadFile
                ' No persistent control connection, passive data connection and no proxy, each set
                ' on every attempt's new request.
                FtpServer.KeepAlive = False
                FtpServer.UsePassive = True
                FtpServer.Proxy = Nothing
                ' The local file is created or truncated before the server answers, so a failed
                ' attempt leaves it empty or partial. The next attempt truncates it again.
                F_Download = New FileStream(file_locale.FullName, FileMode.Create, FileAccess.Write)
                Risposta = FtpServer.GetResponse()
                stream_interno = Risposta.GetResponseStream
                ' Reads in 1 KB chunks. Read returns 0 only at the end of the server's stream,
                ' which ends the loop.
                Dim buffer As Byte() = New Byte(1023) {}
                Dim bytesRead As Integer = stream_interno.Read(buffer, 0, 1024)
                Dim byte_trasferiti As Double = 0
                ' Starting at -1 lets the first computed percentage, even 0, differ and be
                ' reported.
                Dim perc_att As Integer = -1
                If _avanzamento Then
                    RaiseEvent ev_avanza(100, 0)
                End If
                Do While (bytesRead <> 0)
                    F_Download.Write(buffer, 0, bytesRead)
                    byte_trasferiti += bytesRead
                    ' The next chunk is read before the percentage is computed, so the figure
                    ' counts only the bytes already written.
                    bytesRead = stream_interno.Read(buffer, 0, 1024)
                    ' With no size (0) there is no percentage to give: only the end, at 100.
                    If _avanzamento And max > 0 Then
                        ' Example: with max 2500, after 1024 bytes this is 40.96, truncated to 40.
                        ' After 2048 bytes it is 81. An event fires only when the whole number
                        ' changes.
                        Dim percentuale = byte_trasferiti * 100 / max
                        percentuale = Int(percentuale)
                        If percentuale <> perc_att Then
                            perc_att = CInt(percentuale)
                            RaiseEvent ev_avanza(100, percentuale)
                        End If
                    End If
                Loop
                If _avanzamento Then
                    ' Sent even when the size was unknown, so listeners always see completion on
                    ' success.
                    RaiseEvent ev_avanza(100, 100)
                End If
            Catch ex As Exception
                Dim newEr As Errori = New Errori
                ' The log entry carries the local path and remote address. The exception is not
                ' rethrown and the loop decides whether to retry.
                newEr.RegistraErrore(ex.ToString + " - perc: " + _percfile + " - link:" + _addr, descrizione_errore)
                bisogna_riprovare = True
            Finally
                ' Each close is guarded because the failure may have come before that object was
                ' assigned.
                If F_Download IsNot Nothing Then
                    F_Download.Close()
                End If
                If stream_interno IsNot Nothing Then
                    stream_interno.Close()
                End If
                If Risposta IsNot Nothing Then
                    Risposta.Close()
                End If
            End Try
            If bisogna_riprovare Then
                Threading.Thread.Sleep(1000)
            Else
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Retries immediately, with no pause, for up to seven attempts. tentativi goes from 0 to 6
    ''' through failed attempts, and only the seventh failure is logged. The outer Catch logs errors
    ''' raised outside the attempt loop, such as reading the credentials.
    ''' </summary>
    Public Sub DownloadFileOld(_addr As String, _percfile As String, _e_cred As e_server, _avanzamento As Boolean)

        Dim FtpServer As FtpWebRequest
        Dim F_Download As FileStream = Nothing
        Dim Risposta As FtpWebResponse = Nothing
        Dim tag As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim descrizione_errore As String = Me.m_nomeclasse & "." & tag
        Dim tentativi As Integer = 0
        Try
            Dim separatore As Char = Path.DirectorySeparatorChar

            Dim completato As Boolean = False
            Dim cred As BradeNor.GestioneDati.Credenziali = Generale.p_gestore.Arch_Credenziali.LeggiCredenziali(_e_cred)
            Dim max As Long
            Do
                Try
                    If _avanzamento Then
                        max = GrandezzaFile(_addr, _e_cred)
                    End If

                    Dim file_locale As FileInfo = New FileInfo(_percfile)
                    ' DirectorySeparatorChar may be a backslash, and the Replace turns it and any
                    ' backslashes in _addr into slashes.
                    FtpServer = WebRequest.Create(("ftp://" + cred.Percorso + separatore + _addr).Replace("\"c, "/"c))
                    FtpServer.Credentials = New NetworkCredential(cred.User, cred.Password)
                    FtpServer.Method = WebRequestMethods.Ftp.DownloadFile
                    FtpServer.KeepAlive = False
                    F_Download = New FileStream(file_locale.FullName, FileMode.Create, FileAccess.Write)
                    Risposta = FtpServer.GetResponse()
                    Dim stream_risposta As System.IO.Stream = Risposta.GetResponseStream()
                    Dim buffer As Byte() = New Byte(1023) {}
                    Dim bytesRead As Integer = stream_risposta.Read(buffer, 0, 1024)
                    Dim byte_trasf As Integer = 0
                    Do While (bytesRead <> 0)
                        F_Download.Write(buffer, 0, bytesRead)
                        byte_trasf += bytesRead
                        bytesRead = stream_risposta.Read(buffer, 0, 1024)
                        If _avanzamento Then
                            ' Fires after every chunk with raw byte counts. max stays 0 when
                            ' progress is off or the size could not be read.
                            RaiseEvent ev_avanza(max, byte_trasf)
                        End If
                    Loop
                    stream_risposta.Close()

                    completato = True
                Catch ex As Exception
                    If tentativi > 5 Then
                        Dim newEr As Errori = New Errori
                        newEr.RegistraErrore(ex.ToString & vbNewLine & "Numero Tentativi: " & tentativi, descrizione_errore)
                        completato = True
                    Else
                        tentativi += 1
                        completato = False
                    End If
                Finally
                    ' Every attempt releases the local file and the reply here, before a retry or
                    ' the return.
                    If F_Download IsNot Nothing Then F_Download.Close()
                    If Risposta IsNot Nothing Then Risposta.Close()
                End Try
            Loop Until completato
        Catch ex As Exception
            Dim newEr As Errori = New Errori
            newEr.RegistraErrore("fuori: " & ex.ToString & vbNewLine & "Numero Tentativi: " & tentativi, descrizione_errore)
        End Try

    End Sub

    ''' <summary>
    ''' Same two-attempt scheme as DownloadFile, with a one-second pause after a failure and errors
    ''' logged, not thrown.
    ''' </summary>
    Public Sub UploadFile(_percfile As String, _addr As String, _e_cred As e_server)
        Dim tag As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim descrizione_errore As String = Me.m_nomeclasse & "." & tag

        Dim bisogna_riprovare = False
        Dim cred As BradeNor.GestioneDati.Credenziali = Generale.p_gestore.Arch_Credenziali.LeggiCredenziali(_e_cred)
        For tentativo = 0 To 1
            Dim Str As FileStream = Nothing
            Dim ReqStream As Stream = Nothing
            Try
                Dim separatore As Char = Path.AltDirectorySeparatorChar
                Dim newInfo As FileInfo = New FileInfo(_percfile)
                ' Unlike the download path, backslashes in _addr are not converted here.
                Dim indirizzo As String = "ftp://" + cred.Percorso + separatore + _addr
                Dim prefisso As String = "ftp://"
                If indirizzo.Substring(0, prefisso.Length) <> prefisso Then
                    indirizzo = prefisso + indirizzo
                End If
                Dim FTPServer As FtpWebRequest = WebRequest.Create(indirizzo)
                FTPServer.Credentials = New NetworkCredential(cred.User, cred.Password)
                FTPServer.Method = WebRequestMethods.Ftp.UploadFile
                FTPServer.KeepAlive = False
                FTPServer.UsePassive = True
                FTPServer.Proxy = Nothing

                ' The local file is opened before the request stream, so a missing file fails
                ' before the server is contacted.
                Str = newInfo.OpenRead()
                ' Opening the request stream connects and starts the transfer. Bytes written to it
                ' go straight to the server file.
                ReqStream = FTPServer.GetRequestStream()

                Dim buffer As Byte() = New Byte(1023) {}
                Dim bytesletti As Int32 = 0
                bytesletti = Str.Read(buffer, 0, buffer.Length)
                Do While bytesletti <> 0
                    ReqStream.Write(buffer, 0, bytesletti)
                    bytesletti = Str.Read(buffer, 0, buffer.Length)
                Loop
            Catch ex As Exception
                Dim newEr As Errori = New Errori
                newEr.RegistraErrore(ex.ToString + " - perc: " + _percfile + " - link:" + _addr, descrizione_errore)
                bisogna_riprovare = True
            Finally
                ' The local file is released first, then closing the request stream ends the data
                ' transfer on the server.
                If Str IsNot Nothing Then
                    Str.Close()
                    Str.Dispose()
                End If
                If ReqStream IsNot Nothing Then
                    ReqStream.Close()
                    ReqStream.Dispose()
                End If
            End Try
            If bisogna_riprovare Then
                Threading.Thread.Sleep(1000)
            Else
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Up to seven attempts with no pause, as in DownloadFileOld. Only the final failure is logged,
    ''' with the attempt count.
    ''' </summary>
    Public Sub UploadFileOld(_percfile As String, _addr As String, _e_cred As e_server)
        Dim tag As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim descrizione_errore As String = Me.m_nomeclasse & "." & tag
        Dim tentativi As Integer = 0
        Try
            Dim separatore As Char = Path.DirectorySeparatorChar

            Dim completato As Boolean = False
            Dim cred As BradeNor.GestioneDati.Credenziali = Generale.p_gestore.Arch_Credenziali.LeggiCredenziali(_e_cred)
            Do
                Dim Str As FileStream = Nothing
                Dim ReqStream As Stream = Nothing
                Try
                    Dim newInfo As FileInfo = New FileInfo(_percfile)
                    ' Neither the separator nor _addr goes through backslash replacement here.
                    Dim FTPServer As FtpWebRequest = WebRequest.Create("ftp://" + cred.Percorso + separatore + _addr)
                    FTPServer.Credentials = New NetworkCredential(cred.User, cred.Password)
                    FTPServer.Method = WebRequestMethods.Ftp.UploadFile
                    FTPServer.KeepAlive = False


                    Str = newInfo.OpenRead()
                    ReqStream = FTPServer.GetRequestStream()
                    Dim buffer2 As Byte() = New Byte(1023) {}
                    Dim bytes_letti As Integer = Str.Read(buffer2, 0, buffer2.Length)
                    Do While bytes_letti <> 0
                        ReqStream.Write(buffer2, 0, bytes_letti)
                        bytes_letti = Str.Read(buffer2, 0, buffer2.Length)
                    Loop
                    Str.Close()
                    ReqStream.Close()

                    ' Asked for only after the request stream is closed, so it carries the
                    ' server's verdict on the finished transfer. A rejection throws and counts as
                    ' a failed attempt.
                    Dim risposta_ftp As FtpWebResponse = FTPServer.GetResponse()

                    risposta_ftp.Close()
                    completato = True
                Catch ex As Exception
                    If tentativi > 5 Then
                        Dim newEr As Errori = New Errori
                        newEr.RegistraErrore(ex.ToString & vbNewLine & "Numero Tentativi: " & tentativi, descrizione_errore)
                        completato = True
                    Else
                        tentativi += 1
                        completato = False
                    End If
                Finally
                    ' On success both streams are already closed, and a second Close on a stream
                    ' has no effect.
                    If Str IsNot Nothing Then Str.Close()
                    If ReqStream IsNot Nothing Then ReqStream.Close()
                End Try
            Loop Until completato
        Catch ex As Exception
            Dim newEr As Errori = New Errori
            newEr.RegistraErrore(ex.ToString & vbNewLine & "Numero Tentativi: " & tentativi, descrizione_errore)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the server for the remote file's size with the FTP SIZE command. It makes two attempts,
    ''' pausing one second after a failure, and returns 0 when both fail.
    ''' </summary>
    Public Function GrandezzaFile(_addr As String, _e_cred As e_server) As Long
        Dim FtpServer As FtpWebRequest
        Dim Risposta As FtpWebResponse = Nothing
        Dim tag As String = Reflection.MethodBase.GetCurrentMethod.Name
        Dim descrizione_errore As String = Me.m_nomeclasse & "." & tag
        Dim bisogna_riprovare As Boolean = False
        Dim cred As BradeNor.GestioneDati.Credenziali = Generale.p_gestore.Arch_Credenziali.LeggiCredenziali(_e_cred)
        ' The function name doubles as the result variable, so 0 is the value unless a response
        ' sets it.
        GrandezzaFile = 0
        For tentativo = 0 To 1
            Risposta = Nothing
            Try
                Dim separatore As Char = Path.DirectorySeparatorChar
                Dim indirizzo As String = "ftp://" + cred.Percorso + separatore + _addr
                Dim prefisso As String = "ftp://"
                If indirizzo.Substring(0, prefisso.Length) <> prefisso Then
                    indirizzo = prefisso + indirizzo
                End If
                ' Turns the separator and any backslashes in _addr into URI slashes.
                indirizzo = indirizzo.Replace("\", "/")
                FtpServer = WebRequest.Create(indirizzo)
                FtpServer.Credentials = New NetworkCredential(cred.User, cred.Password)
                FtpServer.Method = WebRequestMethods.Ftp.GetFileSize
                FtpServer.KeepAlive = False
                FtpServer.UsePassive = True
                FtpServer.Proxy = Nothing

                Risposta = FtpServer.GetResponse()
                ' For a GetFileSize request, ContentLength holds the size the server reported.
                GrandezzaFile = Risposta.ContentLength
            Catch ex As Exception
                Dim newEr As Errori = New Errori
                newEr.RegistraErrore(ex.ToString + " - link:" + _addr, descrizione_errore)
                bisogna_riprovare = True
                GrandezzaFile = 0
            Finally
                If Risposta IsNot Nothing Then
                    Risposta.Close()
                End If
            End Try
            If bisogna_riprovare Then
                Threading.Thread.Sleep(1000)
            Else
                Exit For
            End If
        Next
        Return GrandezzaFile
    End Function
    ''' <summary>
    ''' Downloads a URL and returns its body as text. On any failure it returns "$Errore" when
    ''' _gestisci_errore is True, otherwise an empty string, which then looks the same as an empty
    ''' page.
    ''' </summary>
    Public Function LeggiHtml(_indirizzo As String, Optional _gestisci_errore As Boolean = False) As String
        Try
            Dim strdaleg As String = ""
            Dim str As IO.Stream = Nothing
            Dim WReq As HttpWebRequest
            WReq = HttpWebRequest.Create(_indirizzo)
            Dim timeout_http As Integer = 50000
            ' Timeout is in milliseconds, so this allows 50 seconds for the response.
            WReq.Timeout = timeout_http
            ' Using closes the response, and its stream with it, on a failed read too.
            Using WResp As WebResponse = WReq.GetResponse
                str = WResp.GetResponseStream()
                ' The body is decoded as UTF-8, not by the charset the response declares.
                Dim sr As System.IO.StreamReader = New System.IO.StreamReader(str, System.Text.Encoding.UTF8)
                strdaleg = sr.ReadToEnd()
                WResp.Close()
                str.Close()
                str.Dispose()
                sr.Close()
                sr.Dispose()
                Return strdaleg
            End Using
        Catch ex As Exception
            If _gestisci_errore Then
                ' A marker that lets the caller tell a failed read from an empty page.
                Return "$Errore"
            Else
                Return ""
            End If

        End Try
    End Function
    ''' <summary>
    ''' Reports True only when a request to a public site gets a response. No timeout is set, so the
    ''' platform default applies and the call can block that long when offline.
    ''' </summary>
    Public Function ControlloConnessione() As Boolean
        ControlloConnessione = False
        Try
            Dim WReq As WebRequest = System.Net.WebRequest.Create(New Uri("https://www.google.it/"))
            Dim response As System.Net.WebResponse = Nothing
            Try
                ' Error statuses make GetResponse throw, so they count as no connection.
                response = WReq.GetResponse
                response.Close()
                WReq = Nothing
                Return True
            Catch ex As Exception
                If response IsNot Nothing Then
                    response.Close()
                End If

                WReq = Nothing
                Return False
            End Try
        Catch ex As Exception
            ' Reached only if creating the request itself fails.
            Return False
        End Try
        Return ControlloConnessione

    End Function
End Class


End Namespace

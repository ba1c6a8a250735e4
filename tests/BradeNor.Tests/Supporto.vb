Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization

''' <summary>
''' Helpers shared by the tests: the program's p_gestore (in its Friend module Generale), an Imp made
''' without its WPF-bound reader, free ports on 127.0.0.1 and the error logs.
''' </summary>
Public Module Supporto

    Public Function NuovoGestore() As BradeNor.GestoreClassi
        Dim gestore As New BradeNor.GestoreClassi
        gestore.Imp = DirectCast(FormatterServices.GetUninitializedObject(GetType(BradeNor.GestioneDati.Imp)), BradeNor.GestioneDati.Imp)
        GetType(BradeNor.GestoreClassi).Assembly.GetType("BradeNor.Generale").GetField("p_gestore").SetValue(Nothing, gestore)
        Return gestore
    End Function

    Public Function PortaLibera() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim porta As Integer = DirectCast(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return porta
    End Function

    ''' <summary>How many times the text stands in the log file of that name.</summary>
    Public Function ContaNelLog(ByVal testo As String, Optional ByVal nome_log As String = "ErrorLog.log") As Integer
        Dim file_log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, nome_log)
        If Not File.Exists(file_log) Then Return 0
        Dim contenuto As String = File.ReadAllText(file_log)
        Return (contenuto.Length - contenuto.Replace(testo, "").Length) \ testo.Length
    End Function

    ''' <summary>
    ''' Connects to a server on 127.0.0.1 that starts listening on its own thread or process,
    ''' trying again every 100 ms; the last failure is thrown.
    ''' </summary>
    Public Function Connetti(ByVal porta As Integer, ByVal tentativi As Integer) As TcpClient
        For tentativo As Integer = 1 To tentativi
            Try
                Return New TcpClient("127.0.0.1", porta)
            Catch ex As SocketException When tentativo < tentativi
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends one "$"-terminated message, in the parts given with a pause between them, and reads
    ''' the reply up to its "$".
    ''' </summary>
    Public Function InviaERicevi(ByVal porta As Integer, ByVal ParamArray parti As String()) As String
        Using client As TcpClient = Connetti(porta, 20)
            client.ReceiveTimeout = 5000
            Dim flusso As NetworkStream = client.GetStream()
            For Each parte As String In parti
                If parte IsNot parti(0) Then Threading.Thread.Sleep(100)
                Dim dati As Byte() = Text.Encoding.ASCII.GetBytes(parte)
                flusso.Write(dati, 0, dati.Length)
            Next
            Dim risposta As New Text.StringBuilder
            Dim buffer(255) As Byte
            Do
                Dim letti As Integer = flusso.Read(buffer, 0, buffer.Length)
                If letti = 0 Then Exit Do
                risposta.Append(Text.Encoding.ASCII.GetString(buffer, 0, letti))
            Loop Until risposta.ToString.Contains("$")
            Return risposta.ToString
        End Using
    End Function

End Module

Imports System.IO
Imports System.Net

''' <summary>
''' In-process stand-in for the one fixed public site that Web.ControlloConnessione asks, so the
''' program's connectivity check answers "online" here. The program's addresses stay as they are.
''' </summary>
Public Class ConnessioneFinta
    Inherits WebRequest
    Implements IWebRequestCreate

    Public Shared Sub Registra()
        WebRequest.RegisterPrefix("https://www.google.it/", New ConnessioneFinta)
    End Sub

    Public Function Create(ByVal uri As Uri) As WebRequest Implements IWebRequestCreate.Create
        Return New ConnessioneFinta
    End Function

    Public Overrides Function GetResponse() As WebResponse
        Return New Risposta
    End Function

    Private Class Risposta
        Inherits WebResponse
        Public Overrides Sub Close()
        End Sub
    End Class

End Class

''' <summary>
''' Serves the tests' feed files from memory on 127.0.0.1, standing for the feed and weather sites.
''' </summary>
Public Class SitoFinto
    Implements IDisposable

    Public ReadOnly Indirizzo As String
    Public ReadOnly Pagine As New Dictionary(Of String, String)
    Private ReadOnly m_http As New HttpListener

    Public Sub New()
        Indirizzo = "http://127.0.0.1:" & PortaLibera() & "/"
        m_http.Prefixes.Add(Indirizzo)
        m_http.Start()
        m_http.BeginGetContext(AddressOf Rispondi, Nothing)
    End Sub

    Private Sub Rispondi(ByVal ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = m_http.EndGetContext(ar)
            m_http.BeginGetContext(AddressOf Rispondi, Nothing)
        Catch ex As Exception
            Return
        End Try
        Dim pagina As String = Nothing
        If Pagine.TryGetValue(ctx.Request.Url.AbsolutePath.TrimStart("/"c), pagina) Then
            Dim dati = Text.Encoding.UTF8.GetBytes(pagina)
            ctx.Response.ContentLength64 = dati.Length
            ctx.Response.OutputStream.Write(dati, 0, dati.Length)
        Else
            ctx.Response.StatusCode = 404
        End If
        ctx.Response.Close()
    End Sub

    Public Shared Function Dato(ByVal nome As String) As String
        Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dati", nome))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_http.Close()
    End Sub

End Class

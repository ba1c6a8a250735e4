Imports System.Net.Mail

Namespace Comunicazione

''' <summary>
''' One mail message (the licence activation request). The server, port and sender come from the
''' program's App.config (system.net/mailSettings), the recipient from its appSettings entry
''' "DestinatarioMail"; nothing about the server is fixed in code.
''' </summary>
Public Class Mail

    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName
    Private m_corpo As String
    Private m_oggetto As String

    Public Sub New(ByVal corpo As String, ByVal oggetto As String)
        m_corpo = corpo
        m_oggetto = oggetto
    End Sub

    ''' <summary>
    ''' Sends the message, making up to _tentativi attempts. Each failure is logged, never thrown.
    ''' </summary>
    Public Sub Invio(ByVal _tentativi As Integer)
        Dim percorso As String = m_nomeclasse & "." & System.Reflection.MethodBase.GetCurrentMethod().Name
        For tentativo As Integer = 1 To _tentativi
            Try
                Using messaggio As New MailMessage(), client As New SmtpClient()
                    messaggio.To.Add(System.Configuration.ConfigurationManager.AppSettings("DestinatarioMail"))
                    messaggio.Subject = m_oggetto
                    messaggio.Body = m_corpo
                    client.Send(messaggio)
                End Using
                Exit For
            Catch ex As Exception
                Dim err As New Errori
                err.RegistraErrore(ex.ToString, percorso)
            End Try
        Next
    End Sub

End Class

End Namespace

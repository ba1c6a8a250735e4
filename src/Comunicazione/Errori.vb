Imports System.IO

Namespace Comunicazione

''' <summary>
''' Error log. Each entry is a dated line with the origin and the text, appended to the file named by
''' Percorso in the program folder. Never throws, and needs nothing else of the program.
''' </summary>
Public Class Errori

    Private m_percorso As String = "ErrorLog.log"

    ''' <summary>
    ''' Name of the log file in the program folder (socket errors go to "SocketLog.log").
    ''' </summary>
    Public Property Percorso() As String
        Get
            Return m_percorso
        End Get
        Set(ByVal value As String)
            m_percorso = value
        End Set
    End Property

    Public Sub RegistraErrore(ByVal testo As String, ByVal origine As String)
        Try
            SyncLock GetType(Errori)
                File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, m_percorso),
                                   Now.ToString("yyyy-MM-dd HH:mm:ss") & " [" & origine & "] " & testo & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub

End Class

End Namespace

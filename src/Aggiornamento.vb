''' <summary>
''' Update check at start: with a connection, fetches the updater program from the archive's comp/
''' folder beside the exe and starts it, which does the update itself. Without a connection it does
''' nothing.
''' </summary>
Public Class Aggiornamento

    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    Public Sub ControllaAggiornamento()
        Dim NomeFunzione As String = System.Reflection.MethodBase.GetCurrentMethod.Name()
        Dim PathFunzione As String = m_nomeclasse & "." & NomeFunzione

        Try
            Dim Web As New BradeNor.Comunicazione.Web
            If Web.ControlloConnessione() Then
                Dim Updater As String = System.AppDomain.CurrentDomain.BaseDirectory() & Generale.p_gestore.FileExe.Update
                Web.DownloadFile("comp/" & Generale.p_gestore.FileExe.Update, Updater, BradeNor.Comunicazione.Web.e_server.e_archivioop, False, Nothing)
                ' The updater's name holds spaces, so it is quoted on the command line.
                If System.IO.File.Exists(Updater) Then Interaction.Shell(Chr(34) & Updater & Chr(34), AppWinStyle.NormalFocus)
            End If
        Catch ex As Exception
            Dim Err As New BradeNor.Comunicazione.Errori
            Err.RegistraErrore(ex.ToString, PathFunzione)
        End Try
    End Sub

End Class

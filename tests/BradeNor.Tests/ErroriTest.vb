' Writes two entries to a uniquely named log in the program folder, then checks that they come in
' order with their origin, text and today's date. The file is removed afterwards.
Imports System.IO
Imports Xunit

Public Class ErroriTest

    <Fact>
    Public Sub RegistraErrore_AppendsDatedLinesToTheNamedFile()
        Dim nome As String = "ErroriTest_" & Guid.NewGuid().ToString("N") & ".log"
        Dim file_log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, nome)
        Try
            Dim err As New BradeNor.Comunicazione.Errori
            ' Percorso is a bare name that RegistraErrore joins to the program folder, which is
            ' why file_log is built the same way.
            err.Percorso = nome
            err.RegistraErrore("primo", "Origine.Uno")
            err.RegistraErrore("secondo", "Origine.Due")

            Dim righe As String() = File.ReadAllLines(file_log)
            Assert.Equal(2, righe.Length)
            Assert.Contains("Origine.Uno", righe(0))
            Assert.Contains("primo", righe(0))
            Assert.Contains(Now.ToString("yyyy-MM-dd"), righe(0))
            Assert.Contains("secondo", righe(1))
        Finally
            File.Delete(file_log)
        End Try
    End Sub

End Class

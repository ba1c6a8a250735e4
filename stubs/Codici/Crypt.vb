''' <summary>
''' STAND-IN for the maker's decoder of hidden strings (Codici.Crypt), which can't be had. It decodes
''' nothing and hands back what it is given: the encoded credentials stay encoded, and credentials
''' registered in plain text (a test's own ArchivioCredenziali.AggiungiCredenziali) pass through.
''' </summary>
Public Class Crypt

    Public Function Decripta(ByVal testo As String) As String
        Return testo
    End Function

End Class

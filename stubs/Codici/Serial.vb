''' <summary>
''' STAND-IN for the maker's serial decoder (Codici.Serial), which can't be had. It decodes nothing
''' and makes no key: every serial is refused, so the licence check (Licenza.ControlloSeriale) stays
''' in force and ends in its refusal branch.
''' </summary>
Public Class Serial

    Public Sub Decode(ByVal seriale As String, ByRef cod As String, ByRef codPI As String, ByRef codNLic As String)
        Throw New NotSupportedException("Codici.Serial is a stand-in: no serial is decoded.")
    End Sub

End Class

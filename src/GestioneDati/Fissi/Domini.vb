' Holds one fixed domain string for the archive, which a single property can read or replace.
Namespace GestioneDati.Fissi
Public Class Domini

    Private m_archivioop As String = "archivio.example"

    '*************************************************
    'Prori
    '*************************************************
    Public Property ArchivioOP() As String
        Get
            Return m_archivioop
        End Get
        Set(value As String)
            m_archivioop = value
        End Set
    End Property

End Class
End Namespace

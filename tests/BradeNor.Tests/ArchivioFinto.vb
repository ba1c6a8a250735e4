' Starts a Python FTP server process over a new temp folder on a free port, then registers it in a
' fresh ArchivioCredenziali on the given gestore. Scrivi and Leggi work straight on that folder by
' archive path, so a test can seed the archive and inspect what the program sends there. Dispose
' stops the process and deletes the folder, so instances belong in a Using block.
Imports System.IO

''' <summary>
''' The archive as the tests see it: a temp folder served over FTP on 127.0.0.1 by the stand-in
''' stubs/archivio/archivio.py, registered through the program's own ArchivioCredenziali.
''' </summary>
Public Class ArchivioFinto
    Implements IDisposable

    ''' <summary>
    ''' The Guid in the name keeps the folders of repeated or parallel instances apart.
    ''' </summary>
    Public ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), "archivio_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Field initializers run before the constructor body, so the port is already chosen when the
    ''' process is started.
    ''' </summary>
    Public ReadOnly Porta As Integer = PortaLibera()
    Private ReadOnly m_processo As Process

    Public Sub New(ByVal gestore As BradeNor.GestoreClassi)
        Directory.CreateDirectory(Cartella)
        Dim script As String = Path.Combine(CartellaProgetto(), "stubs", "archivio", "archivio.py")
        ' The arguments are script, folder, port, user and password, with the two paths quoted so
        ' spaces in them survive.
        m_processo = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Format("""{0}"" ""{1}"" {2} utente segreta", script, Cartella, Porta)) With {.UseShellExecute = False})
        ' The constructor goes on only once Connetti has handed back a connection to the port, so
        ' the archive is listening by the time the test uses it.
        Connetti(Porta, 100).Close()
        ' A new object replaces any earlier credentials, so it holds just the entry added below.
        gestore.Arch_Credenziali = New BradeNor.GestioneDati.ArchivioCredenziali
        gestore.Arch_Credenziali.AggiungiCredenziali("127.0.0.1", "127.0.0.1:" & Porta, "utente", "segreta")
    End Sub

    ''' <summary>Writes a file into the archive at a path such as "comp/x.dll".</summary>
    Public Sub Scrivi(ByVal percorso As String, ByVal contenuto As String)
        Dim file_archivio As String = Path.Combine(Cartella, percorso)
        ' Creates any missing folders first, for example Cartella/comp for "comp/x.dll".
        Directory.CreateDirectory(Path.GetDirectoryName(file_archivio))
        File.WriteAllText(file_archivio, contenuto)
    End Sub

    Public Function Leggi(ByVal percorso As String) As String
        Return File.ReadAllText(Path.Combine(Cartella, percorso))
    End Function

    Private Shared Function CartellaProgetto() As String
        Dim cartella As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test output folder to the first ancestor that holds "stubs". If there
        ' is none, Parent becomes Nothing and the next check throws.
        Do Until Directory.Exists(Path.Combine(cartella.FullName, "stubs"))
            cartella = cartella.Parent
        Loop
        Return cartella.FullName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' WaitForExit runs even after Kill, so the process has ended before its folder is deleted.
        If Not m_processo.HasExited Then m_processo.Kill()
        m_processo.WaitForExit()
        Directory.Delete(Cartella, True)
    End Sub

End Class

Imports Ionic.Zip

''' <summary>
''' Unpacks the archive's zip components (Audio.zip, Audio2.zip) with DotNetZip.
''' </summary>
Public Class Compressione

    ''' <summary>
    ''' Extracts the whole zip into the zip's own folder, overwriting files already there. Errors
    ''' reach the caller, which logs them and keeps the zip.
    ''' </summary>
    Public Sub Decomprimi(ByVal percorso_zip As String)
        Using zip As ZipFile = ZipFile.Read(percorso_zip)
            zip.ExtractAll(System.IO.Path.GetDirectoryName(percorso_zip), ExtractExistingFileAction.OverwriteSilently)
        End Using
    End Sub

End Class

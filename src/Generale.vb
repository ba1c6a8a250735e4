' Holds the shared GestoreClassi instance that the other classes read their settings from. It also
' provides a helper that builds a frozen WPF image from a URI string and returns Nothing on any
' failure instead of throwing, for example when a relative path makes the Uri constructor fail.
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows

Module Generale
    Public p_gestore As GestoreClassi

    Public Function CreaBitmapImage(src As String, Optional utilizzata As Boolean = False, Optional anteprima As Boolean = False, Optional attendiDWL As Boolean = False) As ImageSource
        Try
            Dim imgBuilder As New BitmapImage()
            imgBuilder.BeginInit()
            If anteprima Then
                RenderOptions.SetBitmapScalingMode(imgBuilder, BitmapScalingMode.LowQuality)
            End If

            If utilizzata Then
                ' OnLoad with IgnoreImageCache reads the whole image at load time and bypasses
                ' cached copies, so a changed file at the same path is shown anew.
                imgBuilder.CacheOption = BitmapCacheOption.OnLoad
                imgBuilder.CreateOptions = BitmapCreateOptions.IgnoreImageCache
            End If
            Dim uri As New Uri(src)
            imgBuilder.UriSource = uri
            uri = Nothing
            imgBuilder.EndInit()
            If attendiDWL Then
                ' Pumps the message loop until a remote download finishes, so the image is
                ' complete before Freeze makes it immutable and usable from other threads.
                Do
                    System.Windows.Forms.Application.DoEvents()
                Loop While imgBuilder.IsDownloading
            End If

            imgBuilder.Freeze()
            Return imgBuilder
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module

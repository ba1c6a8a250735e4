' Saves the contents of the grdBlocco grid as a JPEG file at print resolution. Pressing a mouse
' button on the window calls SalvaStampa2 with a fixed path and pixel size, and releasing the
' right button shows the window and grid sizes. SalvaStampa renders at 96 dpi and then enlarges
' the result onto a 300 dpi bitmap, while SalvaStampa2 renders directly at 300 dpi.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports System.IO

Public Class Stampa
    Private Sub Stampa_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub
    ''' <summary>
    ''' Any exception from the save is caught and discarded, so nothing is reported.
    ''' </summary>
    Private Sub Stampa_PreviewMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        Try
            SalvaStampa2(Me.grdBlocco, "C:\Users\Utente\Desktop\Superiore.jpg", 2234, 219)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Converts a size in 96 dpi units to 300 dpi pixels. For example, 2234 x 219 becomes 6981 x
    ''' 684, since 2234*300/96 = 6981.25 and 219*300/96 = 684.375, and CInt rounds both.
    ''' </summary>
    Public Sub SalvaStampa(ByVal gr As Object, ByVal perc As String, ByVal w As Integer, ByVal h As Integer)

        Dim _dpi As Double = 300

        w = CInt((w * _dpi / 96))
        h = CInt((h * _dpi / 96))
        ' The layout transform is set to identity so ActualWidth and ActualHeight give the
        ' unscaled size, and the saved transform is put back at the end.
        Dim tr As Transform = gr.LayoutTransform
        gr.LayoutTransform = New ScaleTransform(1, 1)
        gr.UpdateLayout()
        Dim real_h As Double = gr.ActualHeight
        Dim real_w As Double = gr.ActualWidth

        Dim renderBitmap As New RenderTargetBitmap(Convert.ToInt32(Math.Truncate(w)), Convert.ToInt32(Math.Truncate(h)), 96, 96, PixelFormats.[Default])
        renderBitmap.Render(gr)

        Dim textureBrush As New ImageBrush(BitmapFrame.Create(renderBitmap))

        ' highResRTB.Width is in device-independent units (6981*96/300, about 2234), and dv is
        ' then scaled by the target pixel size divided by the measured element size.
        Dim highResRTB As New RenderTargetBitmap(Convert.ToInt32(Math.Truncate(w)), Convert.ToInt32(Math.Truncate(h)), _dpi, _dpi, PixelFormats.[Default])
        Dim dv As New DrawingVisual()

        Using dc As DrawingContext = dv.RenderOpen()
            dc.DrawRectangle(textureBrush, Nothing, New Rect(0, 0, highResRTB.Width, highResRTB.Height))
        End Using


        dv.Transform = New ScaleTransform(w / real_w, h / real_h)

        highResRTB.Render(dv)

        ' JPEG stores no alpha channel, so the image is converted to 24-bit RGB first.
        Dim rgbBitmap As New FormatConvertedBitmap()
        rgbBitmap.BeginInit()
        rgbBitmap.Source = highResRTB
        rgbBitmap.DestinationFormat = PixelFormats.Rgb24
        rgbBitmap.EndInit()

        Dim encoder As BitmapEncoder = New JpegBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(rgbBitmap))


        Using stm As Stream = New FileStream(perc, FileMode.Create, FileAccess.Write, FileShare.Write)
            encoder.Save(stm)
        End Using

        renderBitmap.Clear()
        highResRTB.Clear()

        gr.LayoutTransform = tr
        gr.UpdateLayout()
        GC.Collect()


    End Sub
    ''' <summary>
    ''' Renders into exactly w by h pixels at 300 dpi, which draws the element 300/96 times larger
    ''' than on screen. At 2234 pixels this covers about 715 units of its width, and anything
    ''' outside the bitmap is cut off.
    ''' </summary>
    Public Sub SalvaStampa2(ByVal gr As Object, ByVal perc As String, ByVal w As Integer, ByVal h As Integer)
        Dim renderBitmap As New RenderTargetBitmap(Convert.ToInt32(Math.Truncate(w)), Convert.ToInt32(Math.Truncate(h)), 300, 300, _
        PixelFormats.[Default])
        renderBitmap.Render(gr)

        Dim rgbBitmap As New FormatConvertedBitmap()
        rgbBitmap.BeginInit()
        rgbBitmap.Source = renderBitmap
        rgbBitmap.DestinationFormat = PixelFormats.Rgb24
        rgbBitmap.EndInit()

        Dim encoder As BitmapEncoder = New JpegBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(rgbBitmap))


        Using stm As Stream = New FileStream(perc, FileMode.Create, FileAccess.Write, FileShare.Write)
            encoder.Save(stm)
        End Using

        renderBitmap.Clear()
        gr.UpdateLayout()
        GC.Collect()


    End Sub


    Private Sub Stampa_PreviewMouseRightButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseRightButtonUp
        MessageBox.Show(Me.ActualWidth & " - " & Me.ActualHeight & vbCrLf & grdBlocco.ActualWidth & " - " & grdBlocco.ActualHeight)
    End Sub
End Class

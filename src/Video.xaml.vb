''' <summary>
''' Plays one media file in mdeVideo and signals when it is over. CaricaVideo builds a Uri from the
''' path, sets it as the source and starts playback; a path the Uri constructor rejects is logged
''' instead of played. Both the end and the failure of playback call RimuoviVideo. It stops and
''' closes the element, clears its clock and source, empties grdGrid and raises VideoTerminato, so
''' listeners get the same event for either outcome. AdattaGrandezza applies Larghezza and Altezza
''' to the control only where they are positive. Exceptions are logged through Comunicazione.Errori,
''' not rethrown.
''' </summary>
Public Class Video
    'SE CAMBI NOME o CLASSE DI QUESTO MODULO ASSICURATI DI PROPAGARE LE 
    'MODIFICHE IN TUTTE LE ALTRE CLASSI
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    Public Event VideoTerminato()

    Private m_larghezza As Single
    Private m_altezza As Single

#Region "PROPRIETA'"

    'LARGHEZZA
    Public Property Larghezza() As Single
        Get
            Return Me.m_larghezza
        End Get
        Set(ByVal _larg As Single)
            Me.m_larghezza = _larg
        End Set
    End Property

    'ALTEZZA
    Public Property Altezza() As Single
        Get
            Return Me.m_altezza
        End Get
        Set(ByVal _alt As Single)
            Me.m_altezza = _alt
        End Set
    End Property

#End Region

    'Permette alla finestra di adattarsi 
    Public Sub AdattaGrandezza()
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo

        Try
            If Me.m_larghezza > 0 Then
                Me.Width = Me.m_larghezza
            End If
            If Me.m_altezza > 0 Then
                Me.Height = Me.m_altezza
            End If
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

    Public Sub CaricaVideo(ByVal _perc As String)
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo

        Try
            Dim uritoload As New System.Uri(_perc)
            Me.mdeVideo.Source = uritoload
            uritoload = Nothing
            Me.mdeVideo.Play()
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

    Private Sub RimuoviVideo()
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo
        Try
            'TOLGO ELEMENTO MULTIMEDIALE
            mdeVideo.Stop()
            mdeVideo.Close()
            mdeVideo.Clock = Nothing
            mdeVideo.Source = Nothing
            mdeVideo.Stop()
            mdeVideo = Nothing

            'elimino tutto... dalla griglia
            Me.grdGrid.Children.Clear()
            RaiseEvent VideoTerminato()
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

    Public Sub Dispose()
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo
        Try

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

    Private Sub mdeVideo_MediaEnded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mdeVideo.MediaEnded
        RimuoviVideo()
    End Sub

    Private Sub mdeVideo_MediaFailed(ByVal sender As Object, ByVal e As System.Windows.ExceptionRoutedEventArgs) Handles mdeVideo.MediaFailed
        RimuoviVideo()
    End Sub
End Class

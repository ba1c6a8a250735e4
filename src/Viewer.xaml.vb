''' <summary>
''' Hosts the pages in a window and routes input to the shared p_gestore. On Loaded it creates
''' p_gestore and subscribes to its five events before calling Avvio, so events raised at startup
''' already reach the window; if creation or subscription fails, it shows a message and ends the
''' process. The events navigate fraFrame, switch between normal (1) and maximized (any other
''' value), toggle Topmost to bring the window forward, move it and resize it. Escape always calls
''' Chiusura. With Layout 1 and Eliminacode 1, Right and Left call Layout2.AvanzaNumero with False
''' and True, and a mouse click advances instead of closing. Layout 4 routes the arrow keys to
''' Layout5.
''' </summary>
Public Class Viewer
    Private m_nomeclasse As String = System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName

    Private Sub Viewer_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        AvviaGestoreClassi()
    End Sub

    Private Sub Viewer_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        'se ESC chiudo
        If e.Key = System.Windows.Input.Key.Escape Then
            p_gestore.Chiusura()
        End If

        'Funzione del click su infopoint
        If p_gestore.Imp.Layout = 1 And p_gestore.Imp.Eliminacode = 1 Then
            If e.Key = System.Windows.Input.Key.Right Then
                p_gestore.GestInterfacce.Layout2.AvanzaNumero(False)
            End If
            If e.Key = System.Windows.Input.Key.Left Then
                p_gestore.GestInterfacce.Layout2.AvanzaNumero(True)
            End If
        End If

        'Funzioni del click su infopoint, layout triplice
        If p_gestore.Imp.Layout = 4 Then
            If e.Key = System.Windows.Input.Key.Right Then
                p_gestore.GestInterfacce.Layout5.AvanzaNumero(False)
            End If
            If e.Key = System.Windows.Input.Key.Left Then
                p_gestore.GestInterfacce.Layout5.AvanzaNumero(True)
            End If
        End If
    End Sub

    Private Sub Viewer_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseDown
        'modifica click
        'in caso di infopoint, click = num+1 chiamata, non viene chiuso
        If p_gestore.Imp.Layout = 1 And p_gestore.Imp.Eliminacode = 1 Then
            p_gestore.GestInterfacce.Layout2.AvanzaNumero(False)
        Else
            p_gestore.Chiusura()
        End If
    End Sub

    Private Sub AvviaGestoreClassi()
        Try
            p_gestore = New BradeNor.GestoreClassi
            AddHandler p_gestore.ev_CambiaInterfaccia, AddressOf Me.CambiaInterfaccia
            AddHandler p_gestore.ev_AdattamentoFinestra, AddressOf Me.CambiaWindowState
            AddHandler p_gestore.ev_PrimoPiano, AddressOf Me.FinestraInPrimoPiano
            AddHandler p_gestore.ev_Posizione, AddressOf Me.CambiaPosizione
            AddHandler p_gestore.ev_Dimensione, AddressOf Me.CambiaDimensioni
        Catch ex As Exception
            System.Windows.MessageBox.Show("Impossibile instanziare il gestore delle classi. Il programma verrà terminato...", "Gestore Classi", System.Windows.MessageBoxButton.OK)
            End
        End Try
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo
        Try

            p_gestore.Avvio()

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

    Public Sub CambiaInterfaccia(ByVal pagina As System.Windows.Controls.Page)
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo
        Try
            Me.fraFrame.Navigate(pagina)
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

    Public Sub CambiaWindowState(ByVal _stato As Byte)
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo
        Try
            If _stato = 1 Then
                Me.WindowState = System.Windows.WindowState.Normal
            Else
                Me.WindowState = System.Windows.WindowState.Maximized
            End If

        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

    Public Sub FinestraInPrimoPiano()
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo
        Try
            Me.Topmost = False
            Me.Topmost = True
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

    Public Sub CambiaPosizione(ByVal x As Double, ByVal y As Double, ByVal _secondo_monitor As Boolean)
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo
        Try
            If _secondo_monitor Then
                Me.WindowStartupLocation = System.Windows.WindowStartupLocation.Manual

                Me.WindowState = System.Windows.WindowState.Normal
            End If
            Me.Left = x
            Me.Top = y
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

    Public Sub CambiaDimensioni(ByVal w As Double, ByVal h As Double)
        Dim nomemetodo As String = System.Reflection.MethodInfo.GetCurrentMethod().Name
        Dim luogoerrore As String = Me.m_nomeclasse & "." & nomemetodo
        Try
            Me.Width = w
            Me.Height = h
        Catch ex As Exception
            Dim errore As New Comunicazione.Errori
            errore.RegistraErrore(ex.ToString, luogoerrore)
        End Try
    End Sub

End Class

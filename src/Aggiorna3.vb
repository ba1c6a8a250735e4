' Updates five Grid cells inside a WrapPanel with numbers, desk names and service colours. Each
' grid must hold a Rectangle at child 0 and WrapPanels at children 1 and 2, each with a TextBlock
' first. Wrap and Numeri must be set before AggiornaTesto runs. For each index it calls Item on
' the numbers object before reading Servizio, Numero and Cassa. Exceptions are swallowed, so a
' failure leaves earlier grids updated and later ones untouched, with nothing reported.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes

Class Aggiorna3

    Private m_wrap As WrapPanel
    Private m_numeri As GestioneDati.NumeriEliminacodeComplesso

    Public Property Wrap() As WrapPanel
        Get
            Return m_wrap
        End Get
        Set(ByVal value As WrapPanel)
            m_wrap = value
        End Set
    End Property
    Public Property Numeri() As GestioneDati.NumeriEliminacodeComplesso
        Get
            Return m_numeri
        End Get
        Set(ByVal value As GestioneDati.NumeriEliminacodeComplesso)
            m_numeri = value
        End Set
    End Property

    Public Sub AggiornaTesto()
        Try
            Dim as_lettera() As String = New String() {"A", "B", "C", "D", "E", "F", "G", "H", "I"}
            Dim array_grid(4) As Grid
            Dim array_colori() As String = New String() {"Azzurro", "Rosso", "VerdeScuro", "Arancio", "Acqua", "Viola", "Rosa", "Giallo", "Verde", "Grigio"}

            For i As Integer = 0 To array_grid.Length - 1
                array_grid(i) = m_wrap.Children.Item(i)

                m_numeri.Item(i)

                Dim contenitore_numero As WrapPanel = array_grid(i).Children.Item(1)
                Dim textblock As TextBlock = contenitore_numero.Children.Item(0)
                ' As in Aggiorna2 but with a dot between letter and number: Servizio 0 with Numero
                ' "5" gives "A.05".
                Dim testo As String = as_lettera(CInt(m_numeri.Servizio)) & "." & Val(m_numeri.Numero).ToString("00")
                textblock.Text = testo

                Dim contenitore_cassa As WrapPanel = array_grid(i).Children.Item(2)
                Dim labelcassa As TextBlock = contenitore_cassa.Children.Item(0)
                Dim nomecassa As TextBlock = labelcassa
                Dim intcassa As Integer = CInt(m_numeri.Cassa)
                Dim array_cassa() As String = Generale.p_gestore.Imp.Postazioni

                If Not array_cassa Is Nothing Then
                    If intcassa < array_cassa.Length Then
                        nomecassa.Text = array_cassa(intcassa)
                    End If
                Else
                    nomecassa.Text = "Postazione " & CStr(intcassa)
                End If

                Dim rettangolo As Rectangle = array_grid(i).Children.Item(0)
                ' Here the colour name itself is the resource key, so Servizio 1 looks up "Rosso"
                ' and styles the Rectangle, not the grid.
                rettangolo.Style = Application.Current.FindResource(array_colori(CInt(m_numeri.Servizio)))
            Next
        Catch ex As Exception
        End Try
    End Sub
End Class

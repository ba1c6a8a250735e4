' Fills the first four child panels of a WrapPanel with a number and a desk name, then styles each
' panel by service. Wrap and Numeri must both be set first. For each panel index it calls Item on
' the numbers object and then reads Servizio, Numero and Cassa. Any exception is shown in a
' message box, and panels already written keep their new values.
Imports System.Windows
Imports System.Windows.Controls

Class Aggiorna2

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
            Dim array_button(3) As WrapPanel
            Dim array_colori() As String = New String() {"Azzurro", "Rosso", "VerdeScuro", "Arancio", "Acqua", "Viola", "Rosa", "Giallo", "Verde", "Grigio"}
            For i As Integer = 0 To array_button.Length - 1
                array_button(i) = m_wrap.Children.Item(i)

                m_numeri.Item(i)

                Dim textblock As TextBlock = array_button(i).Children.Item(0)
                ' Servizio picks the letter and Numero is padded to two digits: Servizio 2 with
                ' Numero "7" gives "C07", while 123 stays "123". Servizio above 8 throws here.
                Dim testo As String = as_lettera(CInt(m_numeri.Servizio)) & Val(m_numeri.Numero).ToString("00")
                textblock.Text = testo

                Dim nomecassa As TextBlock = array_button(i).Children.Item(1)
                Dim intcassa As Integer = CInt(m_numeri.Cassa)
                Dim array_cassa() As String = Generale.p_gestore.Imp.Postazioni

                ' An out-of-range desk index leaves the old text; only a missing name list falls
                ' back to "Postazione n".
                If Not array_cassa Is Nothing Then
                    If intcassa < array_cassa.Length Then
                        nomecassa.Text = array_cassa(intcassa)
                    End If
                Else
                    nomecassa.Text = "Postazione " & CStr(intcassa)
                End If

                array_button(i).Style = Application.Current.FindResource("numero" & "_" & array_colori(CInt(m_numeri.Servizio)).ToLower)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub
End Class

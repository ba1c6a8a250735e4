''' <summary>
''' Loading page shown during the start-up phases: the phases done so far, the current operation
''' and two progress bars (the phases, and the download under way).
''' </summary>
Partial Public Class Caricamento

    Public Sub Clear()
        lstFasi.Items.Clear()
        ScriviOperazione("")
        AvanzaBarra(1, 0)
        AvanzaBarraParz(1, 0)
    End Sub

    Public Sub AggiungiFase(ByVal testo As String)
        lstFasi.Items.Add(testo)
    End Sub

    Public Sub ScriviOperazione(ByVal testo As String)
        txtOperazione.Text = testo
    End Sub

    Public Sub AvanzaBarra(ByVal massimo As Double, ByVal valore As Double)
        barAvanzamento.Maximum = massimo
        barAvanzamento.Value = valore
    End Sub

    Public Sub AvanzaBarraParz(ByVal massimo As Double, ByVal valore As Double)
        barParziale.Maximum = massimo
        barParziale.Value = valore
    End Sub

End Class

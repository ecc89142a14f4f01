''' <summary>
''' Computes a percentage efficiency from short-circuit current, open-circuit voltage, fill factor,
''' lamp power and an area typed into text boxes. It shows one result for the active area and one
''' for the total area. A caller supplies both areas through setArea, and later edits to the listed
''' inputs recompute through calcPCE.
''' </summary>
Public Class wndPCEcalc

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Setting Text may already trigger a recalculation, but the explicit call also covers an
    ''' unchanged value.
    ''' </summary>
    Public Sub setArea(area As Single, totalArea As Single)
        txtArea.Text = area.ToString("f2")
        txtTotalArea.Text = totalArea.ToString("f2")
        calcPCE()
    End Sub

    Private Sub calcPCE()
        Try

            ' Commas become dots so Val accepts either decimal separator; text Val cannot read
            ' yields zero.
            Dim Isc = CSng(Val(txtIsc.Text.Replace(",", ".")))
            Dim Voc = CSng(Val(txtVoc.Text.Replace(",", ".")))
            Dim FF = CSng(Val(txtFF.Text.Replace(",", ".")))
            Dim A = CSng(Val(txtArea.Text.Replace(",", ".")))
            Dim Atotal = CSng(Val(txtTotalArea.Text.Replace(",", ".")))
            Dim Pd = CSng(Val(txtLampPower.Text.Replace(",", ".")))
            ' For example, Isc 0.01, Voc 0.6, FF 0.7, A 1 and Pd 0.1 give 100×0.0042/0.1 = 4.20.
            Dim PCE = (100 * Isc * Voc * FF) / (A * Pd)
            lblPCE.Content = PCE.ToString("f2")
            Dim PCEtotalArea = (100 * Isc * Voc * FF) / (Atotal * Pd)
            lblPCEtotalArea.Content = PCEtotalArea.ToString("f2")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtArea_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtArea.TextChanged
        calcPCE()
    End Sub

    Private Sub txtFF_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFF.TextChanged
        calcPCE()
    End Sub

    Private Sub txtIsc_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtIsc.TextChanged
        calcPCE()
    End Sub

    Private Sub txtVoc_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtVoc.TextChanged
        calcPCE()
    End Sub

    Private Sub txtLampPower_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLampPower.TextChanged
        calcPCE()
    End Sub
End Class

' Recomputes wet and dry film thickness whenever any of the five input boxes changes: each
' TextChanged handler calls Calc, which parses every field and writes both result labels. Loading
' the window pre-fills the pump rate, which triggers a first calculation.
Imports System.Windows
Imports System.Windows.Controls

Public Class wndThicknessCalculator

    Private Sub txtCoatingWidth_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCoatingWidth.TextChanged
        Calc()
    End Sub

    Private Sub txtConcentration_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtConcentration.TextChanged
        Calc()
    End Sub

    Private Sub txtDensity_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtDensity.TextChanged
        Calc()
    End Sub

    Private Sub txtPumpRate_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPumpRate.TextChanged
        Calc()
    End Sub

    Private Sub txtRLCspeed_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtRLCspeed.TextChanged
        Calc()
    End Sub

    Private Sub Calc()
        Try
            Dim rlcspeed, pumprate, coatingwidth, concentration, density As Single

            ' Val only accepts a period as the decimal mark, so commas are swapped first; empty or
            ' non-numeric text gives 0.
            rlcspeed = Val(txtRLCspeed.Text.Replace(",", "."))
            pumprate = Val(txtPumpRate.Text.Replace(",", "."))
            coatingwidth = Val(txtCoatingWidth.Text.Replace(",", "."))
            concentration = Val(txtConcentration.Text.Replace(",", "."))
            density = Val(txtDensity.Text.Replace(",", "."))

            ' Уи = Vи / (S x n), где vи в пересчете на мл/мин
            ' S x n
            Dim RLCspeedWidth As Single = 60 * rlcspeed / 10 * coatingwidth / 10

            ' Wet film thickness in micrometers
            Dim wetThickness As Single = 10000 * pumprate / RLCspeedWidth
            ' Example: speed 1 and width 10 give 60*1/10*10/10 = 6, so a pump rate of 0.6 shows
            ' 1000.00.
            lblWetThicknessResult.Content = wetThickness.ToString("f2")

            ' dry thickness in micrometers
            Dim solidsPerMinute As Single = pumprate * concentration / 1000
            Dim solidsVolumePerMinute As Single = solidsPerMinute / density
            ' Example: rate 0.6, concentration 10 and density 1 give 0.006, and 1e7*0.006/6 shows
            ' 10000.0.
            Dim dryThickness As Single = (1000 * 1000 * 10) * solidsVolumePerMinute / RLCspeedWidth
            lblDryThicknessResult.Content = dryThickness.ToString("f1")

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Setting Text raises TextChanged, so Calc runs; an empty pump list leaves the field
    ''' unchanged.
    ''' </summary>
    Private Sub wndThicknessCalculator_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' заполнение рейтов насоса из конфигурации
        If pump.Count > 0 Then txtPumpRate.Text = pump(0).rate1

    End Sub
End Class

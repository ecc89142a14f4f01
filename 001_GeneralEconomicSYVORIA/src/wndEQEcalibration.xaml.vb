''' <summary>
''' Shows the reference function that EQEfrom applies after a calibration: signal across, EQE up.
''' A right-click on the plot sets the scale of both axes.
''' </summary>
Public Class wndEQEcalibration
    Private signalAxis As New WPF_Graph.clsAxis
    Private EQEaxis As New WPF_Graph.clsAxis

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The same choice of table as EQEfrom: laser 1 uses the 410 nm values, otherwise 635 nm.
    ''' </summary>
    Private Function EQEref() As Single()
        If flLaser1ON Then Return EQEref_410
        Return EQEref_635
    End Function

    Private Sub wndEQEcalibration_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        signalAxis.SetScale(diodeValue.Min, diodeValue.Max)
        EQEaxis.SetScale(EQEref().Min, EQEref().Max)
        drawPlot()
    End Sub

    Private Function xPos(signal As Double) As Double
        Return cnvsPlot.ActualWidth * (signal - signalAxis.MinVal) / (signalAxis.MaxVal - signalAxis.MinVal)
    End Function

    Private Function yPos(EQE As Double) As Double
        ' Flipped so that a higher EQE plots higher.
        Return cnvsPlot.ActualHeight * (1 - (EQE - EQEaxis.MinVal) / (EQEaxis.MaxVal - EQEaxis.MinVal))
    End Function

    Private Sub drawPlot()
        cnvsPlot.Children.Clear()
        cnvsSignalTicks.Children.Clear()
        cnvsEQEticks.Children.Clear()

        Dim polyL As New Polyline
        polyL.Stroke = Brushes.Red
        polyL.StrokeThickness = 1
        For d As Integer = 0 To 6
            polyL.Points.Add(New Point(xPos(diodeValue(d)), yPos(EQEref()(d))))
        Next
        cnvsPlot.Children.Add(polyL)

        For Each tickVal As Double In signalAxis.TickVal
            Dim txt As New TextBlock
            txt.Text = tickVal.ToString("G4")
            Canvas.SetLeft(txt, xPos(tickVal))
            cnvsSignalTicks.Children.Add(txt)
        Next
        For Each tickVal As Double In EQEaxis.TickVal
            Dim txt As New TextBlock
            txt.Text = tickVal.ToString("G4")
            Canvas.SetTop(txt, yPos(tickVal) - 8)
            cnvsEQEticks.Children.Add(txt)
        Next
    End Sub

    Private Sub cnvsPlot_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles cnvsPlot.MouseRightButtonUp
        Dim dialog As New WPF_Graph.wndSetScale
        dialog.Owner = Me
        If dialog.ShowDialog() = True Then
            signalAxis.SetScale(dialog.xmin, dialog.xmax)
            EQEaxis.SetScale(dialog.ymin, dialog.ymax)
            drawPlot()
        End If
    End Sub
End Class

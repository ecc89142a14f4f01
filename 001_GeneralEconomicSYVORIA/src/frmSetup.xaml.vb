' Implements a setup window for laser switches and intensities, signal gain, level offset and
' voltage range, with a live plot of one scan line. Controls write their values straight into
' shared variables, and the window reads those variables back on load and writes them again on
' close. A zero-interval timer repeatedly fetches a scan line and redraws a red polyline scaled to
' the selected voltage range. Auto calibrate lowers gain until the scan fits the range, nudges the
' level to centre it about zero, then re-checks gain.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading

Partial Public Class frmSetup
    ''' <summary>
    ''' The top, centre and bottom axis labels; they exist only after setupGraph runs.
    ''' </summary>
    Private ticks(2) As TextBlock
    Dim scanTimer As New DispatcherTimer
    Dim polyL As New Polyline
    Dim flReady As Boolean = False
    ''' <summary>
    ''' Resistances indexed by bit position plus two; the gain handler reads only entries 2 to 6.
    ''' </summary>
    Dim GainRes() As Single = {0.083, 0.38, 1.27, 2.54, 5.08, 9.95, 19.96}
    Dim varRes As Single = 0.075
    Dim TotalGainRes As Single = 0
    ''' <summary>
    ''' One flag per bit of the gain setting; bit 5 is forced on and bits 6 and 7 stay off.
    ''' </summary>
    Dim b(7) As Boolean
    Dim sLine() As Short

    ''' <summary>
    ''' Setting the sliders here runs their ValueChanged handlers, so gainFactor and levelFactor are
    ''' recomputed from the stored values.
    ''' </summary>
    Private Sub frmSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        chkLaser1ON_OFF.IsChecked = flLaser1ON

        chkLaser2ON_OFF.IsChecked = flLaser2ON

        sldrGain.Value = sldrGainValue
        sldrLevel.Value = sldrLevelvalue

        AddHandler scanTimer.Tick, AddressOf scanTimer_tick
        With polyL
            .Stroke = Brushes.Red
            .StrokeThickness = 1
        End With
        ' flReady is raised before the combo index is set, so that SelectionChanged can relabel
        ' the ticks created by setupGraph.
        flReady = True
        setupGraph()
        Graph.Children.Add(polyL)
        cmboVoltage.SelectedIndex = VoltageLevelIndex
    End Sub
    Private Sub setupGraph()
        ' add tix to canvass in graph area
        ticks(0) = New TextBlock
        ticks(0).Text = voltageMax(VoltageLevelIndex) & " V"
        Canvas.SetTop(ticks(0), 15)
        Canvas.SetLeft(ticks(0), 30)
        cvGraph.Children.Add(ticks(0))

        ticks(1) = New TextBlock
        ticks(1).Text = "0 V"
        Canvas.SetTop(ticks(1), 70)
        Canvas.SetLeft(ticks(1), 30)
        cvGraph.Children.Add(ticks(1))

        ticks(2) = New TextBlock
        ticks(2).Text = "-" & voltageMax(VoltageLevelIndex) & " V"
        Canvas.SetTop(ticks(2), 125)
        Canvas.SetLeft(ticks(2), 30)
        cvGraph.Children.Add(ticks(2))

        For i = 0 To 10
            Dim tick As Line
            tick = New Line
            tick.Stroke = Brushes.Black
            tick.StrokeThickness = 1
            tick.X1 = 60
            ' Ticks are spaced 10.8 apart: i = 0 gives 25 and i = 10 gives 133, beside labels
            ' placed at 15, 70 and 125.
            tick.Y1 = 25 + i * 108 / 10
            tick.X2 = 64
            tick.Y2 = 25 + i * 108 / 10
            cvGraph.Children.Add(tick)
            Dim axis As Line
            axis = New Line
            ' Line i = 5 sits at 54, half of the 108 height, and is drawn darker as the zero-volt
            ' line.
            If i = 5 Then
                axis.Stroke = Brushes.Gray
            Else
                axis.Stroke = Brushes.LightGray
            End If

            axis.StrokeThickness = 1
            axis.X1 = 0
            axis.Y1 = i * 108 / 10
            axis.X2 = Graph.ActualWidth
            axis.Y2 = i * 108 / 10

            Graph.Children.Add(axis)
        Next
    End Sub

    Private Sub cmboVoltage_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmboVoltage.SelectionChanged
        VoltageLevelIndex = cmboVoltage.SelectedIndex
        ' Before Loaded finishes, the tick labels do not exist yet, so only the index is stored.
        If flReady Then
            ticks(0).Text = voltageMax(VoltageLevelIndex) & " V"
            ticks(2).Text = "-" & voltageMax(VoltageLevelIndex) & " V"
        End If
    End Sub

    Private Sub frmSetup_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        flLaser1ON = chkLaser1ON_OFF.IsChecked
        sldrLaser1 = sldrLaser1Intensity.Value
        flLaser2ON = chkLaser2ON_OFF.IsChecked
        sldrLaser2 = sldrLaser2Intensity.Value
        ' The button caption is the only record of scanning state, so the timer is stopped through
        ' it here.
        If btnStartStopScanning.Content = "Stop Scanning" Then
            btnStartStopScanning.Content = "Start Scanning"
            scanTimer.IsEnabled = False
        End If

    End Sub

    Private Sub scanTimer_tick()
        sLine = getLineScanAtZeroX()
        drawScanLine()
    End Sub
    Private Sub drawScanLine()
        polyL.Points.Clear()
        ' sLine must hold at least numPoints samples, or this loop will index past its end.
        For i As Integer = 0 To numPoints - 1
            Dim x = Graph.ActualWidth * (i / numPoints)
            ' Maps -vmax to vmax onto the full height with positive at the top: 0 V gives H/2,
            ' vmax gives 0 and -vmax gives H.
            Dim y = Graph.ActualHeight * (1 - (voltageFromShort(sLine(i)) + voltageMax(VoltageLevelIndex)) / (2 * voltageMax(VoltageLevelIndex)))
            polyL.Points.Add(New Point(x, y))
        Next
    End Sub

    Private Sub btnStartStopScanning_Click(sender As Object, e As RoutedEventArgs) Handles btnStartStopScanning.Click
        If btnStartStopScanning.Content = "Start Scanning" Then
            btnStartStopScanning.Content = "Stop Scanning"
            btnAutoCalibrate.IsEnabled = False
            ' A zero interval makes the timer tick again as soon as the dispatcher is free, so the
            ' plot refreshes as fast as scans come back.
            scanTimer.Interval = New TimeSpan(0, 0, 0)
            scanTimer.IsEnabled = True
        Else
            btnStartStopScanning.Content = "Start Scanning"
            btnAutoCalibrate.IsEnabled = True
            scanTimer.IsEnabled = False
        End If

    End Sub

    Private Sub sldrGain_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldrGain.ValueChanged
        TotalGainRes = 0

        For i = 0 To 7
            b(i) = False
        Next
        b(5) = True
        b(6) = False
        ' For each of bits 0 to 4, a clear bit adds its resistor and a set bit adds varRes. Value
        ' 31 sums 5 × 0.075 = 0.375, so gainFactor ≈ 107.7. Value 0 sums 1.27 + 2.54 + 5.08 + 9.95
        ' + 19.96 = 38.8, so gainFactor ≈ 1.04.
        For i = 0 To 4 'Bits 0 to 6 relate directly to their respective gain resistor
            b(i) = CBool(2 ^ i And (sldrGain.Value))
            If Not (b(i)) Then
                TotalGainRes = TotalGainRes + GainRes(i + 2) 'the array GainRes contains the Range resistances so the first 2 are not to be included
            Else
                TotalGainRes = TotalGainRes + varRes  'b(7) relates to the variable gain
            End If
        Next
        gainFactor = 40.4 / TotalGainRes 'fixed at 40.4 as the target final/Total resistor in the circuit
        Dim btmp As Integer = 0
        For i = 0 To 7
            If b(i) Then btmp = btmp + 2 ^ i
        Next
        Dim bUsed As Byte = btmp
        sldrGainValue = CInt(sldrGain.Value)
    End Sub

    Private Sub sldrLevel_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldrLevel.ValueChanged
        Dim lLevel As Single = -4 + 8 * sldrLevel.Value / 100

        Dim lLevelShort As Integer = Int((65535 * sldrLevel.Value / sldrLevel.Maximum))

        ' levelFactor takes the raw slider value, not the scaled lLevel.
        levelFactor = sldrLevel.Value

        sldrLevelvalue = CInt(sldrLevel.Value)

    End Sub

    Private Async Sub btnAutoCalibrate_Click(sender As Object, e As RoutedEventArgs) Handles btnAutoCalibrate.Click
        If btnAutoCalibrate.Content = "Auto Calibrate" Then
            btnAutoCalibrate.Content = "Cancel Auto Calibrate"

            ' Coarse pass: the gain drops from 31 toward 1 and stops at the first setting whose
            ' scan maximum and minimum both fall strictly inside ±vmax.
            For i = 31 To 1 Step -1
                ' Each pass first lets the window handle input and redraw. A second click then
                ' takes the Else path to the last line, and the reset caption is seen here.
                Await Dispatcher.Yield(DispatcherPriority.Background)
                If btnAutoCalibrate.Content = "Auto Calibrate" Then Exit Sub
                sldrGain.Value = i
                sLine = getLineScanAtZeroX()
                drawScanLine()
                If (voltageFromShort(sLine.Max) < voltageMax(VoltageLevelIndex)) And (voltageFromShort(sLine.Min) > -voltageMax(VoltageLevelIndex)) Then Exit For
            Next

            ' |max + min| measures how far the trace sits off centre: it is zero when the peaks
            ' are symmetric about 0 V.
            Dim diff1 As Single = Math.Abs(voltageFromShort(sLine.Max) + voltageFromShort(sLine.Min))
            Debug.Print("Diff " & diff1)
            'fine control
            For i = 0 To 100
                ' The level is only adjusted while it stays strictly between 0 and 100. This loop
                ' never yields, so a cancel click is seen only in the final gain pass.
                If (sldrLevel.Value < 100) And (sldrLevel.Value > 0) Then
                    sLine = getLineScanAtZeroX()
                    drawScanLine()
                    Dim diff2 As Single = Math.Abs(voltageFromShort(sLine.Max) + voltageFromShort(sLine.Min))
                    sldrLevel.Value = sldrLevel.Value + 1
                    sLine = getLineScanAtZeroX()
                    drawScanLine()
                    Dim diff3 As Single = Math.Abs(voltageFromShort(sLine.Max) + voltageFromShort(sLine.Min))
                    ' Going down by 2 from the +1 probe leaves the level one below where it
                    ' started, for the third sample.
                    sldrLevel.Value = sldrLevel.Value - 2
                    sLine = getLineScanAtZeroX()
                    drawScanLine()
                    Dim diff4 As Single = Math.Abs(voltageFromShort(sLine.Max) + voltageFromShort(sLine.Min))

                    ' If +1 is better, the level moves there (−1 + 2). If −1 is better, it stays
                    ' at −1. If neither is better, it returns to the start and the search ends.
                    If (diff3 < diff2) Then
                        sldrLevel.Value = sldrLevel.Value + 2
                    ElseIf Not (diff4 < diff2) Then
                        sldrLevel.Value = sldrLevel.Value + 1
                        Exit For
                    End If
                End If

            Next
            'After Fine Control 
            'make up for any gain loss
            For i = 31 To 1 Step -1
                Await Dispatcher.Yield(DispatcherPriority.Background)
                If btnAutoCalibrate.Content = "Auto Calibrate" Then Exit Sub
                sldrGain.Value = i
                sLine = getLineScanAtZeroX()
                drawScanLine()
                If (voltageFromShort(sLine.Max) < voltageMax(VoltageLevelIndex)) And (voltageFromShort(sLine.Min) > -voltageMax(VoltageLevelIndex)) Then Exit For
            Next
        End If
        ' Reached on normal completion, and also on a click during a run, which resets the caption
        ' that the running loops check.
        btnAutoCalibrate.Content = "Auto Calibrate"
    End Sub

    Private Sub sldrLaser1Intensity_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldrLaser1Intensity.ValueChanged
        sldrLaser1 = sldrLaser1Intensity.Value
    End Sub

    Private Sub sldrLaser2Intensity_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldrLaser2Intensity.ValueChanged
        sldrLaser2 = sldrLaser2Intensity.Value
    End Sub

    Private Sub chkLaser1ON_OFF_Checked(sender As Object, e As RoutedEventArgs) Handles chkLaser1ON_OFF.Checked, chkLaser1ON_OFF.Unchecked
        ' IsChecked is nullable, so an indeterminate state would reach the shared flag as Nothing.
        flLaser1ON = chkLaser1ON_OFF.IsChecked
    End Sub

    Private Sub chkLaser2ON_OFF_Checked(sender As Object, e As RoutedEventArgs) Handles chkLaser2ON_OFF.Checked, chkLaser2ON_OFF.Unchecked
        flLaser2ON = chkLaser2ON_OFF.IsChecked
    End Sub

End Class

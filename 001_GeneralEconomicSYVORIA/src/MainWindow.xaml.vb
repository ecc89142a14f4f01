' Sets up a window where the user drags a rectangle on a 500-pixel grid centred on canvas point
' (250, 250), then turns that rectangle into mirror angles, drive settings and a stage speed. On
' load, the grid is drawn and a default rectangle is applied. Each accepted drag recomputes the
' teta and phi angle ranges through the same formulas as the default rectangle, and then calls
' setupScanInstructions. Start converts the teta range and the chosen speed into a scan time, then
' runs Scan, while a dispatcher timer moves a vertical indicator line across the rectangle. In
' demo mode, Scan awaits demo data on a background task and reopens the button when stopped or
' finished.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading


Public Class MainWindow

    ''' <summary>
    ''' m1 holds the press point and m2 the current drag point; their defaults give the 300 by 300
    ''' starting rectangle.
    ''' </summary>
    Private m1 As Point = New Point(100, 100)
    Private m2 As Point = New Point(400, 400)
    ''' <summary>
    ''' The normalized rectangle in canvas pixels, with (x, y) as its top-left corner; the tick
    ''' handler and the angle formulas read these values.
    ''' </summary>
    Private x, y, w, h As Integer
    ''' <summary>
    ''' Added to the canvas last in createScanBkg, so it is drawn above the grid lines.
    ''' </summary>
    Private scnRect As Rectangle = New Rectangle()
    Private updateTimer As DispatcherTimer = New DispatcherTimer

    ''' <summary>
    ''' Places the indicator at the fraction of the scan done. For example, with x 100, scanWidth
    ''' 300 and 113 of 339 captures, 100 + 300 * 113 / 339 gives 200. The Double result is rounded
    ''' into the Integer.
    ''' </summary>
    Private Sub updateTimer_tick()
        Dim xOnScan As Integer
        xOnScan = x + scanWidth * rawScanData.Count / numScansMax
        scanIndicatorLine.X1 = xOnScan
        scanIndicatorLine.X2 = xOnScan
        scanIndicatorLine.Y1 = y
        scanIndicatorLine.Y2 = y + scanHeight
    End Sub


    Private Sub MenuItem_Click(sender As Object, e As RoutedEventArgs)
        End
    End Sub

    ''' <summary>
    ''' The four speed indexes map to 1, 0.25, 0.1 and 0.05 here, the same values that setStageSpeed
    ''' gives motorSpeed.
    ''' </summary>
    Private Sub btnStartStopScan_Click(sender As Object, e As RoutedEventArgs) Handles btnStartStopScan.Click
        Dim vel As Single

        If btnStartStopScan.Content = "Start Scan" Then
            btnStartStopScan.Content = "Stop Scan"


            ' This runs while flScanning is still False, so it sets motorSpeed to 5; the non-demo
            ' branch of Scan calls it again after raising the flag.
            setStageSpeed()

            If cmboScanSpeed.SelectedIndex = 0 Then
                vel = 1
            ElseIf cmboScanSpeed.SelectedIndex = 1 Then
                vel = 0.25
            ElseIf cmboScanSpeed.SelectedIndex = 2 Then
                vel = 0.1
            ElseIf cmboScanSpeed.SelectedIndex = 3 Then
                vel = 0.05
            End If

            ' For example, a 40-degree teta range at index 1 gives 250 * 40 / 0.25 = 40000 ms.
            ' Scan reads this value to size numScansMax.
            scanTimeMilliSec = 250 * Math.Abs(teta2 - teta1) / vel

            updateTimer.IsEnabled = True

            Scan()

        Else
            btnStartStopScan.Content = "Start Scan"
            flScanning = False
            ' Start waits until the running demo task has seen the stop; Scan enables it again.
            btnStartStopScan.IsEnabled = False
        End If

    End Sub

    Private Sub frmMain_Closing(sender As Object, e As CancelEventArgs) Handles frmMain.Closing

    End Sub

    ''' <summary>
    ''' The order matters: the grid and scnRect must be on the canvas before setInitialScanRect
    ''' positions the rectangle and enables Start.
    ''' </summary>
    Private Sub frmMain_Loaded(sender As Object, e As RoutedEventArgs) Handles frmMain.Loaded

        cmboScanSpeed.SelectedIndex = 1
        createScanBkg()

        flDemoMode = True
        mnuDemo.Visibility = Visibility.Visible

        setInitialScanRect()
        AddHandler updateTimer.Tick, AddressOf updateTimer_tick
        ' A zero interval makes the tick fire as often as the dispatcher allows while the timer is
        ' enabled; the handler is attached only once, here.
        updateTimer.Interval = New TimeSpan(0, 0, 0)
    End Sub

    ''' <summary>
    ''' Draws 25 vertical and 25 horizontal lines at pixels 10, 30 … 490. The 250 line is gray as
    ''' the axis, and the others are light gray. Each inner line gets four labels, one on every
    ''' border.
    ''' </summary>
    Private Sub createScanBkg()

        Dim ln As Line
        Dim txt As TextBlock
        Const ORIGIN = 250
        Const MAX = 490
        Const MIN = 10

        For i = MIN To MAX Step 20
            ln = New Line()
            ln.X1 = i
            ln.Y1 = 0
            ln.X2 = i
            ln.Y2 = 500
            ln.StrokeThickness = 1
            If i = ORIGIN Then
                ln.Stroke = Brushes.Gray

            Else
                ln.Stroke = Brushes.LightGray

            End If
            ScanCanvas.Children.Add(ln)

            ln = New Line()
            ln.X1 = 0
            ln.Y1 = i
            ln.X2 = 500
            ln.Y2 = i
            ln.StrokeThickness = 1
            If i = ORIGIN Then
                ln.Stroke = Brushes.Gray

            Else
                ln.Stroke = Brushes.LightGray

            End If
            ScanCanvas.Children.Add(ln)

            ' The border lines at 10 and 490 get no labels. For example, i = 50 is labelled (50 -
            ' 250) / 20 = -10, and i = 450 is labelled 10.
            If i <> MIN And i <> MAX Then
                txt = New TextBlock
                txt.Text = ((i - ORIGIN) / 20).ToString
                txt.Foreground = Brushes.Black
                txt.FontSize = 9
                txt.Background = Brushes.White
                ' Measure and Arrange run before the label is added so that ActualWidth and
                ' ActualHeight are known and the label can be centred on its line.
                txt.Measure(New Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
                txt.Arrange(New Windows.Rect(txt.DesiredSize))
                Canvas.SetTop(txt, 3)
                Canvas.SetLeft(txt, i - txt.ActualWidth / 2)
                ScanCanvas.Children.Add(txt)

                txt = New TextBlock
                txt.Text = ((i - ORIGIN) / 20).ToString
                txt.Foreground = Brushes.Black
                txt.FontSize = 9
                txt.Background = Brushes.White
                txt.Measure(New Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
                txt.Arrange(New Windows.Rect(txt.DesiredSize))
                Canvas.SetTop(txt, MAX - 8)
                Canvas.SetLeft(txt, i - txt.ActualWidth / 2)
                ScanCanvas.Children.Add(txt)

                txt = New TextBlock
                txt.Text = ((i - ORIGIN) / 20).ToString
                txt.Foreground = Brushes.Black
                txt.FontSize = 9
                txt.Background = Brushes.White
                txt.Measure(New Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
                txt.Arrange(New Windows.Rect(txt.DesiredSize))
                Canvas.SetTop(txt, i - txt.ActualHeight / 2)
                Canvas.SetLeft(txt, MIN - txt.ActualWidth / 2)
                ScanCanvas.Children.Add(txt)

                txt = New TextBlock
                txt.Text = ((i - ORIGIN) / 20).ToString
                txt.Foreground = Brushes.Black
                txt.FontSize = 9
                txt.Background = Brushes.White
                txt.Measure(New Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
                txt.Arrange(New Windows.Rect(txt.DesiredSize))
                Canvas.SetTop(txt, i - txt.ActualHeight / 2)
                Canvas.SetLeft(txt, MAX - txt.ActualWidth / 2)
                ScanCanvas.Children.Add(txt)

            End If
        Next

        ScanCanvas.Children.Add(scnRect)

    End Sub


    ''' <summary>
    ''' Takes the minimum and maximum of the two corners so that a drag in any direction yields a
    ''' positive width and height.
    ''' </summary>
    Private Sub ScanCanvas_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles ScanCanvas.MouseMove
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            m2 = Mouse.GetPosition(ScanCanvas)

            x = Math.Min(m2.X, m1.X)
            y = Math.Min(m2.Y, m1.Y)
            w = Math.Max(m2.X, m1.X) - x
            h = Math.Max(m2.Y, m1.Y) - y

            scnRect.Width = w
            scnRect.Height = h

            Canvas.SetLeft(scnRect, x)
            Canvas.SetTop(scnRect, y)

        End If

    End Sub

    Private Sub MenuItem_Click_1(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub ScanCanvas_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ScanCanvas.MouseDown
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            ' Start stays disabled until MouseUp accepts the new rectangle.
            btnStartStopScan.IsEnabled = False
            m1 = Mouse.GetPosition(ScanCanvas)
            ' A press starts a new rectangle of zero size, so a click without a drag spans
            ' nothing and MouseUp refuses it.
            m2 = m1
            With scnRect
                .Width = 0
                .Height = 0
                .Stroke = Brushes.Blue
                .StrokeThickness = 1
            End With
            Canvas.SetLeft(scnRect, m1.X)
            Canvas.SetTop(scnRect, m1.Y)


        End If
    End Sub

    Private Sub ScanCanvas_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ScanCanvas.MouseUp
        ' Canvas y 250 is the horizontal axis. With m1.Y 100 and m2.Y 400 the signs are -1 and +1,
        ' so the rectangle passes; two corners on the same side fail.
        If Math.Sign(m1.Y - 250) = Math.Sign(m2.Y - 250) Then
            MessageBox.Show("The scan rectangle must span the the X-axis")
            Exit Sub
        End If
        ' A rectangle of zero width spans no angle, so Scan would plan no capture at all.
        If w = 0 Then
            MessageBox.Show("The scan rectangle must have a width")
            Exit Sub
        End If

        btnStartStopScan.IsEnabled = True

        ' Pixels are measured from the centre and halved. Because canvas Y grows downward, 250 - y
        ' makes points above the axis give positive phi. phi1 comes from the bottom edge and phi2
        ' from the top edge.
        teta1 = Math.Atan(0.5 * (x - 250) / mirrorHeight) * 180 / Math.PI
        teta2 = Math.Atan(0.5 * (x - 250 + w) / mirrorHeight) * 180 / Math.PI
        phi1 = Math.Atan(0.5 * (250 - y - h) / mirrorHeight) * 180 / Math.PI
        phi2 = Math.Atan(0.5 * (250 - y) / mirrorHeight) * 180 / Math.PI

        scanWidth = scnRect.Width
        scanHeight = scnRect.Height
        scanX0 = m1.X
        scanY0 = m1.Y

        setupScanInstructions()
    End Sub

    ''' <summary>
    ''' Each faster speed index doubles MirrorFrequency and halves the timebase. An index outside 0
    ''' to 3 leaves both values as they were.
    ''' </summary>
    Private Sub setupScanInstructions()

        If cmboScanSpeed.SelectedIndex = 0 Then
            MirrorFrequency = 62
            mdlPicoScope.timebase = 900
        ElseIf cmboScanSpeed.SelectedIndex = 1 Then
            MirrorFrequency = 31
            mdlPicoScope.timebase = 1800
        ElseIf cmboScanSpeed.SelectedIndex = 2 Then
            MirrorFrequency = 15.5
            mdlPicoScope.timebase = 3600
        ElseIf cmboScanSpeed.SelectedIndex = 3 Then
            MirrorFrequency = 7.75
            mdlPicoScope.timebase = 7200
        End If

        ' A rectangle symmetric about the axis, such as the default 100 to 400, gives phi1 =
        ' -phi2, so Voff is 0 and Vpp is 0.8 times the full phi span.
        Vpp = Math.Abs(phi2 - phi1) * 0.8
        Voff = 0.5 * (phi1 + phi2) * 0.8

    End Sub

    ''' <summary>
    ''' Outside a scan, the stage uses the fixed speed 5; during a scan, it uses the speed chosen in
    ''' the combo box.
    ''' </summary>
    Public Sub setStageSpeed()

        If flScanning Then
            If cmboScanSpeed.SelectedIndex = 0 Then
                motorSpeed = 1
            ElseIf cmboScanSpeed.SelectedIndex = 1 Then
                motorSpeed = 0.25
            ElseIf cmboScanSpeed.SelectedIndex = 2 Then
                motorSpeed = 0.1
            ElseIf cmboScanSpeed.SelectedIndex = 3 Then
                motorSpeed = 0.05
            End If
        Else
            motorSpeed = 5
        End If

    End Sub

    Private Sub mnuLBICwindow_Click(sender As Object, e As RoutedEventArgs) Handles mnuLBICwindow.Click
        Dim wndSYVORIA As wndSYVORIA = New wndSYVORIA()
        wndSYVORIA.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shared by three menu items; it clears all three checks and then checks only the sender, so
    ''' exactly one device stays selected.
    ''' </summary>
    Private Sub mnuDeviceType_Click(sender As Object, e As RoutedEventArgs) Handles mnuDemo8stripeDevice.Click, mnuDemoSingleCell.Click, mnuDemoEQEdevice.Click
        Dim mnu As MenuItem

        mnuDemo8stripeDevice.IsChecked = False
        mnuDemoEQEdevice.IsChecked = False
        mnuDemoSingleCell.IsChecked = False

        mnu = sender
        mnu.IsChecked = True

        If mnu Is mnuDemo8stripeDevice Then
            DemoDevice = eDemoDevice.Demo8Stripe
        ElseIf mnu Is mnuDemoSingleCell Then
            DemoDevice = eDemoDevice.DemoSingleCell
        ElseIf mnu Is mnuDemoEQEdevice Then
            DemoDevice = eDemoDevice.DemoEQE
        End If

    End Sub

    Private Sub setInitialScanRect()
        scnRect.Stroke = Brushes.Blue
        scnRect.StrokeThickness = 1
        ' Applies the default corners (100, 100) and (400, 400), giving x = 100, y = 100, w = 300
        ' and h = 300. It then derives the angles exactly as MouseUp does.
        x = Math.Min(m2.X, m1.X)
        y = Math.Min(m2.Y, m1.Y)
        w = Math.Max(m2.X, m1.X) - x
        h = Math.Max(m2.Y, m1.Y) - y

        scnRect.Width = w
        scnRect.Height = h

        Canvas.SetLeft(scnRect, x)
        Canvas.SetTop(scnRect, y)

        teta1 = Math.Atan(0.5 * (x - 250) / mirrorHeight) * 180 / Math.PI
        teta2 = Math.Atan(0.5 * (x - 250 + w) / mirrorHeight) * 180 / Math.PI
        phi1 = Math.Atan(0.5 * (250 - y - h) / mirrorHeight) * 180 / Math.PI
        phi2 = Math.Atan(0.5 * (250 - y) / mirrorHeight) * 180 / Math.PI

        scanWidth = scnRect.Width
        scanHeight = scnRect.Height
        scanX0 = m1.X
        scanY0 = m1.Y

        setupScanInstructions()

        btnStartStopScan.IsEnabled = True

    End Sub

    Private Sub mnuSetup_Click(sender As Object, e As RoutedEventArgs) Handles mnuSetup.Click
        Dim frmSetup As New frmSetup()
        ' The voltage index is set before Show so that the setup form opens with the current level
        ' selected; the form is not modal.
        frmSetup.cmboVoltage.SelectedIndex = VoltageLevelIndex
        frmSetup.Show()

    End Sub

    Private Sub btnLogo_Click(sender As Object, e As RoutedEventArgs) Handles btnLogo.Click
        ' Any failure to launch the link is caught and ignored.
        Try
            System.Diagnostics.Process.Start("http://www.solarlab.example")
        Catch ex As System.Exception

        End Try
    End Sub

    Private Async Sub Scan()

        ' Outside demo mode, Scan only raises the flag, applies the scan speed and stops the
        ' indicator timer.
        If Not flDemoMode Then
            flScanning = True
            setStageSpeed()
            updateTimer.IsEnabled = False
            Exit Sub
        End If

        flScanning = True
        ' This is the number of scope captures that fit in the scan time, with numPoints (2048)
        ' samples per capture at timebase/125 MHz each. For example, timebase 1800 gives
        ' 0.0294912 s per capture, so 10000 ms gives 10000 / 0.0294912 / 1000 ≈ 339.
        numScansMax = Math.Round(scanTimeMilliSec / (numPoints * timebase / 125000000.0) / 1000)

        Dim success As Boolean
        Dim wait4result As Task(Of Boolean)

        ' CreateDemoData runs on the thread pool. Await resumes on the UI thread, so the code
        ' after it can change controls directly.
        wait4result = Task.Run(Function() CreateDemoData(numScansMax))

        success = Await wait4result

        If success Then
            ' A False flag here means Stop was pressed during the run, so only the timer and the
            ' button are restored, and no result window opens.
            If Not flScanning Then
                updateTimer.IsEnabled = False
                btnStartStopScan.IsEnabled = True
                Exit Sub
            End If

            btnStartStopScan.Content = "Start Scan"
            flScanning = False
            Dim wndSYVORIA As wndSYVORIA = New wndSYVORIA()
            ' The window is modal, so mnuLBICwindow is enabled only after it closes.
            wndSYVORIA.ShowDialog()
            mnuLBICwindow.IsEnabled = True
        End If

        ' Also runs when CreateDemoData returns False, so the indicator always stops once the task
        ' ends.
        updateTimer.IsEnabled = False

    End Sub

End Class

' Shows a two-angle scan (rawScanData, one row per teta step and numPoints samples per phi step)
' as a colour-mapped bitmap and provides tools to zoom, measure and calibrate it. Every screen
' pixel is mapped to millimetres on a plane at distance mirrorHeight, then to angles by
' arctangent, then to the nearest scan sample through dataValFrom, and createLBICimg rebuilds the
' whole bitmap that way. The gradient bar, the area marker, the selection tool, the scale box and
' the menus all change shared fields (display range, threshold position, selection origin and
' size, scaleFactor), and each then calls createLBICimg to redraw. The slider redraws are deferred
' through a zero-interval timer. EQE calibration reads seven reference spots around the brightest
' pixel, stores their mean readings in diodeValue, and EQEfrom then turns each reading into an
' interpolated EQE value.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class wndSYVORIA
    Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Press and latest drag positions in canvas coordinates; x, y, w, h hold the drag rectangle
    ''' normalised so w and h are never negative.
    ''' </summary>
    Private m1 As Point
    Private m2 As Point
    Private x, y, w, h As Integer
    Private selRect As New Shapes.Rectangle
    Public bmpSource As BitmapSource
    ' Coordinates of the new image origin
    Private xRwZero, yRwZero As Single
    ' Coordinates of the new image selected origin
    Private xRwZeroSel, yRwZeroSel As Single
    ''' <summary>
    ''' Selection size in canvas pixels at scale 1, where two pixels make one millimetre, as xRwFrom
    ''' shows; the labels divide by 20 to give centimetres.
    ''' </summary>
    Private selWidth As Single = scanWidth
    Private selHeight As Single = scanHeight
    ' dimensions of the new image
    Private widthRw, heightRw As Single
    ' scale factor
    Private scaleFactor As Single = 1
    ''' <summary>
    ''' Stays False until Loaded has computed the origin fields, so createLBICimg does nothing if it
    ''' is called before then.
    ''' </summary>
    Private flReady As Boolean = False
    ''' <summary>
    ''' Set by any right press on the image and cleared only by Show full image; while it is set, a
    ''' selection drag no longer zooms.
    ''' </summary>
    Private flRightButtonPressed As Boolean = False
    Private maxTracePoly As New Shapes.Polyline
    Private maxValSldr As New Shapes.Rectangle
    Private maxValSldrPos As Integer
    Private minValSldr As New Shapes.Rectangle
    Private minValSldrPos As Integer
    ''' <summary>
    ''' Runs createLBICimg once after slider input, so the costly bitmap rebuild happens on a later
    ''' dispatcher pass and not inside each mouse event.
    ''' </summary>
    Private mouseUpTimer As New DispatcherTimer
    Private areaMarker As New Shapes.Rectangle
    ''' <summary>
    ''' Top of the area marker track (0 to 200). It sets the threshold in createLBICimg: 0 is near
    ''' maxScanVal and 200 is minScanVal.
    ''' </summary>
    Private areaMarkerPos As Integer = 100
    Private areaAboveThreshold As Single = 0
    Private distLine1 As New Shapes.Line
    Private distLine2 As New Shapes.Line
    Private distLine3 As New Shapes.Line
    Private distText As New TextBlock
    ''' <summary>
    ''' Canvas position of the brightest pixel found by the last createLBICimg; EQE calibration
    ''' searches along its row and column.
    ''' </summary>
    Private maxValuePoint As New Point(0, 0)
    ' EQE calibration variables
    Private EQEcalibRect(7) As Shapes.Rectangle
    ''' <summary>
    ''' Centres of the calibration squares in canvas coordinates, one per diode, recorded during
    ''' calibration.
    ''' </summary>
    Private eqeRectPt(7) As Point
    Private flShowEQE As Boolean = False
    ''' <summary>
    ''' Order matters here: the real-world origin and size must be set, and flReady raised, before
    ''' createLBICimg and the other builders run.
    ''' </summary>
    Private Sub wndSYVORIA_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' reset ImgType menuitem
        cnvsSYVORIA.Children.Add(img)
        If flEQEcalibrationIsDone Then mnuImageType.Visibility = Visibility.Visible
        ' Calculate coordinates of the image origin (mm)
        xRwZero = mirrorHeight * Math.Tan(teta1 * Math.PI / 180)
        widthRw = mirrorHeight * Math.Tan(teta2 * Math.PI / 180) - xRwZero

        yRwZero = mirrorHeight * Math.Tan(phi1 * Math.PI / 180)
        heightRw = mirrorHeight * Math.Tan(phi2 * Math.PI / 180) - yRwZero

        ' The selection starts as the full scan, so the first image shows everything.
        xRwZeroSel = xRwZero
        yRwZeroSel = yRwZero

        flReady = True
        createLBICimg()
        cnvsMaxTrace.Children.Add(maxTracePoly)
        createMaxTraceImg()
        createGradCnvs()
        createAreaCnvs()
        initMeasurementTools()
        ' A zero interval fires the Tick on the next dispatcher pass after Start.
        mouseUpTimer.Interval = New TimeSpan(0, 0, 0)
        AddHandler mouseUpTimer.Tick, AddressOf myMouseUpEvent
    End Sub
    Private Sub setWidthHeightAreaLabels()
        ' selWidth is in half-millimetre units, so dividing by 20 gives cm; for example 200
        ' becomes 10.00 cm. The area divides by 20 squared, which is 400.
        lblImgWidth.Content = "Image width: " + (selWidth / 20).ToString("f2") + " cm"
        lblImgHeight.Content = "Image height: " + (selHeight / 20).ToString("f2") + " cm"
        lblImgArea.Content = "Image area: " + (selWidth * selHeight / 400).ToString("f2") + " cm" + Chr(178)
    End Sub
    Private Sub createLBICimg()
        If Not flReady Then Return
        ' Distance overlays are in old canvas coordinates, which a rebuild at a new size or origin
        ' makes meaningless, so they are removed.
        If cnvsSYVORIA.Children.Contains(distLine1) Then cnvsSYVORIA.Children.Remove(distLine1)
        If cnvsSYVORIA.Children.Contains(distLine2) Then cnvsSYVORIA.Children.Remove(distLine2)
        If cnvsSYVORIA.Children.Contains(distLine3) Then cnvsSYVORIA.Children.Remove(distLine3)
        If cnvsSYVORIA.Children.Contains(distText) Then cnvsSYVORIA.Children.Remove(distText)

        ' The image and canvas are sized to the selection times scaleFactor, so one bitmap pixel
        ' is one canvas pixel at any zoom.
        img.Width = selWidth * scaleFactor
        img.Height = selHeight * scaleFactor
        cnvsSYVORIA.Width = selWidth * scaleFactor
        cnvsSYVORIA.Height = selHeight * scaleFactor

        Dim pf As PixelFormat = PixelFormats.Bgr32
        ' A bitmap needs at least one pixel a side; a small selection at a low scale rounds to 0.
        Dim pixelWidth As Integer = Math.Max(1, img.Width)
        Dim pixelHeight As Integer = Math.Max(1, img.Height)
        Dim stride = pixelWidth * 4
        ' Bgr32 stores each pixel as four bytes in blue, green, red, unused order, so the row
        ' stride is four times the width.
        Dim data(0 To stride * pixelHeight) As Byte

        ' Gray scale threshold
        Dim threshold As Short = minScanVal + (maxScanVal - (minScanVal + 1)) * (200 - areaMarkerPos) / 200
        ' Setup counter of screen points = max intensity
        Dim numPointsAboveThreshold As Integer = 0
        ' search for maximum intensity
        Dim maxScanValue As Short = Short.MinValue

        ' set pixel colors
        For y As Integer = 0 To pixelHeight - 1
            For x As Integer = 0 To pixelWidth - 1
                ' Each pixel samples the nearest scan point through the screen to millimetre to
                ' angle chain, so zooming only resamples and adds no detail.
                Dim scanValue As Short = dataValFrom(New Point(x, y))
                ' A strict comparison keeps the first pixel, in row-major order, when several
                ' share the maximum; starting from Short.MinValue makes sure the first sample
                ' always replaces it.
                If (scanValue > maxScanValue) Then
                    maxScanValue = scanValue
                    maxValuePoint = New Point(x, y)
                End If
                If (scanValue >= threshold) Then numPointsAboveThreshold += 1
                Dim index As Integer = y * stride + x * 4

                ' The +1 keeps the divisor above zero when the displayed min and max are equal.
                ' With min 100 and max 299 the range is 200, and a value of 150 gives gray 0.25,
                ' so colorIndex 64.
                Dim colorRange As Double = CInt(maxScanValToShow) - minScanValToShow + 1
                ' Values outside the displayed range give gray below 0 or above 1; setPixelColor
                ' clamps the index, which makes them saturate.
                Dim gray As Single = (CInt(scanValue) - minScanValToShow) / (colorRange)
                Dim colorIndex As Integer = 255 * gray
                If mnuEQEimage.IsChecked Then
                    ' In EQE mode the brightness is also weighted by the interpolated EQE of the
                    ' reading.
                    colorIndex = 255 * EQEfrom(scanValue) * gray
                End If
                Dim clr() As Integer = setPixelColor(colorIndex)
                data(index) = clr(0)
                data(index + 1) = clr(1)
                data(index + 2) = clr(2)
                data(index + 3) = clr(3)
            Next x
        Next y

        ' set area above threshold
        Dim area As Single = selHeight * selWidth
        ' The share of pixels at or above the threshold, times the selection area in
        ' half-millimetre units squared, divided by 400, gives cm²; for example 25% of a 200 by
        ' 200 selection is 25.00 cm².
        areaAboveThreshold = (area * numPointsAboveThreshold) / (pixelWidth * pixelHeight) / 400
        lblAreaAboveThreshold.Content = "Area above threshold: " + areaAboveThreshold.ToString("f2") + " cm" + Chr(178)

        bmpSource = BitmapSource.Create(pixelWidth, pixelHeight, 96, 96, pf, Nothing, data, stride)
        img.Source = bmpSource
        setWidthHeightAreaLabels()
    End Sub
    ''' <summary>
    ''' Maps a 0 to 255 index to Bgr32 bytes. Gray scale copies it to every channel. The blue/yellow
    ''' scale puts the inverse in blue and the index in green and red, so low values are blue and
    ''' high values yellow. If neither menu item is checked, all bytes stay 0 and the pixel is
    ''' black.
    ''' </summary>
    Private Function setPixelColor(cI As Integer) As Integer()
        Dim clr(0 To 3) As Integer
        If cI < 0 Then cI = 0
        If cI > 255 Then cI = 255
        If mnuColorGrayScale.IsChecked Then
            clr(0) = cI
            clr(1) = cI
            clr(2) = cI
            clr(3) = 255
        ElseIf mnuColorBY.IsChecked Then
            clr(0) = 255 - cI
            clr(1) = cI
            clr(2) = cI
            clr(3) = 255
        End If
        Return clr
    End Function
    Private Sub createMaxTraceImg()
        With maxTracePoly
            .Stroke = Brushes.Red
            .StrokeThickness = 1
            .Points.Clear()
            ' The loop includes the right edge, and the index formula maps the last column to the
            ' last sample; with width 400 and 201 points, x = 200 reads sample 100.
            For x As Integer = 0 To cnvsMaxTrace.ActualWidth
                ' Resamples the trace to one point per canvas pixel column. The y position is
                ' flipped so higher values plot higher. A flat scan (max = min) divides by 1.
                Dim index As Integer = x * (numPoints - 1) / (cnvsMaxTrace.ActualWidth)
                ' Draws only the maxTraceIndex row of the scan, scaled against the full minScanVal
                ' to maxScanVal range and not the displayed range.
                Dim y As Short = rawScanData(maxTraceIndex).ElementAt(index)
                Dim ypos As Integer = cnvsMaxTrace.ActualHeight * (1 - (CInt(y) - minScanVal) / Math.Max(1, CInt(maxScanVal) - minScanVal))
                .Points.Add(New Point(x, ypos))
            Next
        End With
    End Sub
    ''' <summary>
    ''' Rebuilds the colour bar from scratch, because colours and band edges depend on the colour
    ''' menu and the display range. The two slider rectangles are fields that are reused, so
    ''' calcMinMaxValues can read back where they were placed.
    ''' </summary>
    Private Sub createGradCnvs()
        cnvsGradient.Children.Clear()
        ' Canvas y of a value: 0 at maxScanVal, full height at minScanVal. The band above yMax is
        ' solid bright, below yMin solid dark, with the gradient in between. A flat scan divides
        ' by 1.
        Dim yMax As Integer = cnvsGradient.Height * (1 - (CInt(maxScanValToShow) - minScanVal) / Math.Max(1, CInt(maxScanVal) - minScanVal))
        Dim yMin As Integer = cnvsGradient.Height * (1 - (CInt(minScanValToShow) - minScanVal) / Math.Max(1, CInt(maxScanVal) - minScanVal))
        'Yellow/white part of the gradient
        Dim rYW As New Shapes.Rectangle
        With rYW
            .Height = yMax
            .Width = 10
            If mnuColorBY.IsChecked Then
                .Fill = Brushes.Yellow
            ElseIf mnuColorGrayScale.IsChecked Then
                .Fill = Brushes.White
            End If
        End With
        Canvas.SetLeft(rYW, 30)
        Canvas.SetTop(rYW, 0)
        cnvsGradient.Children.Add(rYW)
        'Blue/Black part of the gradient
        Dim rBB As New Shapes.Rectangle
        With rBB
            .Height = cnvsGradient.Height - yMin
            .Width = 10
            If mnuColorBY.IsChecked Then
                .Fill = Brushes.Blue
            ElseIf mnuColorGrayScale.IsChecked Then
                .Fill = Brushes.Black
            End If
        End With
        Canvas.SetLeft(rBB, 30)
        Canvas.SetTop(rBB, yMin)
        cnvsGradient.Children.Add(rBB)
        'intermediate gradient
        Dim rCG As New Shapes.Rectangle
        Dim LightGradientBrush As New LinearGradientBrush()
        LightGradientBrush.StartPoint = New Point(0, 0)
        LightGradientBrush.EndPoint = New Point(0, 1)
        Dim lightstop1 As New GradientStop()
        If mnuColorBY.IsChecked Then
            lightstop1.Color = Colors.Yellow
        ElseIf mnuColorGrayScale.IsChecked Then
            lightstop1.Color = Colors.White
        End If
        lightstop1.Offset = 0
        LightGradientBrush.GradientStops.Add(lightstop1)
        Dim lightstop2 As New GradientStop()
        If mnuColorBY.IsChecked Then
            lightstop2.Color = Colors.Blue
        ElseIf mnuColorGrayScale.IsChecked Then
            lightstop2.Color = Colors.Black
        End If
        lightstop2.Offset = 1
        LightGradientBrush.GradientStops.Add(lightstop2)
        ' Abs keeps the height positive if the displayed min ends up above the displayed max.
        rCG.Height = Math.Abs(yMin - yMax)
        rCG.Width = 10
        rCG.Fill = LightGradientBrush
        Canvas.SetLeft(rCG, 30)
        Canvas.SetTop(rCG, yMax)
        cnvsGradient.Children.Add(rCG)
        'vertical line
        Dim lVert As New Shapes.Line
        lVert.Stroke = Brushes.LightGray
        lVert.StrokeThickness = 3
        lVert.X1 = 13
        lVert.X2 = 13
        lVert.Y1 = 0
        lVert.Y2 = 200
        cnvsGradient.Children.Add(lVert)
        'max slider
        With maxValSldr
            .Height = 15
            .Width = 30
            .Fill = Brushes.LightGray
            .Stroke = Brushes.Gray
            .StrokeThickness = 1
        End With
        Canvas.SetLeft(maxValSldr, 0)
        ' The max slider hangs below yMax and the min slider sits above yMin (top at yMin - 15),
        ' so their facing edges mark the two limits that calcMinMaxValues reads back.
        Canvas.SetTop(maxValSldr, yMax)
        Dim tbMax As New TextBlock
        tbMax.Text = "max"
        tbMax.FontSize = 9
        tbMax.FontWeight = FontWeights.Bold
        tbMax.Foreground = Brushes.Black
        Canvas.SetLeft(tbMax, 3)
        Canvas.SetTop(tbMax, yMax)
        cnvsGradient.Children.Add(maxValSldr)
        cnvsGradient.Children.Add(tbMax)
        'min slider
        With minValSldr
            .Height = 15
            .Width = 30
            .Fill = Brushes.LightGray
            .Stroke = Brushes.Gray
            .StrokeThickness = 1
        End With
        Canvas.SetLeft(minValSldr, 0)
        Canvas.SetTop(minValSldr, yMin - 15)
        Dim tbMin As New TextBlock
        tbMin.Text = "min"
        tbMin.FontSize = 9
        tbMin.FontWeight = FontWeights.Bold
        tbMin.Foreground = Brushes.Black
        Canvas.SetLeft(tbMin, 3)
        Canvas.SetTop(tbMin, yMin - 15)
        cnvsGradient.Children.Add(minValSldr)
        cnvsGradient.Children.Add(tbMin)
    End Sub
    ''' <summary>
    ''' Rebuilds the threshold track and moves the marker and areaLine to areaMarkerPos. The
    ''' marker's top is 5 above the position, so the position falls inside the marker.
    ''' </summary>
    Private Sub createAreaCnvs()
        cnvsAreaMarker.Children.Clear()
        'vertical line
        Dim lVert As New Shapes.Line
        lVert.Stroke = Brushes.LightGray
        lVert.StrokeThickness = 3
        lVert.X1 = 14
        lVert.X2 = 14
        lVert.Y1 = 0
        lVert.Y2 = 200
        cnvsAreaMarker.Children.Add(lVert)
        'area slider
        With areaMarker
            .Height = 15
            .Width = 30
            .Fill = Brushes.LightGray
            .Stroke = Brushes.Gray
            .StrokeThickness = 1
        End With
        Canvas.SetLeft(areaMarker, 0)
        Canvas.SetTop(areaMarker, areaMarkerPos - 5)
        ' areaLine follows the same y as the marker, so it shows the threshold level elsewhere on
        ' screen.
        areaLine.Y1 = areaMarkerPos
        areaLine.Y2 = areaMarkerPos
        Dim tbArea As New TextBlock
        tbArea.Text = "area"
        tbArea.FontSize = 9
        tbArea.FontWeight = FontWeights.Bold
        tbArea.Foreground = Brushes.Black
        Canvas.SetLeft(tbArea, 3)
        Canvas.SetTop(tbArea, areaMarkerPos - 5)

        cnvsAreaMarker.Children.Add(areaMarker)
        cnvsAreaMarker.Children.Add(tbArea)
    End Sub
    Private Sub wndSYVORIA_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        cnvsSYVORIA.Children.Clear()
    End Sub
    Private Sub cmboScale_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmboScale.SelectionChanged
        ' Indices 0 to 5 map to 0.25, 0.5, 0.75, 1, 2 and 5; any other index leaves the current
        ' scale unchanged.
        If cmboScale.SelectedIndex = 0 Then scaleFactor = 0.25
        If cmboScale.SelectedIndex = 1 Then scaleFactor = 0.5
        If cmboScale.SelectedIndex = 2 Then scaleFactor = 0.75
        If cmboScale.SelectedIndex = 3 Then scaleFactor = 1
        If cmboScale.SelectedIndex = 4 Then scaleFactor = 2
        If cmboScale.SelectedIndex = 5 Then scaleFactor = 5
        ' Calibration squares were placed in canvas pixels at the old scale, so they are removed
        ' before the redraw; only indices 0 to 6 are ever filled.
        If EQEcalibRect(0) IsNot Nothing Then
            If cnvsSYVORIA.Children.Contains(EQEcalibRect(0)) Then
                For n As Integer = 0 To 6
                    cnvsSYVORIA.Children.Remove(EQEcalibRect(n))
                Next
            End If
        End If
        createLBICimg()
    End Sub
    ''' <summary>
    ''' Converts a canvas point to mm, then to angles with arctangent, then to indices by linear
    ''' position inside teta1..teta2 and phi1..phi2. Each index is clamped, so points off the scan
    ''' read the nearest edge sample. For example, a teta exactly midway gives index
    ''' (rawScanData.Count - 1) / 2.
    ''' </summary>
    Private Function dataValFrom(ScreenPoint As Point) As Integer
        Dim teta As Single = tetaFrom(xRwFrom(ScreenPoint.X))
        Dim indexTeta As Integer = (rawScanData.Count - 1) * (teta - teta1) / (teta2 - teta1)
        Dim phi As Single = phiFrom(yRwFrom(ScreenPoint.Y))
        Dim indexPhi As Integer = (numPoints - 1) * (phi - phi1) / (phi2 - phi1)
        If indexTeta < 0 Then indexTeta = 0
        If indexTeta > rawScanData.Count - 1 Then indexTeta = rawScanData.Count - 1
        If indexPhi < 0 Then indexPhi = 0
        If indexPhi > numPoints - 1 Then indexPhi = numPoints - 1
        Return rawScanData.Item(indexTeta).ElementAt(indexPhi)
    End Function
    Private Function xRwFrom(xScreen As Integer) As Single
        ' Canvas pixels divided by scaleFactor give scale-1 pixels, and halving gives mm from the
        ' selection origin; at scale 2, x = 40 is 10 mm past xRwZeroSel.
        Return (xScreen / scaleFactor / 2 + xRwZeroSel)
    End Function
    Private Function yRwFrom(yScreen As Integer) As Single
        ' Canvas y grows downward and real y grows upward, so the distance is taken from the
        ' bottom of the image; the bottom row maps to yRwZeroSel.
        Return (img.Height - yScreen) / scaleFactor / 2 + yRwZeroSel
    End Function
    Private Function tetaFrom(xRW As Single) As Single
        ' Inverse of the tangent projection in Loaded: the angle in degrees whose tangent at
        ' mirrorHeight reaches xRW.
        Return (Math.Atan(xRW / mirrorHeight)) * 180 / Math.PI
    End Function
    Private Function phiFrom(yRw As Single) As Single
        Return (Math.Atan(yRw / mirrorHeight)) * 180 / Math.PI
    End Function
    Private Sub initMeasurementTools()
        With selRect
            .Stroke = Brushes.Red
            .StrokeThickness = 1
        End With

        With distLine1
            .Stroke = Brushes.Red
            .StrokeThickness = 1
        End With

        With distLine2
            .Stroke = Brushes.Red
            .StrokeThickness = 1
        End With

        With distLine3
            .Stroke = Brushes.Red
            .StrokeThickness = 1
        End With

        With distText
            .Foreground = Brushes.Red
            .FontSize = 10
            .Background = Brushes.Wheat
        End With
    End Sub
    Private Sub cnvsSYVORIA_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cnvsSYVORIA.MouseDown
        ' A new press clears the previous measurement and any calibration squares still shown.
        If cnvsSYVORIA.Children.Contains(distLine1) Then cnvsSYVORIA.Children.Remove(distLine1)
        If cnvsSYVORIA.Children.Contains(distLine2) Then cnvsSYVORIA.Children.Remove(distLine2)
        If cnvsSYVORIA.Children.Contains(distLine3) Then cnvsSYVORIA.Children.Remove(distLine3)
        If cnvsSYVORIA.Children.Contains(distText) Then cnvsSYVORIA.Children.Remove(distText)
        If EQEcalibRect(0) IsNot Nothing Then
            If cnvsSYVORIA.Children.Contains(EQEcalibRect(0)) Then
                For n As Integer = 0 To 6
                    cnvsSYVORIA.Children.Remove(EQEcalibRect(n))
                Next
            End If
        End If
        m1 = Mouse.GetPosition(cnvsSYVORIA)
        ' Only a drag after this press gives the selection a size.
        w = 0
        h = 0
        ' With both selection and area tools checked, both blocks below run, so the rectangle is
        ' placed twice at the same point.
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            If mnuSelectionTool.IsChecked Or mnuMeasureAreaTool.IsChecked Then
                If Not cnvsSYVORIA.Children.Contains(selRect) Then cnvsSYVORIA.Children.Add(selRect)
                Canvas.SetLeft(selRect, m1.X)
                Canvas.SetTop(selRect, m1.Y)
            End If
            If mnuMeasureDist.IsChecked Then
                If Not cnvsSYVORIA.Children.Contains(distLine1) Then cnvsSYVORIA.Children.Add(distLine1)
                If Not cnvsSYVORIA.Children.Contains(distLine2) Then cnvsSYVORIA.Children.Add(distLine2)
                If Not cnvsSYVORIA.Children.Contains(distLine3) Then cnvsSYVORIA.Children.Add(distLine3)
                If Not cnvsSYVORIA.Children.Contains(distText) Then cnvsSYVORIA.Children.Add(distText)
                With distLine1
                    .X1 = m1.X
                    .Y1 = m1.Y
                End With
            End If
            If mnuMeasureAreaTool.IsChecked Then
                If Not cnvsSYVORIA.Children.Contains(selRect) Then cnvsSYVORIA.Children.Add(selRect)
                If Not cnvsSYVORIA.Children.Contains(distText) Then cnvsSYVORIA.Children.Add(distText)
                Canvas.SetLeft(selRect, m1.X)
                Canvas.SetTop(selRect, m1.Y)
            End If
        ElseIf Mouse.RightButton = MouseButtonState.Pressed Then
            flRightButtonPressed = True
        End If
    End Sub
    Private Sub cnvsSYVORIA_MouseMove(sender As Object, e As MouseEventArgs) Handles cnvsSYVORIA.MouseMove

        If Mouse.LeftButton = MouseButtonState.Pressed Then
            m2 = Mouse.GetPosition(cnvsSYVORIA)
            ' Using min and max of the two corners makes the rectangle correct whichever way the
            ' drag goes.
            x = Math.Min(m2.X, m1.X)
            y = Math.Min(m2.Y, m1.Y)
            w = Math.Max(m2.X, m1.X) - x
            h = Math.Max(m2.Y, m1.Y) - y
            If mnuSelectionTool.IsChecked Then
                selRect.Width = w
                selRect.Height = h
                Canvas.SetLeft(selRect, x)
                Canvas.SetTop(selRect, y)
            ElseIf mnuMeasureDist.IsChecked Then
                ' Var. Y is constant
                If Math.Abs(m2.X - m1.X) > Math.Abs(m2.Y - m1.Y) Then
                    With distLine1
                        .X2 = m2.X
                        .Y1 = m1.Y
                        .Y2 = m1.Y
                    End With
                    With distLine2
                        .X1 = m1.X
                        .X2 = m1.X
                        .Y1 = m1.Y - 3
                        .Y2 = m1.Y + 3
                    End With
                    With distLine3
                        .X1 = m2.X
                        .X2 = m2.X
                        .Y1 = m1.Y - 3
                        .Y2 = m1.Y + 3
                    End With
                    distText.Text = (Math.Abs(m2.X - m1.X) / scaleFactor / 2).ToString("f1") + " mm"
                    Canvas.SetLeft(distText, m1.X + 10)
                    Canvas.SetTop(distText, m1.Y - 15)
                Else
                    ' Var. X is constant
                    With distLine1
                        .X2 = m1.X
                        .Y1 = m1.Y
                        .Y2 = m2.Y
                    End With
                    With distLine2
                        .X1 = m1.X - 3
                        .X2 = m1.X + 3
                        .Y1 = m1.Y
                        .Y2 = m1.Y
                    End With
                    With distLine3
                        .X1 = m1.X - 3
                        .X2 = m1.X + 3
                        .Y1 = m2.Y
                        .Y2 = m2.Y
                    End With
                    distText.Text = (Math.Abs(m2.Y - m1.Y) / scaleFactor / 2).ToString("f1") + " mm"
                    Canvas.SetLeft(distText, m1.X + 5)
                    Canvas.SetTop(distText, m1.Y + 10)
                End If
            ElseIf mnuMeasureAreaTool.IsChecked Then
                selRect.Width = w
                selRect.Height = h
                Canvas.SetLeft(selRect, x)
                Canvas.SetTop(selRect, y)
                ' Each axis is converted by /scaleFactor/2, so the product is divided by
                ' scaleFactor squared times 4; a 40 by 20 pixel box at scale 1 reads 800 / 4 =
                ' 200.0 mm².
                distText.Text = (Math.Abs(m2.X - m1.X) * Math.Abs(m2.Y - m1.Y) / (scaleFactor ^ 2) / 4).ToString("f1") + " mm" + Chr(178)
                Canvas.SetLeft(distText, x + 10)
                Canvas.SetTop(distText, y + 10)
            End If
        End If
    End Sub
    Private Sub cnvsSYVORIA_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles cnvsSYVORIA.MouseUp
        If mnuSelectionTool.IsChecked Then
            If cnvsSYVORIA.Children.Contains(selRect) Then cnvsSYVORIA.Children.Remove(selRect)
            ' A click without a drag gives zero size and leaves the selection and view unchanged.
            If Not flRightButtonPressed And w > 0 And h > 0 Then
                ' The new origin must be read before createLBICimg changes img.Height, because
                ' yRwFrom depends on it. The bottom edge, the larger y, is used because real y
                ' increases upward.
                xRwZeroSel = xRwFrom(x)
                yRwZeroSel = yRwFrom(Math.Max(m2.Y, m1.Y))
                ' Converts back to scale-1 units; a 200 pixel wide drag at scale 2 becomes
                ' selWidth 100, and the label reads 5.00 cm.
                selWidth = w / scaleFactor
                selHeight = h / scaleFactor
                createLBICimg()
            End If
        ElseIf mnuMeasureDist.IsChecked Then

        ElseIf mnuMeasureAreaTool.IsChecked Then

        End If
    End Sub
    Private Sub mnuShowFullImg_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowFullImg.Click
        ' Restores the full-scan origin and size and clears the right-button flag, so selection
        ' zoom works again.
        xRwZeroSel = xRwZero
        yRwZeroSel = yRwZero
        selWidth = scanWidth
        selHeight = scanHeight
        createLBICimg()
        flRightButtonPressed = False
    End Sub
    Private Sub cnvsGradient_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cnvsGradient.MouseDown
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            ' A press moves the nearer slider at once and schedules one image rebuild.
            calcMinMaxValues(e.GetPosition(cnvsGradient))
            mouseUpTimer.Start()
        End If
    End Sub
    Private Sub cnvsGradient_MouseMove(sender As Object, e As MouseEventArgs) Handles cnvsGradient.MouseMove
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            ' Stopping before restarting keeps at most one pending rebuild while the slider is
            ' dragged.
            mouseUpTimer.Stop()
            calcMinMaxValues(e.GetPosition(cnvsGradient))
            mouseUpTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Moves whichever slider edge is nearer to the pointer, inverting the mapping in
    ''' createGradCnvs; at height 200 with range 0 to 1000, y = 50 gives 750. The max cannot drop
    ''' below the min edge and the min cannot rise above the max edge. createGradCnvs then re-places
    ''' both sliders from the new values.
    ''' </summary>
    Private Sub calcMinMaxValues(p As Point)
        Dim yMax As Single = Canvas.GetTop(maxValSldr)
        Dim yMin As Single = Canvas.GetTop(minValSldr) + 15
        If Math.Abs(p.Y - yMax) < Math.Abs(p.Y - yMin) Then
            If p.Y < yMin Then
                Canvas.SetTop(maxValSldr, p.Y)
                maxScanValToShow = (1 - p.Y / cnvsGradient.Height) * (CInt(maxScanVal) - minScanVal) + minScanVal
            End If
        ElseIf p.Y > yMax Then
            Canvas.SetTop(minValSldr, p.Y)
            minScanValToShow = (1 - p.Y / cnvsGradient.Height) * (CInt(maxScanVal) - minScanVal) + minScanVal
        End If
        createGradCnvs()
    End Sub
    ''' <summary>
    ''' Stops the timer so each Start causes a single rebuild.
    ''' </summary>
    Private Sub myMouseUpEvent()
        createLBICimg()
        mouseUpTimer.Stop()
    End Sub
    Private Sub cnvsAreaMarker_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles cnvsAreaMarker.MouseDown
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            Dim pp As Point = e.GetPosition(cnvsAreaMarker)
            ' The position is taken as it is; createLBICimg reads it on the next timer tick to set
            ' the threshold.
            areaMarkerPos = pp.Y
            createAreaCnvs()
            mouseUpTimer.Start()
        End If
    End Sub
    Private Sub cnvsAreaMarker_MouseMove(sender As Object, e As MouseEventArgs) Handles cnvsAreaMarker.MouseMove
        If Mouse.LeftButton = MouseButtonState.Pressed Then
            Dim pp As Point = e.GetPosition(cnvsAreaMarker)
            areaMarkerPos = pp.Y
            createAreaCnvs()
            mouseUpTimer.Start()
        End If
    End Sub
    ''' <summary>
    ''' Makes the three tool items act like radio buttons: clear overlays, uncheck all, then check
    ''' the one that was clicked.
    ''' </summary>
    Private Sub mnuCursorTools_Click(sender As Object, e As RoutedEventArgs) Handles mnuSelectionTool.Click, mnuMeasureAreaTool.Click, mnuMeasureDist.Click
        If cnvsSYVORIA.Children.Contains(selRect) Then cnvsSYVORIA.Children.Remove(selRect)
        If cnvsSYVORIA.Children.Contains(distLine1) Then cnvsSYVORIA.Children.Remove(distLine1)
        If cnvsSYVORIA.Children.Contains(distLine2) Then cnvsSYVORIA.Children.Remove(distLine2)
        If cnvsSYVORIA.Children.Contains(distLine3) Then cnvsSYVORIA.Children.Remove(distLine3)
        If cnvsSYVORIA.Children.Contains(distText) Then cnvsSYVORIA.Children.Remove(distText)
        mnuMeasureAreaTool.IsChecked = False
        mnuMeasureDist.IsChecked = False
        mnuSelectionTool.IsChecked = False
        CType(sender, MenuItem).IsChecked = True
    End Sub
    Private Sub mnuClose_Click(sender As Object, e As RoutedEventArgs) Handles mnuClose.Click
        Me.Close()
    End Sub
    Private Sub mnuSaveImageToClipBoard_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveImageToClipBoard.Click
        ' Measure and Arrange at the canvas's own size lay it out fully before rendering, so the
        ' bitmap holds the whole image at one pixel per canvas unit.
        Dim savedTransform As Transform = cnvsSYVORIA.LayoutTransform ' Save parent's transform
        Dim s As New Size(cnvsSYVORIA.Width, cnvsSYVORIA.Height)
        cnvsSYVORIA.Measure(s) ' Measure against the size of the control as it appears on screen
        ' Arrange against the desired size
        cnvsSYVORIA.Arrange(New Rect(s))
        Dim rtb As New RenderTargetBitmap(CType(s.Width, Integer), CType(s.Height, Integer), 96, 96, PixelFormats.Pbgra32)
        rtb.Render(cnvsSYVORIA)
        'Restore the parent transform so it appears normal
        cnvsSYVORIA.LayoutTransform = savedTransform
        Clipboard.SetImage(rtb)
        ' Nudging the window width makes the window lay out again after the manual Arrange.
        Me.Width += 1
        Me.Width -= 1
    End Sub
    Private Sub setupEQEcalibrationRectangles()
        ' Seven fresh squares, 10 pixels at scale 1, which is 5 mm, scaled with the view so they
        ' cover the same area at any zoom.
        Dim diameter As Integer = 10 * scaleFactor
        For n As Integer = 0 To 6
            EQEcalibRect(n) = New Shapes.Rectangle
            With EQEcalibRect(n)
                .Width = diameter
                .Height = diameter
                .Stroke = Brushes.Red
                .StrokeThickness = 1
            End With
        Next
    End Sub
    Private Sub mnuStartEQEcalibration_Click(sender As Object, e As RoutedEventArgs) Handles mnuStartEQEcalibration.Click
        ' initialize arrays
        setupEQEcalibrationRectangles()
        ' search max value
        Dim maxValue As Short = rawScanData(maxTraceIndex).Max
        ' search rectangle area in which the max value > 0.9*maxValue
        Dim xmin, xmax, ymin, ymax As Integer
        ' Walks the row through the brightest pixel. A rise through 90% of the peak sets xmin and
        ' a fall sets xmax; if there are several crossings, the last one wins. The column walk
        ' below does the same for y.
        For x As Integer = 1 To cnvsSYVORIA.Width - 2
            Dim val1 As Short = dataValFrom(New Point(x, maxValuePoint.Y))
            Dim val2 As Short = dataValFrom(New Point(x + 1, maxValuePoint.Y))
            If val1 <= 0.9 * maxValue And val2 >= 0.9 * maxValue Then xmin = x + 1
            If val1 >= 0.9 * maxValue And val2 <= 0.9 * maxValue Then xmax = x - 1
        Next
        For y As Integer = 1 To cnvsSYVORIA.Height - 2
            Dim val1 As Short = dataValFrom(New Point(maxValuePoint.X, y))
            Dim val2 As Short = dataValFrom(New Point(maxValuePoint.X, y + 1))
            If val1 <= 0.9 * maxValue And val2 >= 0.9 * maxValue Then ymin = y + 1
            If val1 >= 0.9 * maxValue And val2 <= 0.9 * maxValue Then ymax = y - 1
        Next
        'findout rectangle center
        Dim diameter As Integer = 10 * scaleFactor
        ' The centre of the bright region is the middle of the two crossings; for example, xmin 40
        ' and xmax 100 give 70.
        Dim xCenter As Integer = xmin + (xmax - xmin) / 2
        Dim yCenter As Integer = ymin + (ymax - ymin) / 2
        ' setup calibration rectangles
        Dim flOutOfRange As Boolean = False
        ' The new means stay here until the user confirms them, so a refused calibration keeps
        ' the last accepted one.
        Dim newDiodeValue(6) As Single
        For d As Integer = 0 To 6
            Dim val As Short
            If flLaser1ON Then
                ' The expected reading for diode d is its reference EQE relative to diode 0, times
                ' the peak; a diode with half of diode 0's EQE expects half the peak.
                val = EQEref_410(d) * maxValue / EQEref_410(0)
            ElseIf flLaser2ON Then
                val = EQEref_635(d) * maxValue / EQEref_635(0)
            End If
            Dim ct As Integer = 0
            Dim xTgt As Integer
            Dim yTgt As Integer
            ' Diode 0 sits at the centre. Diodes 1 to 6 sit on a circle of 20 pixels at scale 1
            ' (10 mm), at 60 degree steps; d = 1 gives angle -π/2, straight up on screen, and each
            ' next diode turns 60 degrees clockwise on screen.
            If d = 0 Then
                xTgt = xCenter - diameter / 2
                yTgt = yCenter - diameter / 2
            Else
                xTgt = xCenter - diameter / 2 + 20 * scaleFactor * Math.Cos(d * Math.PI / 3 - Math.PI / 2 - Math.PI / 3)
                yTgt = yCenter - diameter / 2 + 20 * scaleFactor * Math.Sin(d * Math.PI / 3 - Math.PI / 2 - Math.PI / 3)
            End If
            ' The inclusive bounds scan a (diameter + 1) square. Only pixels at or above 90% of
            ' the expected level go into the mean, which leaves out dark edges around each spot.
            For x As Integer = xTgt To xTgt + diameter
                For y As Integer = yTgt To yTgt + diameter
                    If dataValFrom(New Point(x, y)) >= 0.9 * val Then
                        ct += 1
                        newDiodeValue(d) += dataValFrom(New Point(x, y))
                    End If
                Next
            Next
            newDiodeValue(d) /= ct
            eqeRectPt(d) = New Point(xTgt + diameter / 2, yTgt + diameter / 2)
            ' A negative mean reading, or no pixel counted (a 0/0 mean), rejects the whole
            ' calibration.
            If ct = 0 Or newDiodeValue(d) < 0 Then flOutOfRange = True
            Canvas.SetLeft(EQEcalibRect(d), xTgt)
            Canvas.SetTop(EQEcalibRect(d), yTgt)
            cnvsSYVORIA.Children.Add(EQEcalibRect(d))
        Next
        ' show calibration rectangles position
        If flOutOfRange Then
            MessageBox.Show("One or more diode responses where out of range" + vbCrLf + "Remember to set the basis level to zero", "Error")
            For d As Integer = 0 To 6
                cnvsSYVORIA.Children.Remove(EQEcalibRect(d))
            Next
        Else
            Dim r As MessageBoxResult = MessageBox.Show("Check that the images of the reference" + vbCrLf + "diodes are correctly positioned", "EQE Calibration", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If r = MessageBoxResult.Yes Then
                ' Only after confirmation does the new set replace diodeValue and switch the view
                ' to EQE, so a No answer keeps the previous calibration active.
                diodeValue = newDiodeValue
                flEQEcalibrationIsDone = True
                mnuImageType.Visibility = Visibility.Visible
                mnuLBICimage.IsChecked = False
                mnuEQEimage.IsChecked = True
                mnuShowEQErefFunc.IsEnabled = True
                createLBICimg()
                createMaxTraceImg()
            End If
            For d As Integer = 0 To 6
                cnvsSYVORIA.Children.Remove(EQEcalibRect(d))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Piecewise linear interpolation between consecutive diode readings, which the branches assume
    ''' fall from diode 0 to diode 6, and their reference EQEs. Readings above diode 0 extend the 0
    ''' to 1 segment and readings below diode 6 extend the 5 to 6 segment. For example, readings 800
    ''' and 600 with EQE 0.8 and 0.6 give 0.7 for a reading of 700.
    ''' </summary>
    Private Function EQEfrom(dataValue As Short) As Single
        Dim val As Single = 0
        ' Laser 1 uses the 410 table and every other case uses the 635 table; if no branch
        ' applies, the result is 0.
        If flLaser1ON Then
            If dataValue > diodeValue(0) Then
                val = EQEref_410(1) + (EQEref_410(0) - EQEref_410(1)) * (dataValue - diodeValue(1)) / (diodeValue(0) - diodeValue(1))
            ElseIf dataValue <= diodeValue(0) And dataValue > diodeValue(1) Then
                val = EQEref_410(1) + (EQEref_410(0) - EQEref_410(1)) * (dataValue - diodeValue(1)) / (diodeValue(0) - diodeValue(1))
            ElseIf dataValue <= diodeValue(1) And dataValue > diodeValue(2) Then
                val = EQEref_410(2) + (EQEref_410(1) - EQEref_410(2)) * (dataValue - diodeValue(2)) / (diodeValue(1) - diodeValue(2))
            ElseIf dataValue <= diodeValue(2) And dataValue > diodeValue(3) Then
                val = EQEref_410(3) + (EQEref_410(2) - EQEref_410(3)) * (dataValue - diodeValue(3)) / (diodeValue(2) - diodeValue(3))
            ElseIf dataValue <= diodeValue(3) And dataValue > diodeValue(4) Then
                val = EQEref_410(4) + (EQEref_410(3) - EQEref_410(4)) * (dataValue - diodeValue(4)) / (diodeValue(3) - diodeValue(4))
            ElseIf dataValue <= diodeValue(4) And dataValue > diodeValue(5) Then
                val = EQEref_410(5) + (EQEref_410(4) - EQEref_410(5)) * (dataValue - diodeValue(5)) / (diodeValue(4) - diodeValue(5))
            ElseIf dataValue <= diodeValue(5) And dataValue > diodeValue(6) Then
                val = EQEref_410(6) + (EQEref_410(5) - EQEref_410(6)) * (dataValue - diodeValue(6)) / (diodeValue(5) - diodeValue(6))
            ElseIf dataValue <= diodeValue(6) Then
                val = EQEref_410(6) + (EQEref_410(5) - EQEref_410(6)) * (dataValue - diodeValue(6)) / (diodeValue(5) - diodeValue(6))
            End If
        Else
            If dataValue > diodeValue(0) Then
                val = EQEref_635(1) + (EQEref_635(0) - EQEref_635(1)) * (dataValue - diodeValue(1)) / (diodeValue(0) - diodeValue(1))
            ElseIf dataValue <= diodeValue(0) And dataValue > diodeValue(1) Then
                val = EQEref_635(1) + (EQEref_635(0) - EQEref_635(1)) * (dataValue - diodeValue(1)) / (diodeValue(0) - diodeValue(1))
            ElseIf dataValue <= diodeValue(1) And dataValue > diodeValue(2) Then
                val = EQEref_635(2) + (EQEref_635(1) - EQEref_635(2)) * (dataValue - diodeValue(2)) / (diodeValue(1) - diodeValue(2))
            ElseIf dataValue <= diodeValue(2) And dataValue > diodeValue(3) Then
                val = EQEref_635(3) + (EQEref_635(2) - EQEref_635(3)) * (dataValue - diodeValue(3)) / (diodeValue(2) - diodeValue(3))
            ElseIf dataValue <= diodeValue(3) And dataValue > diodeValue(4) Then
                val = EQEref_635(4) + (EQEref_635(3) - EQEref_635(4)) * (dataValue - diodeValue(4)) / (diodeValue(3) - diodeValue(4))
            ElseIf dataValue <= diodeValue(4) And dataValue > diodeValue(5) Then
                val = EQEref_635(5) + (EQEref_635(4) - EQEref_635(5)) * (dataValue - diodeValue(5)) / (diodeValue(4) - diodeValue(5))
            ElseIf dataValue <= diodeValue(5) And dataValue > diodeValue(6) Then
                val = EQEref_635(6) + (EQEref_635(5) - EQEref_635(6)) * (dataValue - diodeValue(6)) / (diodeValue(5) - diodeValue(6))
            ElseIf dataValue <= diodeValue(6) Then
                val = EQEref_635(6) + (EQEref_635(5) - EQEref_635(6)) * (dataValue - diodeValue(6)) / (diodeValue(5) - diodeValue(6))
            End If
        End If
        Return val
    End Function
    Private Sub mnuSYVORIA_or_EQE_image_Click(sender As Object, e As RoutedEventArgs) Handles mnuLBICimage.Click, mnuEQEimage.Click
        ' Acts like a radio pair; the redraw applies or drops the EQE weighting in createLBICimg.
        If sender Is mnuLBICimage Then
            mnuLBICimage.IsChecked = True
            mnuEQEimage.IsChecked = False
        Else
            mnuLBICimage.IsChecked = False
            mnuEQEimage.IsChecked = True
        End If
        createLBICimg()
    End Sub
    Private Sub mnuShowEQErefFunc_Click(sender As Object, e As RoutedEventArgs) Handles mnuShowEQErefFunc.Click
        Dim dialog As New wndEQEcalibration
        dialog.Show()
    End Sub
    Private Sub btnPCEcalculator_Click(sender As Object, e As RoutedEventArgs) Handles btnPCEcalculator.Click
        Dim dialog As New wndPCEcalc
        ' Passes the above-threshold area from the last rebuild and the whole selection area, both
        ' in cm².
        dialog.setArea(areaAboveThreshold, (selWidth * selHeight) / 400)
        dialog.Show()
    End Sub
    Private Sub mnuColorScales_Click(sender As Object, e As RoutedEventArgs) Handles mnuColorBY.Click, mnuColorGrayScale.Click
        If sender Is mnuColorBY Then
            mnuColorBY.IsChecked = True
            mnuColorGrayScale.IsChecked = False
        ElseIf sender Is mnuColorGrayScale Then
            mnuColorBY.IsChecked = False
            mnuColorGrayScale.IsChecked = True
        End If
        ' Both redraws are needed because the colour choice affects both the bitmap pixels and the
        ' gradient bar fills.
        createLBICimg()
        createGradCnvs()
    End Sub
End Class

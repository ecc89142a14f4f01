' Simulates a scan with a synthetic pattern in place of a real device. Lines step teta and points
' step phi, and each angle becomes a position via mirrorHeight times its tangent. demoValue
' returns a sample chosen by DemoDevice, then scaled by laser, level, range and gain settings and
' clamped to Int16. Lines go to the shared rawScanData and min/max fields, and only while
' flScanning stays True.
Imports System.Math

Module mdlDemoData

    ''' <summary>
    ''' Always returns True, even if the scan was cut short.
    ''' </summary>
    Public Function CreateDemoData(ByVal numLines As Integer) As Boolean
        createDemoDevice(numLines)
        Return True
    End Function

    Private Sub createDemoDevice(ByVal numLines As Integer)
        rawScanData.Clear()
        Randomize()
        ' These seeds let the first sample replace both; if no lines are made, they are copied to
        ' the show range unchanged.
        minScanVal = Short.MaxValue
        maxScanVal = Short.MinValue

        Dim sTime As New Stopwatch
        sTime.Start()
        For i = 0 To numLines - 1
            ' Must be True on entry; clearing it elsewhere stops the scan after the current line.
            If flScanning = False Then Exit For
            Dim teta As Single = teta1 + (teta2 - teta1) * i / numLines
            Dim x As Single = mirrorHeight * Tan(teta * Math.PI / 180)
            Dim line As Short() = New Short(CInt(numPoints - 1)) {}

            For j As Integer = 0 To CInt(numPoints - 1)
                Dim phi As Double = phi1 + (phi2 - phi1) * j / numPoints
                Dim y As Double = mirrorHeight * Tan(phi * Math.PI / 180)
                Dim tmp As Short = demoValue(x, y)
                line(j) = tmp
                If tmp > maxScanVal Then
                    maxScanVal = tmp
                    maxTraceIndex = i
                End If

                If tmp < minScanVal Then minScanVal = tmp
            Next j

            rawScanData.Add(line)

            'make the program more realistic and consistent with
            'acquiring time of a real device. 
            Do Until sTime.ElapsedMilliseconds >= scanTimeMilliSec * rawScanData.Count / numLines
            Loop
        Next

        minScanValToShow = minScanVal
        maxScanValToShow = maxScanVal

    End Sub

    Private Function demoValue(x As Single, y As Single) As Short
        Dim ret As Single
        If DemoDevice = eDemoDevice.Demo8Stripe Then
            ' Stripes repeat every 10 units of x inside the 80 by 80 square; where (x + 40) Mod 10
            ' is 9.5 or more, the background stays.
            ret = -10000.0F + Rnd() * 2000.0F
            If (x >= -40.0F And x <= 40.0F And y >= -40.0F And y <= 40.0F) Then
                If (x + 40) Mod 10 < 9.5 Then
                    ret = 18000 + Rnd() * 2000.0F
                    If (x >= -30.0F And x <= -20.0F) Then ret -= 5000
                    If (x + 40.0F) Mod 10 <= 1 Then
                        Dim a = (x + 40.0F) Mod 10
                        ' Edges ramp over one unit: this factor rises from 0 to 1 (0.5 at a =
                        ' 0.5), and the one below falls from 1 to 0.
                        ret = ret * (0.5 * Math.Sin(a * Math.PI - 0.5 * Math.PI) + 0.5)
                    ElseIf (x + 40) Mod 10 > 8.5 Then
                        Dim a As Single = (x + 40.0F) Mod 10 - 8.5
                        ret = ret * (0.5 * Math.Sin(a * Math.PI + 0.5 * Math.PI) + 0.5)
                    End If

                    If (x + 40) Mod 10 < 8 Then
                        Dim ang = (x - 40.0F) Mod 10
                        ' The 40th power leaves narrow dips of up to 10000, repeating along y
                        ' every π units.
                        ret = ret + (-10000.0F) * Math.Pow(Math.Abs(Math.Sin(0.2 * ang + 1.0F * y)), 40)
                    End If

                End If

            End If

        ElseIf DemoDevice = eDemoDevice.DemoEQE Then
            ' Seven 3 by 3 cells, one at the centre and six 10 units out. Each level is 32000
            ' times the matching EQEref_410 entry (laser 1) or EQEref_635 entry (laser 2 alone),
            ' e.g. 0.42 × 32000 = 13440.
            ret = 0 + Rnd() * 10.0F
            If (x >= -1.5 And x <= 1.5 And y >= -1.5 And y <= 1.5) Then
                If flLaser1ON Then
                    ret = 13440 + Rnd() * 10.0F
                ElseIf flLaser2ON Then
                    ret = 22496 + Rnd() * 10.0F
                End If
            End If

            If (x >= -1.5 And x <= +1.5 And y >= 8.5 And y <= 11.5) Then
                If flLaser1ON Then
                    ret = 10752 + Rnd() * 10.0F
                ElseIf flLaser2ON Then
                    ret = 17984 + Rnd() * 10.0F
                End If
            End If

            If (x >= 7.16 And x <= 10.16 And y >= 3.5 And y <= 6.5) Then
                If flLaser1ON Then
                    ret = 6720 + Rnd() * 10.0F
                ElseIf flLaser2ON Then
                    ret = 11264 + Rnd() * 10.0F
                End If
            End If

            If (x >= 7.16 And x <= 10.16 And y >= -6.5 And y <= -3.5) Then
                If flLaser1ON Then
                    ret = 3360 + Rnd() * 10.0F
                ElseIf flLaser2ON Then
                    ret = 5632 + Rnd() * 10.0F
                End If
            End If

            If (x >= -1.5 And x <= 1.5 And y >= -11.5 And y <= -8.5) Then
                If flLaser1ON Then
                    ret = 1344 + Rnd() * 10.0F
                ElseIf flLaser2ON Then
                    ret = 2240 + Rnd() * 10.0F
                End If
            End If

            If (x >= -10.16 And x <= -7.16 And y >= -6.5 And y <= -3.5) Then
                If flLaser1ON Then
                    ret = 672 + Rnd() * 10.0F
                ElseIf flLaser2ON Then
                    ret = 1440 + Rnd() * 10.0F
                End If
            End If

            If (x >= -10.16 And x <= -7.16 And y >= 3.5 And y <= 6.5) Then
                If flLaser1ON Then
                    ret = 128 + Rnd() * 10.0F
                ElseIf flLaser2ON Then
                    ret = 224 + Rnd() * 10.0F
                End If
            End If

        ElseIf DemoDevice = eDemoDevice.DemoSingleCell Then
            ' The inner 20 by 20 square replaces the cosine bump with 18000 to 19200, except for a
            ' radius-1 disc at (5, 5).
            ret = -10000.0F + Rnd() * 200.0F
            'at the moment just cos(x)*cos(y)
            If x >= -20.0F And x <= 20.0F And y >= -20.0F And y <= 20.0F Then
                ret += 5000.0F * Cos(Math.PI * x / 40.0F) * Cos(Math.PI * y / 40.0F)
                If (x >= -10.0F And x <= 10.0F And y >= -10.0F And y <= 10.0F) Then
                    If CSng(Math.Sqrt((x - 5.0F) ^ 2 + (y - 5.0F) ^ 2)) <= 1.0F Then
                        ret = Rnd() * 500.0F
                    Else
                        ret = 18000 + Rnd() * 1200.0F
                    End If
                End If
            End If

        End If

        '---- check laser power of EQE 
        If flLaser1ON And Not flLaser2ON Then
            ' Sliders act as percentages that add when both lasers are on: 100 and 50 give a
            ' factor of 1.5.
            ret *= sldrLaser1 / 100.0F
        ElseIf Not flLaser1ON And flLaser2ON Then
            ret *= sldrLaser2 / 100.0F
        ElseIf flLaser1ON And flLaser2ON Then
            ret *= (sldrLaser1 + sldrLaser2) / 100.0F
        ElseIf Not flLaser1ON And Not flLaser2ON Then
            ret = 0
        End If

        'shift minimum value by LevelFactor
        ret += Int16.MaxValue * (levelFactor - 50.0F) / 50.0F

        'since gain factor and pre-amplifier in EQE are applied after
        'conversion of analogue to digital signal the max value should be
        'divided by current voltage
        ret /= voltageMax(VoltageLevelIndex)

        'gain factor is amplification factor. 
        ret *= gainFactor

        ' Level 50 adds no offset, so 19000 at range index 3 (2 V) and gain 1 becomes 9500.
        ' Clamping keeps Convert.ToInt16 from throwing OverflowException.
        If ret > Int16.MaxValue Then ret = Int16.MaxValue
        If ret < Int16.MinValue Then ret = Int16.MinValue

        Return Convert.ToInt16(ret)

    End Function

    ''' <summary>
    ''' Builds one line at x = 0 with the current settings; rawScanData, the min/max fields and the
    ''' pacing are untouched.
    ''' </summary>
    Public Function getLineScanAtZeroX() As Short()
        Dim line(CInt(numPoints - 1)) As Short

        For j As Integer = 0 To CInt(numPoints - 1)
            Dim phi As Double = phi1 + (phi2 - phi1) * j / numPoints
            Dim y As Double = mirrorHeight * Tan(phi * Math.PI / 180)
            line(j) = demoValue(0, y)
        Next j

        Return line
    End Function
End Module

Public Enum eDemoDevice
    Demo8Stripe
    DemoEQE
    DemoSingleCell
End Enum

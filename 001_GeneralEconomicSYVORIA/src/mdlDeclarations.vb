' Holds program-wide shared state as public fields: scan angles and sample ranges, the collected
' scan lines, slider-driven gain, level and laser settings, demo switches and EQE reference
' tables. The demo generator fills rawScanData and the min/max fields and reads the rest, so these
' must be set before a scan.
Imports System.Windows.Controls

Module mdlDeclarations
    Public maxScanVal As Short
    Public minScanVal As Short
    Public maxScanValToShow As Short
    Public minScanValToShow As Short
    Public maxTraceIndex As Integer
    Public scanX0 As Integer
    Public scanY0 As Single
    Public scanWidth As Single
    Public scanHeight As Single
    Public scanTimeMilliSec As Single
    Public numScansMax As Integer
    Public teta1 As Single
    Public teta2 As Single
    Public phi1 As Single
    Public phi2 As Single
    Public MirrorFrequency As Single
    Public Vpp As Single
    Public Voff As Single

    Public rawScanData As New List(Of Short())
    Public img As Image = New Image()

    Public mirrorHeight As Single = 510
    Public numPoints As Single = 2048

    Public gainFactor As Single = 1
    Public sldrGainValue As Integer = 1
    Public levelFactor As Single = 50
    Public sldrLevelvalue As Integer = 50
    Public flLaser1ON As Boolean = True
    Public sldrLaser1 As Single = 100
    Public flLaser2ON As Boolean = False
    Public sldrLaser2 As Single = 100

    Public flScanning As Boolean
    Public flDemoMode As Boolean = True
    Public DemoDevice As eDemoDevice = eDemoDevice.Demo8Stripe
    Public flEQEcalibrationIsDone As Boolean = False

    ''' <summary>
    ''' Bound 6 gives seven elements, one per entry of each EQEref table.
    ''' </summary>
    Public diodeValue(6) As Single
    Public EQEref_410 As Single() = {0.42F, 0.336F, 0.21F, 0.105F, 0.042F, 0.021F, 0.004F}
    Public EQEref_635 As Single() = {0.703F, 0.562F, 0.352F, 0.176F, 0.07F, 0.045F, 0.007F}
End Module

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class wndSYVORIA
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector
    
    Friend WithEvents mnuSaveImageToClipBoard As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuClose As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuImageType As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuLBICimage As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuEQEimage As System.Windows.Controls.MenuItem
    
    Friend WithEvents cmboScale As System.Windows.Controls.ComboBox
    
    Friend WithEvents mnuStartEQEcalibration As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuShowEQErefFunc As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuSelectionTool As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuMeasureDist As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuMeasureAreaTool As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuColorBY As System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuColorGrayScale As System.Windows.Controls.MenuItem
    
    Friend WithEvents bdrSYVORIA As System.Windows.Controls.Border
    
    Friend WithEvents cnvsSYVORIA As System.Windows.Controls.Canvas
    
    Friend WithEvents cntxMnu As System.Windows.Controls.ContextMenu
    
    Friend WithEvents mnuShowFullImg As System.Windows.Controls.MenuItem
    
    Friend WithEvents lblImgWidth As System.Windows.Controls.Label
    
    Friend WithEvents lblImgHeight As System.Windows.Controls.Label
    
    Friend WithEvents lblImgArea As System.Windows.Controls.Label
    
    Friend WithEvents cnvsGradient As System.Windows.Controls.Canvas
    
    Friend WithEvents cnvsMaxTrace As System.Windows.Controls.Canvas
    
    Friend WithEvents areaLine As System.Windows.Shapes.Line
    
    Friend WithEvents cnvsAreaMarker As System.Windows.Controls.Canvas
    
    Friend WithEvents lblAreaAboveThreshold As System.Windows.Controls.Label
    
    Friend WithEvents btnPCEcalculator As System.Windows.Controls.Button
    
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/General Economic SYVORIA;component/wndsyvoria.xaml", System.UriKind.Relative)
        
        #ExternalSource("..\..\wndSYVORIA.xaml",10)
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
        #End ExternalSource
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.mnuSaveImageToClipBoard = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 2) Then
            Me.mnuClose = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 3) Then
            Me.mnuImageType = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 4) Then
            Me.mnuLBICimage = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 5) Then
            Me.mnuEQEimage = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 6) Then
            Me.cmboScale = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.mnuStartEQEcalibration = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 8) Then
            Me.mnuShowEQErefFunc = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 9) Then
            Me.mnuSelectionTool = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 10) Then
            Me.mnuMeasureDist = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 11) Then
            Me.mnuMeasureAreaTool = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 12) Then
            Me.mnuColorBY = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 13) Then
            Me.mnuColorGrayScale = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 14) Then
            Me.bdrSYVORIA = CType(target,System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 15) Then
            Me.cnvsSYVORIA = CType(target,System.Windows.Controls.Canvas)
            Return
        End If
        If (connectionId = 16) Then
            Me.cntxMnu = CType(target,System.Windows.Controls.ContextMenu)
            Return
        End If
        If (connectionId = 17) Then
            Me.mnuShowFullImg = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 18) Then
            Me.lblImgWidth = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 19) Then
            Me.lblImgHeight = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 20) Then
            Me.lblImgArea = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 21) Then
            Me.cnvsGradient = CType(target,System.Windows.Controls.Canvas)
            Return
        End If
        If (connectionId = 22) Then
            Me.cnvsMaxTrace = CType(target,System.Windows.Controls.Canvas)
            Return
        End If
        If (connectionId = 23) Then
            Me.areaLine = CType(target,System.Windows.Shapes.Line)
            Return
        End If
        If (connectionId = 24) Then
            Me.cnvsAreaMarker = CType(target,System.Windows.Controls.Canvas)
            Return
        End If
        If (connectionId = 25) Then
            Me.lblAreaAboveThreshold = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 26) Then
            Me.btnPCEcalculator = CType(target,System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    Friend WithEvents frmMain As MainWindow

    Friend WithEvents mnuSetup As System.Windows.Controls.MenuItem

    Friend WithEvents mnuLBICwindow As System.Windows.Controls.MenuItem

    Friend WithEvents mnuDemo As System.Windows.Controls.MenuItem

    Friend WithEvents mnuDemo8stripeDevice As System.Windows.Controls.MenuItem

    Friend WithEvents mnuDemoSingleCell As System.Windows.Controls.MenuItem

    Friend WithEvents mnuDemoEQEdevice As System.Windows.Controls.MenuItem

    Friend WithEvents btnStartStopScan As System.Windows.Controls.Button

    Friend WithEvents cmboScanSpeed As System.Windows.Controls.ComboBox

    Friend WithEvents btnLogo As System.Windows.Controls.Button

    Friend WithEvents imgCompany As System.Windows.Controls.Image

    Friend WithEvents ScanCanvas As System.Windows.Controls.Canvas

    Friend WithEvents scanIndicatorLine As System.Windows.Shapes.Line

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/General Economic SYVORIA;component/mainwindow.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)

    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.frmMain = CType(target,MainWindow)
            Return
        End If
        If (connectionId = 2) Then

            AddHandler CType(target,System.Windows.Controls.MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.MenuItem_Click)

            Return
        End If
        If (connectionId = 3) Then
            Me.mnuSetup = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 4) Then
            Me.mnuLBICwindow = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 5) Then
            Me.mnuDemo = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 6) Then
            Me.mnuDemo8stripeDevice = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 7) Then
            Me.mnuDemoSingleCell = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 8) Then
            Me.mnuDemoEQEdevice = CType(target,System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 9) Then
            Me.btnStartStopScan = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 10) Then
            Me.cmboScanSpeed = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.btnLogo = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 12) Then
            Me.imgCompany = CType(target,System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 13) Then
            Me.ScanCanvas = CType(target, System.Windows.Controls.Canvas)
            Return
        End If
        If (connectionId = 14) Then
            Me.scanIndicatorLine = CType(target, System.Windows.Shapes.Line)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements Global.System.Windows.Markup.IComponentConnector

    '''<summary>
    '''leftDragArea Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents leftDragArea As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''projectListTitle Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents projectListTitle As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''projectListSelect Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents projectListSelect As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''PCcheck Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents PCcheck As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''projectListBox Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents projectListBox As Global.System.Windows.Controls.ListBox
    
    '''<summary>
    '''StatusText Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents StatusText As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''btnOpenProject Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnOpenProject As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''rightDragArea Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents rightDragArea As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''txtProjectName Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtProjectName As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''btnCreateProject Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnCreateProject As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnOpenSettings Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnOpenSettings As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnExit Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnExit As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''ProcessingOverlay Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents ProcessingOverlay As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''SplashImage Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents SplashImage As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''OverlayStatusText Name field
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents OverlayStatusText As Global.System.Windows.Controls.TextBlock
    
    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/IxtaFen;component/mainwindow.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.leftDragArea = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 2) Then
            Me.projectListTitle = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 3) Then
            Me.projectListSelect = CType(target,Global.System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.PCcheck = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 5) Then
            Me.projectListBox = CType(target,Global.System.Windows.Controls.ListBox)
            AddHandler Me.projectListBox.PreviewMouseRightButtonDown, New Global.System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ProjectListBox_PreviewMouseRightButtonDown)
            Return
        End If
        If (connectionId = 6) Then
            Me.StatusText = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 7) Then
            Me.btnOpenProject = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 8) Then
            Me.rightDragArea = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 9) Then
            Me.txtProjectName = CType(target,Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 10) Then
            Me.btnCreateProject = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 11) Then
            Me.btnOpenSettings = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 12) Then
            Me.btnExit = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 13) Then
            Me.ProcessingOverlay = CType(target,Global.System.Windows.Controls.Border)
            Return
        End If
        If (connectionId = 14) Then
            Me.SplashImage = CType(target,Global.System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 15) Then
            Me.OverlayStatusText = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class

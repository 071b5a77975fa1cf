<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class EffectsSettings
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector
    
    Friend WithEvents grpBorderSettings As System.Windows.Controls.GroupBox
    
    Friend WithEvents chkAllSize As System.Windows.Controls.CheckBox
    
    Friend WithEvents txtAllSize As System.Windows.Controls.TextBox
    
    Friend WithEvents recAllBorderColor As System.Windows.Shapes.Rectangle
    
    Friend WithEvents Button1 As System.Windows.Controls.Button
    
    Friend WithEvents chkTopSide As System.Windows.Controls.CheckBox
    
    Friend WithEvents txtTopSize As System.Windows.Controls.TextBox
    
    Friend WithEvents chkLeftSide As System.Windows.Controls.CheckBox
    
    Friend WithEvents txtleftSize As System.Windows.Controls.TextBox
    
    Friend WithEvents chkRightSide As System.Windows.Controls.CheckBox
    
    Friend WithEvents txtRightSize As System.Windows.Controls.TextBox
    
    Friend WithEvents chkDownSide As System.Windows.Controls.CheckBox
    
    Friend WithEvents txtDownSize As System.Windows.Controls.TextBox
    
    Friend WithEvents chkApplyWatermarkOnBorder As System.Windows.Controls.CheckBox
    
    Friend WithEvents grpShadow As System.Windows.Controls.GroupBox
    
    Friend WithEvents lblColor As System.Windows.Controls.Label
    
    Friend WithEvents recShadowColor As System.Windows.Shapes.Rectangle
    
    Friend WithEvents btnChangeShadowColor As System.Windows.Controls.Button
    
    Friend WithEvents lblSpread As System.Windows.Controls.Label
    
    Friend WithEvents txtHorizontalSpred As System.Windows.Controls.TextBox
    
    Friend WithEvents lblSize As System.Windows.Controls.Label
    
    Friend WithEvents txtShadowSize As System.Windows.Controls.TextBox
    
    Friend WithEvents lblDirection As System.Windows.Controls.Label
    
    Friend WithEvents tglTop As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents tglLeft As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents tglAll As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents tglRight As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents tglBottom As System.Windows.Controls.Primitives.ToggleButton
    
    Friend WithEvents Button2 As System.Windows.Controls.Button
    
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
        Dim resourceLocater As System.Uri = New System.Uri("/uMark4;component/effectssettings.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.grpBorderSettings = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 2) Then
            Me.chkAllSize = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 3) Then
            Me.txtAllSize = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.recAllBorderColor = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 5) Then
            Me.Button1 = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 6) Then
            Me.chkTopSide = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.txtTopSize = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 8) Then
            Me.chkLeftSide = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.txtleftSize = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 10) Then
            Me.chkRightSide = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.txtRightSize = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 12) Then
            Me.chkDownSide = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 13) Then
            Me.txtDownSize = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.chkApplyWatermarkOnBorder = CType(target,System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 15) Then
            Me.grpShadow = CType(target,System.Windows.Controls.GroupBox)
            Return
        End If
        If (connectionId = 16) Then
            Me.lblColor = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 17) Then
            Me.recShadowColor = CType(target,System.Windows.Shapes.Rectangle)
            Return
        End If
        If (connectionId = 18) Then
            Me.btnChangeShadowColor = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 19) Then
            Me.lblSpread = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 20) Then
            Me.txtHorizontalSpred = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 21) Then
            Me.lblSize = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 22) Then
            Me.txtShadowSize = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 23) Then
            Me.lblDirection = CType(target,System.Windows.Controls.Label)
            Return
        End If
        If (connectionId = 24) Then
            Me.tglTop = CType(target,System.Windows.Controls.Primitives.ToggleButton)
            Return
        End If
        If (connectionId = 25) Then
            Me.tglLeft = CType(target,System.Windows.Controls.Primitives.ToggleButton)
            Return
        End If
        If (connectionId = 26) Then
            Me.tglAll = CType(target,System.Windows.Controls.Primitives.ToggleButton)
            Return
        End If
        If (connectionId = 27) Then
            Me.tglRight = CType(target,System.Windows.Controls.Primitives.ToggleButton)
            Return
        End If
        If (connectionId = 28) Then
            Me.tglBottom = CType(target,System.Windows.Controls.Primitives.ToggleButton)
            Return
        End If
        If (connectionId = 29) Then
            Me.Button2 = CType(target,System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class

Partial Public Class PtzControl
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents SecondRow As System.Windows.Controls.RowDefinition
    Friend WithEvents ThirdRow As System.Windows.Controls.RowDefinition
    Friend WithEvents BottomMarker As System.Windows.Shapes.Rectangle
    Friend WithEvents LeftMarker As System.Windows.Shapes.Rectangle
    Friend WithEvents RightMarker As System.Windows.Shapes.Rectangle
    Friend WithEvents Marker20 As System.Windows.Shapes.Rectangle
    Friend WithEvents Marker22 As System.Windows.Shapes.Rectangle
    Friend WithEvents buttonCanvas As System.Windows.Controls.Canvas
    Friend WithEvents WMVbutton As System.Windows.Controls.Button
    Friend WithEvents Imagebutton As System.Windows.Controls.Button

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/LorbeTro;component/PtzControl.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.Grid)
        Me.SecondRow = CType(Me.FindName("r2"), System.Windows.Controls.RowDefinition)
        Me.ThirdRow = CType(Me.FindName("r3"), System.Windows.Controls.RowDefinition)
        Me.BottomMarker = CType(Me.FindName("bm"), System.Windows.Shapes.Rectangle)
        Me.LeftMarker = CType(Me.FindName("l"), System.Windows.Shapes.Rectangle)
        Me.RightMarker = CType(Me.FindName("r"), System.Windows.Shapes.Rectangle)
        Me.Marker20 = CType(Me.FindName("r20"), System.Windows.Shapes.Rectangle)
        Me.Marker22 = CType(Me.FindName("r22"), System.Windows.Shapes.Rectangle)
        Me.buttonCanvas = CType(Me.FindName("buttonCanvas"), System.Windows.Controls.Canvas)
        Me.WMVbutton = CType(Me.FindName("WMVbutton"), System.Windows.Controls.Button)
        Me.Imagebutton = CType(Me.FindName("Imagebutton"), System.Windows.Controls.Button)
    End Sub

    Private _contentLoaded As Boolean
End Class

Partial Public Class Page
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents mainCanvas As System.Windows.Controls.Canvas
    Friend WithEvents CanvasZero As System.Windows.Controls.Canvas
    Friend WithEvents CanvasOne As System.Windows.Controls.Canvas
    Friend WithEvents RectOne As System.Windows.Shapes.Rectangle
    Friend WithEvents videoHolder As System.Windows.Controls.Canvas
    Friend WithEvents CanvasTwo As System.Windows.Controls.Canvas
    Friend WithEvents RectTwo As System.Windows.Shapes.Rectangle

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/LorbeTro;component/Page.xaml", System.UriKind.Relative))
        Me.mainCanvas = CType(Me.FindName("mainCanvas"), System.Windows.Controls.Canvas)
        Me.CanvasZero = CType(Me.FindName("CanvasZero"), System.Windows.Controls.Canvas)
        Me.CanvasOne = CType(Me.FindName("CanvasOne"), System.Windows.Controls.Canvas)
        Me.RectOne = CType(Me.FindName("RectOne"), System.Windows.Shapes.Rectangle)
        Me.videoHolder = CType(Me.FindName("videoHolder"), System.Windows.Controls.Canvas)
        Me.CanvasTwo = CType(Me.FindName("CanvasTwo"), System.Windows.Controls.Canvas)
        Me.RectTwo = CType(Me.FindName("RectTwo"), System.Windows.Shapes.Rectangle)
    End Sub

    Private _contentLoaded As Boolean
End Class

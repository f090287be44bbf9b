Partial Public Class HSlider
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents VSlider_Container As Global.System.Windows.Controls.Canvas

    Friend WithEvents HSlider_TrackBar_Visual As Global.System.Windows.Shapes.Rectangle

    Friend WithEvents Grad As Global.System.Windows.Media.LinearGradientBrush

    Friend WithEvents Start As Global.System.Windows.Media.GradientStop

    Friend WithEvents [Stop] As Global.System.Windows.Media.GradientStop

    Friend WithEvents HSlider_TrackBar As Global.System.Windows.Shapes.Rectangle

    Friend WithEvents HSlider_Scrubber As Global.System.Windows.Controls.Image

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/LorbeTro;component/HSlider.xaml", System.UriKind.Relative))
        Me.VSlider_Container = CType(Me.FindName("VSlider_Container"), Global.System.Windows.Controls.Canvas)
        Me.HSlider_TrackBar_Visual = CType(Me.FindName("HSlider_TrackBar_Visual"), Global.System.Windows.Shapes.Rectangle)
        Me.Grad = CType(Me.FindName("Grad"), Global.System.Windows.Media.LinearGradientBrush)
        Me.Start = CType(Me.FindName("Start"), Global.System.Windows.Media.GradientStop)
        Me.[Stop] = CType(Me.FindName("Stop"), Global.System.Windows.Media.GradientStop)
        Me.HSlider_TrackBar = CType(Me.FindName("HSlider_TrackBar"), Global.System.Windows.Shapes.Rectangle)
        Me.HSlider_Scrubber = CType(Me.FindName("HSlider_Scrubber"), Global.System.Windows.Controls.Image)
    End Sub

    Private _contentLoaded As Boolean
End Class

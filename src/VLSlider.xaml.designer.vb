Partial Public Class VLSlider
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents VSlider_Container As System.Windows.Controls.Canvas
    Friend WithEvents VSlider_TrackBar_Visual As System.Windows.Shapes.Rectangle
    Friend WithEvents Grad As System.Windows.Media.LinearGradientBrush
    Friend WithEvents Start As System.Windows.Media.GradientStop
    Friend WithEvents [Stop] As System.Windows.Media.GradientStop
    Friend WithEvents VSlider_TrackBar As System.Windows.Shapes.Rectangle
    Friend WithEvents VSlider_Scrubber As System.Windows.Controls.Image

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/LorbeTro;component/VLSlider.xaml", System.UriKind.Relative))
        Me.VSlider_Container = CType(Me.FindName("VSlider_Container"), System.Windows.Controls.Canvas)
        Me.VSlider_TrackBar_Visual = CType(Me.FindName("VSlider_TrackBar_Visual"), System.Windows.Shapes.Rectangle)
        Me.Grad = CType(Me.FindName("Grad"), System.Windows.Media.LinearGradientBrush)
        Me.Start = CType(Me.FindName("Start"), System.Windows.Media.GradientStop)
        Me.[Stop] = CType(Me.FindName("Stop"), System.Windows.Media.GradientStop)
        Me.VSlider_TrackBar = CType(Me.FindName("VSlider_TrackBar"), System.Windows.Shapes.Rectangle)
        Me.VSlider_Scrubber = CType(Me.FindName("VSlider_Scrubber"), System.Windows.Controls.Image)
    End Sub

    Private _contentLoaded As Boolean
End Class

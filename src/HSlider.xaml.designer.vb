Partial Public Class HSlider
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents VSlider_Container As Global.System.Windows.Controls.Canvas

    Friend WithEvents HSlider_TrackBar_Visual As Global.System.Windows.Shapes.Rectangle

    Friend WithEvents Grad As Global.System.Windows.Media.LinearGradientBrush

    Friend WithEvents Start As Global.System.Windows.Media.GradientStop

    Friend WithEvents [Stop] As Global.System.Windows.Media.GradientStop

    Friend WithEvents HSlider_TrackBar As Global.System.Windows.Shapes.Rectangle

    Friend WithEvents HSlider_Scrubber As Global.System.Windows.Controls.Image
End Class

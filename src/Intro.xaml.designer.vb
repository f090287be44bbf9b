Partial Public Class Intro
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid
End Class

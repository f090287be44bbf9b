Partial Public Class MediaTypeSelector
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents MediaSelector As Global.System.Windows.Controls.UserControl

    Friend WithEvents SelectorRoot As Global.System.Windows.Controls.Grid

    Friend WithEvents bImages As Global.System.Windows.Controls.Button

    Friend WithEvents bWMV As Global.System.Windows.Controls.Button
End Class

Partial Public Class ImageReloading
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid

    Friend WithEvents ImageReloading2 As Global.System.Windows.Controls.Image

    Friend WithEvents ImageReloading1 As Global.System.Windows.Controls.Image
End Class

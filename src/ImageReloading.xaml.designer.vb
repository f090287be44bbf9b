Partial Public Class ImageReloading
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid

    Friend WithEvents ImageReloading2 As Global.System.Windows.Controls.Image

    Friend WithEvents ImageReloading1 As Global.System.Windows.Controls.Image

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/LorbeTro;component/ImageReloading.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), Global.System.Windows.Controls.Grid)
        Me.ImageReloading2 = CType(Me.FindName("ImageReloading2"), Global.System.Windows.Controls.Image)
        Me.ImageReloading1 = CType(Me.FindName("ImageReloading1"), Global.System.Windows.Controls.Image)
    End Sub

    Private _contentLoaded As Boolean
End Class

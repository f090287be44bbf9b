Partial Public Class WMV
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents WMVplayer As System.Windows.Controls.UserControl
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents Media As System.Windows.Controls.MediaElement

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/LorbeTro;component/WMV.xaml", System.UriKind.Relative))
        Me.WMVplayer = CType(Me.FindName("WMVplayer"), System.Windows.Controls.UserControl)
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.Grid)
        Me.Media = CType(Me.FindName("Media"), System.Windows.Controls.MediaElement)
    End Sub

    Private _contentLoaded As Boolean
End Class

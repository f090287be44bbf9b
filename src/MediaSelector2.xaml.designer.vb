Partial Public Class AltMediaTypeSelector
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents MediaSelector2 As Global.System.Windows.Controls.UserControl

    Friend WithEvents SelectorRoot As Global.System.Windows.Controls.Grid

    Friend WithEvents bImages As Global.System.Windows.Controls.Button

    Friend WithEvents bWMV As Global.System.Windows.Controls.Button

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/LorbeTro;component/MediaSelector2.xaml", System.UriKind.Relative))
        Me.MediaSelector2 = CType(Me.FindName("MediaSelector2"), Global.System.Windows.Controls.UserControl)
        Me.SelectorRoot = CType(Me.FindName("SelectorRoot"), Global.System.Windows.Controls.Grid)
        Me.bImages = CType(Me.FindName("bImages"), Global.System.Windows.Controls.Button)
        Me.bWMV = CType(Me.FindName("bWMV"), Global.System.Windows.Controls.Button)
    End Sub

    Private _contentLoaded As Boolean
End Class

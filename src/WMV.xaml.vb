' Code-behind class whose constructor only initialises its XAML-defined component.
Partial Public Class WMV

    Public Sub New()
        InitializeComponent()
    End Sub

End Class

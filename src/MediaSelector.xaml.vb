' A user control whose content comes wholly from its XAML markup.
Imports System.Windows.Controls

Partial Public Class MediaTypeSelector
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class

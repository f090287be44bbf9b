' A transparent text box that is not a tab stop and keeps itself 10 units from the top of its
' parent Canvas, centred horizontally, each time its size or text changes.
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class CenterTextBox
    Inherits TextBox

    Public Sub New()
        MyBase.New()
        Me.FontSize = 20
        Me.Background = New SolidColorBrush(Colors.Transparent)
        Me.IsTabStop = False
    End Sub
    Public Sub center_box()
        Canvas.SetTop(Me, 10)
        ' The parent must be a Canvas or the cast throws; for example, a parent 400 wide and a box
        ' 100 wide give a left of 150.
        Canvas.SetLeft(Me, CInt(((CType(Me.Parent, Canvas)).ActualWidth - Me.ActualWidth) / 2))
    End Sub

    Private Sub CenterTextBox_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        center_box()
    End Sub

    Private Sub CenterTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles Me.TextChanged
        center_box()
    End Sub
End Class

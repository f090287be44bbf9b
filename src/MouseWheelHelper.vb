Imports System.Windows

''' <summary>
''' Listens to the mouse wheel over one element and raises Moved with the delta in wheel clicks. A
''' handler that sets Handled marks the wheel event handled.
''' </summary>
Public Class MouseWheelHelper
    Public Event Moved(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
    Private WithEvents element As UIElement

    Public Sub New(ByVal element As UIElement)
        Me.element = element
    End Sub

    Private Sub element_MouseWheel(ByVal sender As Object, ByVal e As Input.MouseWheelEventArgs) Handles element.MouseWheel
        ' The wheel reports 120 for each click.
        Dim args As New MouseWheelEventArgs(e.Delta / 120)
        RaiseEvent Moved(Me, args)
        If args.Handled Then e.Handled = True
    End Sub
End Class

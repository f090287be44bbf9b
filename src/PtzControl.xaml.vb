' Keeps the control horizontally centred in its parent Canvas by recomputing its left offset each
' time its size changes.
Imports System.Windows.Controls

Public Class PtzControl

#Region "Properties"

#End Region

#Region "Constructors"

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region

#Region "Methods"

    Public Sub center_box()
        ' The parent must be a Canvas; for example, a width of 800 and a control width of 200 give
        ' a left offset of 300.
        Canvas.SetLeft(Me, CInt((DirectCast(Me.Parent, Canvas).ActualWidth - Me.ActualWidth) / 2))
    End Sub

#End Region


    Private Sub PtzControl_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        center_box()
    End Sub
End Class

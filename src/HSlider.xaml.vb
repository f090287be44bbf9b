' A horizontal slider that stretches its track to the control's width and places a 15-wide
' scrubber along it in proportion to a value clamped to min..max. Resizing re-places the scrubber
' with the stored value, and SetGradient adjusts the gradient brush and its two stops.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class HSlider
    Inherits UserControl

    Private max, min, value As Double

    Public Sub New()
        InitializeComponent()
        max = 100
        min = 0
        value = 50

    End Sub
    
    Private Sub HSlider_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles MyBase.SizeChanged
        Dim actw As Integer
        actw = Me.ActualWidth
        HSlider_TrackBar_Visual.Width = actw
        HSlider_TrackBar.Width = actw
        HSlider_Scrubber.Width = 15
        SetSlider(value)
    End Sub

    Public Sub SetProperties(min As Double, max As Double, value As Double)
        Me.min = min
        Me.max = max
        Me.value = value
        SetSlider(value)
    End Sub

    ''' <summary>
    ''' The parameter is untyped, so Math.Max and Math.Min pick their overloads at run time; the
    ''' clamped value is stored before positioning.
    ''' </summary>
    Public Sub SetSlider(ByVal value)
        value = Math.Max(min, value)
        value = Math.Min(max, value)
        Me.value = value

        Dim ScrubPosFactor As Double = (value - min) / (max - min)
        ' The scrubber moves over the track width minus its own width; with min 0, max 100, value
        ' 50, track 215 and scrubber 15, the left is 200 * 0.5 = 100.
        Dim ScrubPos As Integer = (HSlider_TrackBar.ActualWidth - HSlider_Scrubber.ActualWidth) * ScrubPosFactor

        Canvas.SetLeft(HSlider_Scrubber, ScrubPos)
    End Sub

    Public Sub SetGradient(BrushStart As Point, BrushEnd As Point, GradStart As Double, GradStop As Double)
        Grad.StartPoint = BrushStart
        Grad.EndPoint = BrushEnd
        Start.Offset = GradStart
        [Stop].Offset = GradStop
    End Sub


End Class

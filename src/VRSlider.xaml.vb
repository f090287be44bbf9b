' Moves a 15-unit scrubber down a vertical track, setting its top offset to the stored value's
' fraction of the min–max range. The SizeChanged handler stretches the track to the control's
' height and re-runs SetSlider. SetProperties sets the range and value in one call. SetGradient
' configures the track gradient's geometry.
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class VRSlider

    Private max As Double
    Private min As Double
    Private value As Double


    Public Sub New()
        InitializeComponent()
        max = 100
        min = 0
        value = 50
    End Sub

#Region "X-Platform control"

    Private Sub VSlider_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Dim newHeight As Integer = CInt(ActualHeight)
        VSlider_TrackBar_Visual.Height = newHeight
        VSlider_TrackBar.Height = newHeight
        VSlider_Scrubber.Height = 15
        SetSlider(value)
    End Sub

    Public Sub SetProperties(ByVal min As Double, ByVal max As Double, ByVal value As Double)
        Me.min = min
        Me.max = max
        Me.value = value
        SetSlider(value)
    End Sub

    Public Sub SetSlider(ByVal value)

        ' Clamping happens before the value is stored: with min 0 and max 100, an input of −20
        ' becomes 0, which places the scrubber at the top.
        value = Math.Max(min, CDbl(value))
        value = Math.Min(max, CDbl(value))
        Me.value = CDbl(value)

        Dim valueVerticalPercent As Double = ((value - min) / (max - min))

        ' The available travel is the track height minus the scrubber height: a track of 115 at
        ' value 25 gives a top offset of 100×0.25 = 25.
        Dim heightScrubberTrack As Integer = CInt((VSlider_TrackBar.ActualHeight - VSlider_Scrubber.Height) * valueVerticalPercent)

        Canvas.SetTop(VSlider_Scrubber, heightScrubberTrack)
    End Sub

    Public Sub SetGradient(ByVal BrushStart As Point, ByVal BrushEnd As Point, ByVal GradStart As Double, ByVal GradStop As Double)

        Grad.StartPoint = BrushStart

        Grad.EndPoint = BrushEnd

        Start.Offset = GradStart

        [Stop].Offset = GradStop

    End Sub
#End Region

End Class

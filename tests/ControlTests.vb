Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Xunit

''' <summary>The controls that other pages use.</summary>
Public Class ControlTests

    <Fact>
    Public Sub TextBoxAndPtzControlCentreInParentCanvas()
        Dim holder As New Canvas With {.Width = 300}
        Dim box As New CenterTextBox With {.Width = 100}
        holder.Children.Add(box)
        ' The expected left is half the parent's free space: (300 − 100) / 2 = 100 for the text
        ' box and (300 − 200) / 2 = 50 for the PTZ control. The text box is also expected at a
        ' fixed top of 10.
        box.center_box()
        Assert.Equal(100.0, Canvas.GetLeft(box))
        Assert.Equal(10.0, Canvas.GetTop(box))
        Dim ptz As New PtzControl With {.Width = 200}
        holder.Children.Add(ptz)
        ptz.center_box()
        Assert.Equal(50.0, Canvas.GetLeft(ptz))
    End Sub

    <Fact>
    Public Sub ImageButtonKeepsImageInBackground()
        Dim button As New ImageButton
        Dim picture As New BitmapImage
        button.BackgroundImage = picture
        Assert.Same(picture, CType(button.Background, ImageBrush).ImageSource)
        Assert.Same(picture, button.BackgroundImage)
        ' A solid colour must make BackgroundImage Nothing, so the property is expected to follow
        ' whichever brush Background holds, not the last picture set.
        button.Background = New SolidColorBrush(Colors.Red)
        Assert.Null(button.BackgroundImage)
    End Sub

    <Fact>
    Public Sub SlidersPlaceClampedThumbAndSetGradient()
        ' Values set before the first layout; the thumbs are placed once the tracks get their length.
        Dim pan As New HSlider With {.Width = 215}
        pan.SetProperties(0, 100, 25)
        Dim tilt As New VLSlider With {.Height = 215}
        tilt.SetProperties(-100, 100, 0)
        Dim zoom As New VRSlider With {.Height = 215}
        zoom.SetProperties(-5, -1, -2)
        Using h As New Harness()
            h.Run()
            For Each slider In New UserControl() {pan, tilt, zoom}
                CType(h.Find("CanvasOne"), Canvas).Children.Add(slider)
            Next
            ' The resize is what gets the sliders laid out under CanvasOne; the thumb positions
            ' below are only checked after it.
            h.Run("resize 1000 600")
        End Using
        ' Every expected pan position fits a 200-pixel travel: 25 of 0..100 gives 50, and 150 is
        ' clamped to 100, giving 200.
        Assert.Equal(50.0, Canvas.GetLeft(pan.HSlider_Scrubber))
        pan.SetSlider(150)
        Assert.Equal(200.0, Canvas.GetLeft(pan.HSlider_Scrubber))
        ' The third argument is expected as the start stop's offset and the fourth as the end
        ' stop's, as the tilt call with 0, 1 confirms through Stop.Offset.
        pan.SetGradient(New Point(0, 0), New Point(1, 0), 1, 0)
        Assert.Equal(1.0, pan.Grad.EndPoint.X)
        Assert.Equal(1.0, pan.Start.Offset)
        ' Vertical sliders put the minimum at the top: tilt 0 is the middle of −100..100, so 100,
        ' and −500 clamps to −100, giving 0.
        Assert.Equal(100.0, Canvas.GetTop(tilt.VSlider_Scrubber))
        tilt.SetSlider(-500)
        Assert.Equal(0.0, Canvas.GetTop(tilt.VSlider_Scrubber))
        tilt.SetGradient(New Point(0, 0), New Point(1, 0), 0, 1)
        Assert.Equal(1.0, tilt.Stop.Offset)
        ' Zoom −2 lies three quarters of the way along −5..−1, so 0.75 × 200 = 150; 0 clamps to
        ' −1, the bottom, at 200.
        Assert.Equal(150.0, Canvas.GetTop(zoom.VSlider_Scrubber))
        zoom.SetSlider(0)
        Assert.Equal(200.0, Canvas.GetTop(zoom.VSlider_Scrubber))
        zoom.SetGradient(New Point(0, 0), New Point(1, 0), 1, 0)
        Assert.Equal(1.0, zoom.Start.Offset)
    End Sub

    <Fact>
    Public Sub ViewsLoadTheirNamedParts()
        Dim selector As New MediaTypeSelector
        ' Each view's root x:Name is expected to give back the control itself, and its named parts
        ' to hang directly under the root element.
        Assert.Same(selector, selector.MediaSelector)
        Assert.Same(selector.SelectorRoot, selector.bWMV.Parent)
        Dim alternative As New AltMediaTypeSelector
        Assert.Same(alternative, alternative.MediaSelector2)
        Assert.Same(alternative.SelectorRoot, alternative.bImages.Parent)
        Dim player As New WMV
        Assert.Same(player, player.WMVplayer)
        Assert.Same(player.LayoutRoot, player.Media.Parent)
        Dim intro As New Intro
        Assert.Same(intro.LayoutRoot, intro.Content)
        Assert.True(intro.Width > 0)
    End Sub

    <Fact>
    Public Sub DoFadeFadesElementOut()
        Using h As New Harness()
            h.Run()
            ' There is no Run between the call and the check, so the fade is expected to reach
            ' opacity 0 at once.
            CType(h.Plugin.App.RootVisual, Page).doFade(h.Find("RectOne"), 3)
            Assert.Equal(0.0, h.Find("RectOne").Opacity)
        End Using
    End Sub

    <Fact>
    Public Sub ByteArrayCompareAndFind()
        Dim data As Byte() = {1, 2, 1, 2, 3, 4}
        ' The pattern is matched at one offset only: data(3) and data(4) are 2 and 3, but at
        ' offset 1 the second byte is 1. An empty pattern matches anywhere.
        Assert.True(clsByteArrayUtils.Compare(data, New Byte() {2, 3}, 3))
        Assert.False(clsByteArrayUtils.Compare(data, New Byte() {2, 3}, 1))
        Assert.True(clsByteArrayUtils.Compare(data, Array.Empty(Of Byte)(), 0))
        ' Found after a partial match at 0; not found when the window ends before the match does.
        Assert.Equal(2, clsByteArrayUtils.Find(data, New Byte() {1, 2, 3}, 0, 6))
        Assert.Equal(-1, clsByteArrayUtils.Find(data, New Byte() {1, 2, 3}, 0, 4))
        ' The 4 stands at index 5, where the 5 would fall past the data's end, so there is no
        ' match.
        Assert.Equal(-1, clsByteArrayUtils.Find(data, New Byte() {4, 5}, 0, 6))
        ' The search starts at index 1, so the 1 at index 0 is passed over and the one at index 2
        ' is found.
        Assert.Equal(2, clsByteArrayUtils.Find(data, New Byte() {1}, 1, 5))
    End Sub

End Class

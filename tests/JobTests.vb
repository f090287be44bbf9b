Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Xunit

''' <summary>One test a job of jobs.md, through App as the plug-in stand-in starts it.</summary>
Public Class JobTests

    <Fact>
    Public Sub Job01_StartsFromInitParams()
        ' Without ServerURL the address comes from the plug-in's source; cam=x shows all cameras.
        Using h As New Harness("cam=x")
            h.Run()
            Assert.Contains("GET /config.xml", h.Requests())
            ' A non-numeric cam value still yields tiles, so the overview is built; config.xml is
            ' fetched from the source's host.
            Assert.NotNull(h.Find("img_0"))
        End Using
        ' cam is a camera number: camera 4 sits in the third slot.
        Using h As New Harness("ServerURL={url},cam=4")
            h.Run()
            ' In the single-camera view the picture grid sits straight on mainCanvas, there is no
            ' tile strip, and the camera's position is polled.
            Assert.Same(h.Find("mainCanvas"), h.Find("imageGrid").Parent)
            Assert.Contains("GET /getpos4.xml", h.Requests())
            Assert.Null(h.Find("tilesHolder"))
        End Using
    End Sub

    <Fact>
    Public Sub Job02_MalformedConfigShowsServerUrlAndError()
        ' The number tag is closed by </camera>, so the XML cannot be parsed; the page is expected
        ' to put the server address and the error into the status box instead of building tiles.
        Using h As New Harness(config:="<config><camera><number>1</camera></config>")
            h.Run()
            Assert.StartsWith(h.Url & " Error: ", h.Status)
            Assert.Null(h.Find("tilesHolder"))
        End Using
    End Sub

    <Fact>
    Public Sub Job03_CameraWithoutFpsGivesItsSlotToTheNext()
        Using h As New Harness()
            h.Run("enter img_2")
            Assert.Equal("Garden", h.Status)
            Assert.Null(h.Find("img_3"))
        End Using
        ' A field before the first camera is skipped, and so is every camera past the 21st slot.
        Dim more As String = String.Concat(Enumerable.Repeat("<camera><number>9</number><width>320</width><height>240</height><fps>1</fps><pan>0</pan><tilt>0</tilt><zoom>1</zoom></camera>", 19))
        ' The config gains a name field ahead of the first camera and 19 more cameras, 22 in all;
        ' only 21 tiles are expected, img_0 to img_20, and the first is still Entrance.
        Using h As New Harness(config:=Harness.ConfigText("</release>", "</release><name>Site</name>", "</config>", more & "</config>"))
            h.Run("enter img_0")
            Assert.Equal("Entrance", h.Status)
            Assert.NotNull(h.Find("img_20"))
            Assert.Null(h.Find("img_21"))
        End Using
    End Sub

    <Fact>
    Public Sub Job04_OverviewShowsCentredTileStripIntroAndGreyBar()
        ' A browser culture with a decimal comma still gives the odd tiles their 1.1 scale.
        Using h As New Harness(culture:="de-DE")
            h.Run()
            Dim strip As FrameworkElement = h.Find("tilesHolder")
            ' Three slots of 142 less the last gap: 404 wide, centred in 1000.
            Assert.Equal(298.0, Canvas.GetLeft(strip))
            ' The grey bar is expected to fill the last 100 of the 600 pixels, from top 500 down.
            Assert.Equal(460.0, Canvas.GetTop(strip))
            Assert.Equal(142.0, Canvas.GetLeft(h.Find("tileHolder_1")))
            Assert.Equal(1.1, CType(h.Find("tileHolder_1").RenderTransform, ScaleTransform).ScaleX)
            ' The third tile shows camera 4, matching the slot order that cam=4 relies on in
            ' Job01.
            Assert.Equal(h.Url & "/current4.jpg?height=196", CType(CType(h.Find("imgReflection_2"), Image).Source, BitmapImage).UriSource.ToString())
            ' Both this value and Job17's 200 at a width of 800 fit an intro 400 wide centred in
            ' the plug-in.
            Assert.Equal(300.0, Canvas.GetLeft(h.Find("Intro:")))
            Assert.Equal(500.0, Canvas.GetTop(h.Find("CanvasTwo")))
            Assert.Equal(100.0, h.Find("CanvasTwo").ActualHeight)
        End Using
    End Sub

    <Fact>
    Public Sub Job05_HoverZoomsTileAndShowsItsName()
        Using h As New Harness()
            h.Run("click img_0", "enter img_1")
            Dim holder As FrameworkElement = h.Find("tileHolder_1")
            Assert.Equal("Parking", h.Status)
            Assert.Equal(2.0, CType(holder.RenderTransform, ScaleTransform).ScaleX)
            Assert.Equal(30.0, Canvas.GetTop(holder))
            ' Hovering a tile lifts it one level above its resting ZIndex of 49, drops it 30, and
            ' scales it to 2.
            Assert.Equal(50, holder.GetValue(Canvas.ZIndexProperty))
            Assert.Equal(0.0, h.Find("Intro:").Opacity)
            ' Leaving restores the odd tile's 1.1 scale and puts the status back to Entrance, the
            ' camera the first click opened.
            h.Run("leave img_1")
            Assert.Equal("Entrance", h.Status)
            Assert.Equal(1.1, CType(holder.RenderTransform, ScaleTransform).ScaleX)
            Assert.Equal(0.0, Canvas.GetTop(holder))
            Assert.Equal(49, holder.GetValue(Canvas.ZIndexProperty))
        End Using
    End Sub

    <Fact>
    Public Sub Job06_TilesReloadOneEveryTwentySecondsAndWrap()
        Using h As New Harness()
            ' 19 seconds is short of the first 20-second reload, so no tile request with a height
            ' has been made yet.
            h.Run("wait 19000")
            Assert.DoesNotContain("height=", h.Requests())
            h.Run("wait 41000")
            ' After 19000 + 41000 = 60000 ms, three reload periods have passed, the third of which
            ' reaches the third tile, camera 4.
            Assert.Contains("GET /current4.jpg?height=196", h.Requests())
            Assert.Null(CType(CType(h.Find("img_2"), Image).Source, BitmapImage).UriSource)
            h.Run("wait 20000")
            ' The fourth period wraps around to the first tile, camera 1, asked for at height 180.
            Assert.Contains("GET /current1.jpg?height=180", h.Requests())
        End Using
    End Sub

    <Fact>
    Public Sub Job07_OpeningCameraBuildsPictureSlidersAndSelector()
        Using h As New Harness()
            h.Run("click img_0")
            Dim imager As FrameworkElement = h.Find("Imager")
            Assert.Equal(1, imager.GetValue(Grid.ColumnProperty))
            Assert.Equal(1, imager.GetValue(Grid.RowProperty))
            Assert.Equal(2, h.Find("ZoomSlider").GetValue(Grid.ColumnProperty))
            Assert.Equal(2, h.Find("PanSlider").GetValue(Grid.RowProperty))
            Assert.NotNull(h.Find("TiltSlider"))
            Assert.Contains(CType(h.Find("imageGrid"), PtzControl).LayoutRoot.Children, Function(e) TypeOf e Is TextBox AndAlso CType(e, TextBox).Text.StartsWith("Pan, tilt and zoom"))
            Assert.Null(h.Find("MediaSelector"))
            ' Opening the second tile swaps the tilt and zoom sliders for the media selector.
            h.Run("click Image:img_1")
            Assert.Null(h.Find("TiltSlider"))
            Assert.Null(h.Find("ZoomSlider"))
            Assert.NotNull(h.Find("MediaSelector"))
        End Using
    End Sub

    <Fact>
    Public Sub Job08_LivePictureReloadsAtFpsUntilAnotherCameraOpens()
        Using h As New Harness()
            h.Run("click img_0", "wait 1000")
            ' The picture is asked for at 533x400 and reloaded at least four times within one
            ' second.
            Assert.True(Harness.Count(h.Requests(), "GET /current1.jpg?size=533x400") >= 4)
            Assert.NotNull(CType(h.Find("ImageReloading1"), Image).Source)
            h.Run("click img_2", "wait 3000")
            ' A tick already pending still fetches one frame.
            Assert.True(Harness.Count(h.Requests(), "GET /current1.jpg") <= 1)
            ' A frame rate handed to the control is the one it reloads at.
            Dim live As New ImageReloading(New Page.camstruc With {.camnr = 9}, h.Url, 320, 240, 5, "img_9")
            h.Run("wait 1000")
            Assert.True(Harness.Count(h.Requests(), "GET /current9.jpg") >= 4)
        End Using
    End Sub

    <Fact>
    Public Sub Job09_SingleCameraFillsPluginAndOffersStreamForTwentySeconds()
        Using h As New Harness("ServerURL={url},cam=2")
            h.Run()
            ' With one camera, the picture fills the plug-in less 20 in each direction: 1000 − 20
            ' and 600 − 20.
            Assert.Equal(980.0, h.Find("Imager").ActualWidth)
            Assert.Equal(580.0, h.Find("Imager").ActualHeight)
            Assert.Equal(Visibility.Visible, h.Find("WMVbutton").Visibility)
            Assert.Equal(Visibility.Collapsed, h.Find("CenterTextBox:").Visibility)
            ' The stream button is offered for 20 seconds only.
            h.Run("wait 20000")
            Assert.Equal(Visibility.Collapsed, h.Find("WMVbutton").Visibility)
        End Using
    End Sub

    <Fact>
    Public Sub Job10_SwitchesToStreamAndBack()
        Using h As New Harness()
            h.Run("click img_1", "click bWMV")
            ' The stream goes to port 8554 on the server's host, and the player is expected 461
            ' wide.
            Assert.Equal("mms://127.0.0.1:8554/;", CType(h.Find("Media"), MediaElement).Source.OriginalString)
            Assert.Equal(461.0, h.Find("Media").Width)
            h.Run("click Button:img_1")
            Assert.Null(h.Find("Media"))
            Assert.NotNull(h.Find("Imager"))
        End Using
        ' In the single-camera view, the WMVbutton and the Imagebutton switch between the stream
        ' and the picture.
        Using h As New Harness("ServerURL={url},cam=2")
            h.Run("click WMVbutton")
            Assert.NotNull(h.Find("Media"))
            Assert.Equal(Visibility.Visible, h.Find("Imagebutton").Visibility)
            h.Run("click Imagebutton")
            Assert.Null(h.Find("Media"))
            Assert.Equal(Visibility.Visible, h.Find("WMVbutton").Visibility)
        End Using
    End Sub

    <Fact>
    Public Sub Job11_ClickInPictureMovesCamera()
        Using h As New Harness()
            h.Run("click img_0", "click Imager 400 100")
            Assert.Contains("GET /pos1-51,51,1" & vbLf, h.Requests())
            Assert.Equal({51.0, 51.0, 1.0}, h.Server.Positions(1))
        End Using
    End Sub

    <Fact>
    Public Sub Job12_SlidersSetPanTiltAndZoom()
        Using h As New Harness()
            h.Run("click img_0", "click PanSlider 100 5", "click TiltSlider 5 300", "click ZoomSlider 5 108")
            Dim requests As String = h.Requests()
            ' The camera number and the pan are both joined with "-", so a negative pan gives
            ' "--". Each request keeps the values set before it, so tilt −51 goes out with pan
            ' −64.
            Assert.Contains("GET /pos1--64,0,1" & vbLf, requests)
            Assert.Contains("GET /pos1--64,-51,1" & vbLf, requests)
            Assert.Contains("GET /pos1--64,-51,3.95833", requests)
            ' Clicking the pan track at x 100 is expected to leave the thumb at 93.
            Assert.Equal(93.0, Canvas.GetLeft(CType(h.Find("PanSlider"), HSlider).HSlider_Scrubber))
        End Using
    End Sub

    <Fact>
    Public Sub Job13_WheelZoomsFivePercentAClick()
        ' The zoom is sent with a decimal point whatever the browser's culture.
        Using h As New Harness(culture:="de-DE")
            ' A wheel delta of 240 is expected to take the zoom from 1 to 1.4 and to move the zoom
            ' thumb to 346.
            h.Run("click img_0", "wheel Imager 240")
            Assert.Contains("GET /pos1-0,0,1.4" & vbLf, h.Requests())
            Assert.Equal(346.0, Canvas.GetTop(CType(h.Find("ZoomSlider"), VRSlider).VSlider_Scrubber))
        End Using
    End Sub

    <Fact>
    Public Sub Job14_KeysMoveCentreAndZoom()
        Using h As New Harness()
            ' Expected steps: Up adds 10 to tilt, Right adds 10 to pan, Add raises zoom by 0.4,
            ' Home zeroes pan and tilt but keeps the zoom, and Multiply sets zoom back to 1.
            h.Run("click img_0", "key Up", "key Right", "key Add", "key Home", "key Multiply")
            Dim requests As String = h.Requests()
            Assert.Contains("GET /pos1-0,10,1" & vbLf, requests)
            Assert.Contains("GET /pos1-10,10,1" & vbLf, requests)
            Assert.Contains("GET /pos1-10,10,1.4" & vbLf, requests)
            Assert.Contains("GET /pos1-0,0,1.4" & vbLf, requests)
            Assert.Contains("GET /pos1-0,0,1" & vbLf, requests)
        End Using
    End Sub

    <Fact>
    Public Sub Job15_CommandsTakeTheServersFormAndReplyIsRead()
        Using h As New Harness(config:=Harness.ConfigText("<version>3.0.3</version>", "<version>3.0.2</version>", "2009-05-12", "2009-04-06"))
            ' Key Up moves from the position the first reply gave back.
            h.Run("click img_0", "click Imager 400 100", "key Up")
            Dim requests As String = h.Requests()
            ' The older version and release date in the config make the commands go out as pos and
            ' zoom in one query.
            Assert.Contains("GET /pos1-51,51&zoom1-1" & vbLf, requests)
            ' Key Up moves from the position of the first reply: tilt 51 + 10 = 61.
            Assert.Contains("GET /pos1-51,61&zoom1-1" & vbLf, requests)
        End Using
    End Sub

    <Fact>
    Public Sub Job16_PollingMovesSlidersToServerPosition()
        Using h As New Harness()
            h.Run("click img_0")
            ' Positions is locked because the server's own thread reads and writes it while
            ' requests are served.
            SyncLock h.Server.Positions
                h.Server.Positions(1) = {50.0, -30.0, 3.0}
            End SyncLock
            ' A second of waiting lets the position poll fetch the new values and move all three
            ' thumbs.
            h.Run("wait 1000")
            Assert.Equal(388.0, Canvas.GetLeft(CType(h.Find("PanSlider"), HSlider).HSlider_Scrubber))
            Assert.Equal(250.0, Canvas.GetTop(CType(h.Find("TiltSlider"), VLSlider).VSlider_Scrubber))
            Assert.Equal(192.0, Canvas.GetTop(CType(h.Find("ZoomSlider"), VRSlider).VSlider_Scrubber))
        End Using
    End Sub

    <Fact>
    Public Sub Job17_ResizeMovesBarIntroAndStrip()
        Using h As New Harness()
            h.Run("resize 800 500")
            ' The bar is one sixth of the height, rounded: 500 / 6 gives 83, and 500 − 83 = 417.
            ' At 600 this gives 100 and 500, as in Job04.
            Assert.Equal(417.0, Canvas.GetTop(h.Find("CanvasTwo")))
            Assert.Equal(83.0, h.Find("RectTwo").Height)
            Assert.Equal(200.0, Canvas.GetLeft(h.Find("Intro:")))
            Assert.Equal(357.0, Canvas.GetTop(h.Find("tilesHolder")))
        End Using
        Using h As New Harness("cam=1")
            h.Run("resize 800 500")
            ' A single camera's grid is expected to take the plug-in's full new size.
            Assert.Equal(800.0, h.Find("imageGrid").Width)
            Assert.Equal(500.0, h.Find("imageGrid").Height)
        End Using
    End Sub

    <Fact>
    Public Sub Job18_UnhandledErrorIsReportedToPageScript()
        Using h As New Harness()
            ' Two selectors are added, one is removed with the reference; the other's WMV button
            ' then finds no selector.
            h.Run("click Image:img_1", "click Image:img_1", "click Image:img_0", "click bWMV")
            ' The error is expected to reach the host's output as a page-script line, which is
            ' read here through Output.
            Assert.Contains("script: throw new Error(""Unhandled Error in Silverlight 2 Application Object reference not set", h.Output.ToString())
        End Using
    End Sub

End Class

Imports System.IO
Imports System.Windows.Controls
Imports Xunit

''' <summary>The rules, branches and error paths that the jobs rest on.</summary>
Public Class RuleTests

    <Fact>
    Public Sub CamsXmlIgnoresNameCaseTakesPtOnlyForTrueAndKeepsLastCamera()
        ' The changes give the XML tags capitalised names, write the pan-tilt flag in lower case
        ' and set the last camera's fps to 0, so each rule in the test name is exercised together.
        Dim config As String = Harness.ConfigText("<camera>", "<Camera>", "</camera>", "</Camera>", "<name>", "<NAME>", "</name>", "</NAME>",
                                                  "<pt>True</pt>", "<pt>true</pt>", "<fps>1</fps>", "<fps>0</fps>")
        Using h As New Harness(config:=config)
            ' The last camera stays although its fps is 0.
            h.Run("enter img_2")
            Assert.Equal("Garden", h.Status)
            ' Lower-case true does not count as pan-tilt, so the first camera gets a zoom slider
            ' but no tilt slider.
            h.Run("click Image:img_0")
            Assert.Null(h.Find("TiltSlider"))
            Assert.NotNull(h.Find("ZoomSlider"))
        End Using
    End Sub

    <Fact>
    Public Sub CommandFormFollowsVersionOrRelease()
        ' Each case pairs a version and release with the expected end of the move command: the
        ' short form when either value is new enough, the zoom-suffixed form when both are older.
        For Each form In {({"3.0.2", "2009-04-07"}, ",1"), ({"3.0.3", "2009-04-06"}, ",1"), ({"3.0.2", "2009-04-06"}, "&zoom1-1")}
            ' The default version and release text in the config is swapped for the case's values.
            Dim config As String = Harness.ConfigText("3.0.3", form.Item1(0), "2009-05-12", form.Item1(1))
            Using h As New Harness(config:=config)
                h.Run("click img_0", "click Imager 400 100")
                Assert.Contains("GET /pos1-51,51" & form.Item2 & vbLf, h.Requests())
            End Using
        Next
        ' Without version and release the older form is used.
        Using h As New Harness(config:=Harness.ConfigText("<version>3.0.3</version>", "", "<release>2009-05-12</release>", ""))
            h.Run("click img_0", "click Imager 400 100")
            Assert.Contains("GET /pos1-51,51&zoom1-1" & vbLf, h.Requests())
        End Using
    End Sub

    <Fact>
    Public Sub CommandLeavesOutWhatTheCameraCannotDo()
        ' Raising one camera's zoom limit makes it zoom-only, while another keeps pan and tilt
        ' without zoom.
        Using h As New Harness(config:=Harness.ConfigText("<zoommax>1</zoommax>" & vbLf & "    <fps>2</fps>", "<zoommax>3</zoommax>" & vbLf & "    <fps>2</fps>"))
            ' Camera 4 pans and tilts but has no zoom; camera 2 only zooms.
            h.Run("click img_2", "click Imager 10 10", "click Image:img_1", "wheel Imager 120")
            Dim requests As String = h.Requests()
            ' The move command for the camera without zoom carries only pan and tilt, and the
            ' zoom-only camera gets a separate zoom request instead of a move.
            Assert.Contains("GET /pos4--97,96" & vbLf, requests)
            Assert.Contains("GET /zoom2-1.1" & vbLf, requests)
        End Using
    End Sub

    <Fact>
    Public Sub FailedCommandTurnsPanTiltAndZoomOff()
        Using h As New Harness()
            h.Run("click img_0")
            ' Stopping the server makes the next move command fail.
            h.Server.Stop()
            h.Run("click Imager 400 100")
            Dim log As New StringWriter
            ' The new server listens on the same port as the harness URL, so the page reaches it
            ' and its log records what arrives afterwards.
            Dim again As New CameraServer(New Uri(h.Url).Port, Harness.ConfigText(), log)
            again.Start()
            h.Run("key Up", "wheel Imager 120", "wait 1000")
            again.Stop()
            ' Position polling still reaches the new server, but after the failure no key or wheel
            ' input sends a move.
            Assert.Contains("GET /getpos1.xml", log.ToString())
            Assert.DoesNotContain("GET /pos", log.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub PollReplyAfterMoveIsDroppedAndPollingGoesOn()
        Using h As New Harness()
            h.Run("click img_0", "click Imager 400 100")
            SyncLock h.Server.Positions
                ' Camera 1 now reports pan -50 to later polls.
                h.Server.Positions(1) = {-50.0, 0.0, 1.0}
            End SyncLock
            Dim scrubber As Image = CType(h.Find("PanSlider"), HSlider).HSlider_Scrubber
            h.Run("wait 1000")
            ' The first poll reply after the move is dropped, so the scrubber stays where the
            ' click put it.
            Assert.Equal(259.0, Canvas.GetLeft(scrubber))
            h.Run("wait 1000")
            ' The next reply is applied and moves the scrubber to the polled pan.
            Assert.Equal(130.0, Canvas.GetLeft(scrubber))
            ' Moved, then left and opened again: its first reply is dropped, and polling goes on.
            h.Run("click Imager 400 100", "click img_2")
            ' Requests returns only what came in since its last call, so this call clears the log
            ' before the count below.
            h.Requests()
            h.Run("click img_0", "wait 3000")
            ' At least three polls in three seconds show that polling continued after the dropped
            ' reply.
            Assert.True(Harness.Count(h.Requests(), "GET /getpos1.xml") >= 3)
        End Using
    End Sub

    <Fact>
    Public Sub ClickSlidersAndKeysClampAndCentreHasDeadZone()
        Using h As New Harness()
            ' A corner click reaches both pan-tilt limits, so the following Up and Left keys send
            ' nothing more.
            h.Run("click img_0", "click Imager 0 0", "key Up", "key Left")
            Dim requests As String = h.Requests()
            Assert.Contains("GET /pos1--100,100,1" & vbLf, requests)
            Assert.Equal(1, Harness.Count(requests, "GET /pos"))
            ' A click near the centre, not exactly on it, still gives pan and tilt 0.
            h.Run("click Imager 270 195")
            Assert.Contains("GET /pos1-0,0,1" & vbLf, h.Requests())
            ' Each slider is clicked at its far end, so Add and the wheel find zoom at its limit
            ' and send no request.
            h.Run("click PanSlider 533 5", "click TiltSlider 5 400", "click ZoomSlider 5 0", "key Add", "wheel Imager 120")
            requests = h.Requests()
            Assert.Contains("GET /pos1-100,0,1" & vbLf, requests)
            Assert.Contains("GET /pos1-100,-100,1" & vbLf, requests)
            Assert.Contains("GET /pos1-100,-100,5" & vbLf, requests)
            Assert.Equal(3, Harness.Count(requests, "GET /pos"))
        End Using
    End Sub

    <Fact>
    Public Sub TilesScaleDownToFitNarrowPlugin()
        Using h As New Harness(width:=400)
            h.Run()
            ' Five slots of 142 do not fit 400: everything scales by 400 / 142 / 4.
            Assert.Equal(85.0, h.Find("img_0").Width)
            Assert.Equal(63.0, h.Find("img_0").Height)
            ' Each slot is 100 wide, a quarter of the 400 width.
            Assert.Equal(100.0, Canvas.GetLeft(h.Find("tileHolder_1")))
        End Using
    End Sub

    <Fact>
    Public Sub PictureShrinksToFitGrowsToFillAndIsCapped()
        Using h As New Harness(config:=Harness.ConfigText("<width>352</width>" & vbLf & "    <height>288</height>", "<width>100</width>" & vbLf & "    <height>75</height>"))
            h.Run("click img_0")
            Assert.Equal(533.0, h.Find("Imager").ActualWidth)
            Assert.Equal(400.0, h.Find("Imager").ActualHeight)
            h.Run("click Image:img_1")
            Assert.Equal(461.0, h.Find("Imager").ActualWidth)
            Assert.Equal(346.0, h.Find("Imager").ActualHeight)
            ' The request never exceeds the camera's own size.
            Assert.Contains("GET /current2.jpg?size=320x240", h.Requests())
            h.Run("click img_2")
            Assert.Equal(220.0, h.Find("Imager").ActualWidth)
            Assert.Equal(170.0, h.Find("Imager").ActualHeight)
        End Using
    End Sub

End Class

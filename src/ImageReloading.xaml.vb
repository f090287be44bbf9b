' Shows a camera as a stream of snapshots by repeatedly downloading current<camnr>.jpg with a size
' query. Each frame is decoded into the front image while the previous frame moves to the back
' one, and the front fades in over it. Each completed download schedules the next through a
' DispatcherTimer, adjusting the wait to keep the target frame rate, or requests at once when
' behind. Halt stops scheduling after the download in progress, and Start resumes. init must run
' before any URL is built, because it sets the camera, server, sizes and delta.
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Windows.Media.Animation

Partial Public Class ImageReloading
    Inherits UserControl

    Private WithEvents webclientImageDownloader As WebClient
    ''' <summary>
    ''' Ticks when the last download completed; 0 until the first one.
    ''' </summary>
    Private lastloaded As Long
    Private pgServerURL As String
    Private imageWidth, imageHeight As Integer
    Private camWidth, camHeight As Integer

    Private cam As Page.camstruc
    Private stopped As Boolean

    Private Const sizeTemplate As String = "?size={0}x{1}"
    ''' <summary>
    ''' Running budget in ticks that shrinks when downloads take longer than delta.
    ''' </summary>
    Private timerinterval As Long

    Private img1visible As Boolean
    ''' <summary>
    ''' Target ticks between frames, set in init from the frame rate.
    ''' </summary>
    Private delta As Double

    Private WithEvents reloadTimer As DispatcherTimer
    Private SwitchTo1 As New Storyboard

    Public Sub New()
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        webclientImageDownloader = New System.Net.WebClient()
        stopped = False

        reloadTimer = New DispatcherTimer()

    End Sub

    Public Sub New(inCam As Page.camstruc, inServerUrl As String, inwidth As Integer, inheight As Integer)
        Me.New()
        init(inCam, inServerUrl, inwidth, inheight)
    End Sub

    ''' <summary>
    ''' The given fps is written into the camera data before init derives delta from it, and n
    ''' renames the layout root.
    ''' </summary>
    Public Sub New(inCam As Page.camstruc, inServerUrl As String, inwidth As Integer, inheight As Integer, fps As Double, n As String)
        Me.New()
        inCam.fps = fps
        init(inCam, inServerUrl, inwidth, inheight)
        Me.LayoutRoot.Name = n
        img1visible = False
    End Sub

    Public Sub init(inCam As Page.camstruc, inServerUrl As String, inwidth As Integer, inheight As Integer)
        cam = inCam

        imageHeight = inheight
        imageWidth = inwidth

        ' The requested size is capped by both the display size and the camera's own image size.
        camWidth = System.Math.Min(imageWidth, inCam.imagewidth)
        camHeight = System.Math.Min(imageHeight, inCam.imageheight)

        pgServerURL = inServerUrl

        ' The frame rate has a floor of 0.05, so frames are at most 20 seconds apart. Example: 5
        ' fps gives TicksPerSecond / 5 = 2000000 ticks, or 0.2 seconds.
        delta = TimeSpan.TicksPerSecond / Math.Max(cam.fps, 0.05)
        ' The first download starts here, before the image sizes and the fade animation are set.
        webclientImageDownloader.OpenReadAsync(New Uri(createUrl))
        ImageReloading1.Width = imageWidth
        ImageReloading1.Height = imageHeight
        ImageReloading1.Stretch = Stretch.Fill
        ImageReloading2.Width = imageWidth
        ImageReloading2.Height = imageHeight
        ImageReloading2.Stretch = Stretch.Fill
        InitStoryBoards()

    End Sub

    Public Sub Halt()
        stopped = True
    End Sub

    Public Sub Start()
        stopped = False
        ' A download still running goes on scheduling frames itself; a pending tick is dropped so
        ' it does not request while this download runs.
        reloadTimer.Stop()
        If Not webclientImageDownloader.IsBusy Then webclientImageDownloader.OpenReadAsync(New Uri(createUrl))
    End Sub
    Public Sub SetSize(width As Integer, height As Integer)
        ImageReloading1.Width = width
        ImageReloading1.Height = height
        ImageReloading2.Width = width
        ImageReloading2.Height = height
    End Sub
    Public Sub webclientImageDownloader_OpenReadCompleted(ByVal sender As Object, ByVal e As System.Net.OpenReadCompletedEventArgs) Handles webclientImageDownloader.OpenReadCompleted
        Try
            Dim newImage As BitmapImage = New BitmapImage()
            newImage.SetSource(e.Result)
            ' The old front frame becomes the back one, and the new frame starts transparent so
            ' the storyboard fades it in over the old.
            ImageReloading2.Source = ImageReloading1.Source
            ImageReloading1.Opacity = 0
            ImageReloading1.Source = newImage
            SwitchTo1.Begin()
        Catch ex As Exception
        End Try
        ' A frame that fails to decode leaves the previous images in place, yet scheduling below
        ' still goes on.
        If stopped Then
            Return
        End If

        Try
            If lastloaded = 0 Then
                reloadTimer.Interval = New TimeSpan(delta)
                ' The first frame waits one delta and starts the budget at eight deltas.
                timerinterval = 8 * delta
                reloadTimer.Start()
                lastloaded = Now.Ticks
            Else
                ' The budget gains delta minus the time since the last load; at 5 fps (delta
                ' 2000000), a budget of 16000000 and 3000000 ticks elapsed give 15000000, so the
                ' timer waits 1500000 ticks (0.15 s).
                timerinterval = timerinterval + (delta + lastloaded - Now.Ticks)
                lastloaded = Now.Ticks
                If timerinterval > 0 Then
                    reloadTimer.Interval = New TimeSpan(timerinterval / 10)
                    reloadTimer.Start()
                Else
                    ' With the budget used up, the next frame is requested at once with the
                    ' camera-capped size, skipping the timer.
                    If Not stopped Then webclientImageDownloader.OpenReadAsync(New Uri(createUrl(camWidth, camHeight, "")))
                End If
            End If
        Catch ex As Exception
            ' On any scheduling error, it falls back to a plain one-delta wait and restarts the
            ' timing.
            reloadTimer.Interval = New TimeSpan(delta)
            reloadTimer.Start()
            lastloaded = Now.Ticks
        End Try
    End Sub

    Public Sub Each_Tick(sender As Object, e As EventArgs) Handles reloadTimer.Tick
        ' The timer is stopped so it cannot fire again during this download; the next start comes
        ' from the completion handler.
        reloadTimer.Stop()
        webclientImageDownloader.OpenReadAsync(New Uri(createUrl))
    End Sub

    Public Function createUrl(width As Integer, height As Integer, dbpar As String) As String
        Dim url As String = pgServerURL + "/current" + cam.camnr.ToString + ".jpg" +
            String.Format(sizeTemplate, width.ToString, height.ToString)
        ' The string comparison is true for any non-empty dbpar.
        If dbpar > "" Then url = url & "&" & dbpar
        Return url
    End Function

    Public Function createUrl(Optional dbpar As String = "") As String
        Dim height, width As Integer
        ' Before layout, ActualHeight is 0, so the camera-capped sizes are used instead of the
        ' displayed ones.
        If ImageReloading1.ActualHeight > 0 Then
            width = Math.Min(camWidth, ImageReloading1.ActualWidth)
            height = Math.Min(camHeight, ImageReloading1.ActualHeight)
        Else
            width = camWidth
            height = camHeight
        End If

        Return createUrl(width, height, dbpar)
    End Function

    Public Sub InitStoryBoards()
        ' The fade lasts half a frame interval, capped at one second; at 5 fps that is 0.1 s.
        Dim tspan As New TimeSpan(Math.Min(TimeSpan.TicksPerSecond, delta / 2))
        Dim duration As New Duration(tspan)
        Dim da1 As New DoubleAnimation()
        da1.Duration = duration
        SwitchTo1.Duration = duration
        SwitchTo1.Children.Add(da1)
        Storyboard.SetTarget(da1, ImageReloading1)
        Storyboard.SetTargetProperty(da1, New PropertyPath("(Opacity)"))
        da1.From = 0
        da1.[To] = 1
        ' The key "Animation1" is added on every call, and a resource dictionary rejects duplicate
        ' keys, so init can run only once per control.
        Me.LayoutRoot.Resources.Add("Animation1", SwitchTo1)
    End Sub

End Class

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Xml
Imports System.Net
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Text
Imports System.Windows.Threading

Partial Public Class Page
    Inherits System.Windows.Controls.UserControl

#Region "Public Properties"
#End Region

#Region "Private Fields"
    Private ServerUrl As String
    Private streamCamNr As Integer
    Private WithEvents Wc As WebClient   'The WebClient Object
    Private WebReturn As String
    Private tilesholder As Canvas
    Private VeldaliaImage As BitmapImage
    Private InitState As Integer
    ''' <summary>
    ''' Stored in the Integer InitState and switched on in FeaturesCompleted, which chains the
    ''' startup downloads on the single Wc client.
    ''' </summary>
    Public Enum initstates
        None
        CheckAccess
        GetCams
        GetFeatures
    End Enum
    ''' <summary>
    ''' One camera as read from config.xml. width/height are the current display size, while
    ''' imagewidth/imageheight keep the configured size that fixImageSize starts from. pan and tilt
    ''' live on the -100..100 scale of the sliders, and zoom lies between minzoom and maxzoom.
    ''' timestamp is the TickCount of the last local move or positioner reply.
    ''' </summary>
    Public Structure camstruc
        Public camnr As Integer
        Public camname As String
        Public description As String
        Public pan As Integer
        Public tilt As Integer
        Public minzoom As Double
        Public maxzoom As Double
        Public zoom As Double
        Public fps As Double
        Public width As Integer
        Public height As Integer
        Public imagewidth As Integer
        Public imageheight As Integer
        Public WMVPort As Integer
        Public canpt As Boolean
        Public running As Boolean
        Public timestamp As Integer
    End Structure
    ''' <summary>
    ''' Layout of one tile in the strip. x, y and z go to Canvas.Left, Top and ZIndex, scale and
    ''' center_x/center_y to the tile's ScaleTransform, and imgurl is the picture the tile timer
    ''' reloads.
    ''' </summary>
    Public Structure tileObjsStruc
        Public x As Integer
        Public y As Integer
        Public z As Integer
        Public width As Integer
        Public height As Integer
        Public scale As Double
        Public center_x As Double
        Public center_y As Double
        Public imgurl As String
    End Structure
    ''' <summary>
    ''' Holds at most 21 cameras, indices 0 to 20. The same index is used for tileObjs, zoomIn,
    ''' zoomOut and the "_n" suffix of the tile element names. These are structures, so changes must
    ''' go through cams(i) or With cams(i); a copy in a local variable would change only the copy.
    ''' </summary>
    Private cams(20) As camstruc  ' total number of cams as array
    Private currentcam As Integer = -1
    Private activecam As Integer = -1
    Private startupcam As Integer = -1
    Private requestpostime As Integer
    Private imageuri, wmvuri As System.Uri
    ''' <summary>
    ''' ismoving is True from a local pan/tilt/zoom command until its positioner reply, and while it
    ''' is set, polled positions are ignored. gettingpos makes Each_Tick skip a poll while one is
    ''' outstanding.
    ''' </summary>
    Private ismoving, gettingpos As Boolean
    Private haszoom As Boolean = False
    Private imagewidth As Integer = 0
    Private activecams As Integer = 0
    Private tileObjs() As tileObjsStruc
    Private tile_holder_width As Integer = 0
    Private TwoTop As Integer = 0
    Private ImageHeight As Integer = 80
    Private ZoomDuration As Double = 0.5
    Private Const scaleUp As Integer = 2
    ''' <summary>
    ''' One storyboard pair per tile, built on the first hover and reused afterwards.
    ''' </summary>
    Private zoomIn(20), zoomOut(20) As Storyboard


    Private abelimg As String = "http://www.camviewerhost.example/img/VeldaliaIcon75x75.jpg"
    Private debugtext As CenterTextBox
    Private imageGrid As PtzControl
    Private introdone, singlecam As Boolean
    Private introControl As Intro
    Private mediaselector As MediaTypeSelector
    Private version, release As String
    Private WithEvents webclientPositioner, webclientGetPos As WebClient
    Private WithEvents tilerefresher As WebClient
    Private WithEvents PanVisualizer As HSlider
    Private WithEvents ZoomVisualizer As VRSlider
    Private WithEvents TiltVisualizer As VLSlider
    Private WithEvents buttontimer As DispatcherTimer
    Private WithEvents ptztimer As DispatcherTimer
    Private WithEvents tiletimer As DispatcherTimer
    Private tilerefresh As Integer
    Private tilerefreshActive As Boolean
    Private showwmv As Boolean
#End Region

#Region "Public Functions"

    ''' <summary>
    ''' incamnr is a camera number as in config.xml (camnr), not an array index. A value above -1
    ''' opens just that camera; otherwise the whole strip with the intro is shown.
    ''' </summary>
    Public Sub New(ByVal inServerUrl As String, ByVal incamnr As Integer)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        ServerUrl = inServerUrl
        currentcam = -1
        startupcam = incamnr
        If (startupcam > -1) Then
            'This is a one cam startup
            singlecam = True
        Else
            'This is a all Cam startup
            singlecam = False
            ' The intro and the grey bar exist only in multi-camera mode, and the code touching
            ' introControl stays in the Not singlecam branches.
            CanvasOne.Visibility = Windows.Visibility.Visible
            CanvasTwo.Visibility = Windows.Visibility.Visible
        End If
        'Initialize the debug Text box
        debugtext = New CenterTextBox
        debugtext.BorderThickness = New Thickness(0)
        debugtext.Foreground = New SolidColorBrush(Colors.White)
        debugtext.Background = New SolidColorBrush(Colors.Transparent)
        CanvasZero.Children.Add(debugtext)
        If Not singlecam Then
            'Setup the Intro
            introControl = New Intro
            CanvasOne.Children.Add(introControl)
        End If

        version = "3.0.0"
        release = "2009-01-01"
        VeldaliaImage = New BitmapImage(New Uri("http://www.camviewerhost.example/img/VeldaliaIconVista.png?SilverStart"))
        ' Called directly, not from the Loaded event, so the first request starts while the page
        ' is being constructed.
        Page_Loaded(Me, New RoutedEventArgs)


    End Sub
    Private Sub Page_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If singlecam Then
            'remove the backrounds
            CanvasOne.Background = New SolidColorBrush(Colors.Transparent)
            CanvasTwo.Background = New SolidColorBrush(Colors.Transparent)
            CanvasZero.Background = New SolidColorBrush(Colors.Transparent)
            mainCanvas.Background = New SolidColorBrush(Colors.Transparent)
        End If
        debugtext.Text = "Checking Access Rights"
        InitState = initstates.CheckAccess
        Wc = New WebClient()
        ' This first download only moves the state machine on; its content is never parsed.
        Wc.DownloadStringAsync(New Uri(ServerUrl + "/clientaccesspolicy.xml"))


    End Sub


    ''' <summary>
    ''' Wc is reused for every startup step, and InitState tells which reply this is: access policy,
    ''' then config.xml.
    ''' </summary>
    Public Sub FeaturesCompleted(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs) Handles Wc.DownloadStringCompleted
        Try
            Select Case InitState
                Case initstates.CheckAccess
                    debugtext.Text = ""
                    'Got the ClientAcces Policy load the cams 
                    InitState = initstates.GetCams
                    ' The state is advanced before the next request, so the reply is handled as
                    ' GetCams.
                    Wc.DownloadStringAsync(New Uri(ServerUrl + "/config.xml"))

                Case initstates.GetCams
                    'Got the cams xml load into struct
                    getCamsXML(e.Result)
                    If Not singlecam Then
                        initTileObjs()
                        initTiles()   'This will throw the tile struct data into visual objects
                    Else
                        'this is a single Cam, We havent gotten any previous pictures like in the tiles, so we need to step into it ourselfs
                        Dim thiscam As Integer = -1
                        ' Searches by camera number, since startupcam is a camnr. When no slot
                        ' carries that number thiscam stays -1 and nothing is opened.
                        For i As Integer = 0 To cams.Length - 1
                            If cams(i).camnr = startupcam Then
                                thiscam = i
                                Exit For
                            End If
                        Next i
                        If (thiscam > -1) Then
                            ImageDown(thiscam)
                            If (cams(thiscam).WMVPort > 0) Then
                                ShowWMVButton()
                            End If
                        End If
                    End If
            End Select
            ' e.Result throws for a failed download. Because it is read after the Select, a failed
            ' policy request has already started the config request before the error text is
            ' shown. Malformed config XML also ends up here through XDocument.Parse.
            WebReturn = e.Result
        Catch ex As AccessViolationException
            WebReturn = ServerUrl + " Error: " + ex.Message
            debugtext.Text = WebReturn
        Catch ex As Exception
            WebReturn = ServerUrl + " Error: " + ex.Message
            debugtext.Text = WebReturn
        End Try
    End Sub

    ''' <summary>
    ''' Builds activecams + 1 entries, because activecams is the last used index. Each tile slot is
    ''' 120 wide plus a 22 gap, 142 in all, times scaler.
    ''' </summary>
    Public Sub initTileObjs()
        'Setup all tileObjects
        'Change here to align them in another ways scale, move etc
        ReDim tileObjs(activecams)
        Dim incvalue As Integer
        Dim tile_z As Integer = 0   'Align z-order

        Dim tile_width As Integer = 120     'start tile width
        Dim tile_height As Integer = ImageHeight  ' start tile height
        Dim startscale As Double = 1       'startscale (90% from end scale (incvalue) )
        Dim tempx As Integer = 0  'start between tiles
        Dim tempy As Integer = 0  'start top 
        Dim tile_gap As Integer = 22
        Dim scaler As Double = 1

        'This figured our, if the tiles fit nicely on x-axis or if they need to be scaled down
        If (((2 + activecams) * (tile_width + tile_gap)) > Me.ActualWidth) Then
            ' Shrinks the tiles only when activecams + 2 slots would not fit. Example: ActualWidth
            ' 1000 and activecams 6 give 8 * 142 = 1136 > 1000, so scaler = 1000 / 142 / 8, about
            ' 0.88.
            scaler = ((Me.ActualWidth / (tile_width + tile_gap)) / (2 + activecams))
        End If
        For i As Integer = 0 To activecams
            tileObjs(i).x = tempx 'set current x pos
            tileObjs(i).y = tempy  'set current y pos
            tileObjs(i).z = tile_z 'Set current z-order
            ' Double to Integer rounds here: 120 * 0.88 = 105.6 becomes 106.
            tileObjs(i).width = tile_width * scaler 'Since we now need to keeep the proportions, the width is Height/historicheight * historicwidth
            ' Height keeps the camera's aspect ratio. A 320x240 camera at scaler 0.88 gives 105.6
            ' / 320 * 240 = 79.2, stored as 79.
            tileObjs(i).height = ((tile_width * scaler) / cams(i).width * cams(i).height) 'Since we now need to keeep the proportions, the width is Height/historicheight * historicwidth
            tileObjs(i).scale = startscale 'Set current scale
            ' The scale centre uses the unscaled 120 and ImageHeight (60, 40), not the scaled tile
            ' size.
            tileObjs(i).center_x = tile_width / 2  'Set current Center Of Rotation for scaling X
            tileObjs(i).center_y = tile_height / 2 'Set current Cener Of Rotation for scaling Y

            ' True only for even i; odd i gives x.5, which CInt rounds to an even number. The
            ' result: even tiles get scale 1 and odd tiles 1.1. Tile 0 gets z 0 and every later
            ' tile gets z activecams.
            If i / 2 = CInt(i / 2) Then
                'We ar in even layer, so we increment current position and do second next tile at that position
                tile_z = activecams 'Set z-order for this cam
                ' Both branches advance x by the same 142 * scaler, so at scaler 1 the tiles sit
                ' at x = 0, 142, 284 and so on.
                incvalue = tempx + tile_width * startscale * scaler + (tile_gap * scaler)  'The y where the second next obj should be placed
                startscale = startscale + 0.1 'naechster scale faktor
                tempx = incvalue 'set starting X=y of place we start objekt two
            Else
                'We ar in odd Layer so we only decrement
                startscale -= 0.1 'naechster scale faktor
                incvalue = tempx + (tile_width * startscale * scaler) + (tile_gap * scaler)  'calc next incvalue
                tempx = incvalue
            End If
        Next
        ' The right edge of the last tile, used by initTiles to centre the strip.
        tile_holder_width = tileObjs(activecams).x + tileObjs(activecams).width
    End Sub

    ''' <summary>
    ''' Builds the whole strip as one XAML string. The element names img_n, imgReflection_n and st_n
    ''' are what the mouse handlers and the tile refresh look up, and n must stay the only text
    ''' after the first underscore.
    ''' </summary>
    Public Sub initTiles()
        ' Left is computed once from the current width; Page_SizeChanged moves only the strip's
        ' top.
        Dim xaml As String = "<Canvas xmlns=""http://schemas.microsoft.com/client/2007"" Name=""tilesHolder"" Canvas.Left=""" & CInt(Me.ActualWidth / 2 - (tile_holder_width / 2)) & """ Canvas.Top=""350"">" & vbCrLf

        For i As Integer = 0 To activecams

            ' Asks the server for twice the tile height, the same factor scaleUp enlarges a
            ' hovered tile to. A 79-pixel tile requests height=158.
            abelimg = ServerUrl + "/current" + cams(i).camnr.ToString + ".jpg?height=" + (tileObjs(i).height * 2).ToString
            tileObjs(i).imgurl = abelimg
            xaml = xaml + "<Canvas Name=""tileHolder_" + i.ToString + """ Canvas.Left=""" + tileObjs(i).x.ToString + """ Canvas.Top=""" + tileObjs(i).y.ToString + """ Canvas.ZIndex=""" + tileObjs(i).z.ToString + """>" & vbCrLf
            ' The reflection canvas starts at twice the tile height and is flipped with ScaleY -1
            ' around 0, so it draws upward into the band directly below the image.
            xaml = xaml + "	<Canvas Name=""imgHolderReflection_" + i.ToString + """ Canvas.Top=""" & (tileObjs(i).height * 2) & """>" & vbCrLf
            xaml = xaml + "	<Canvas.OpacityMask>" & vbCrLf
            xaml = xaml + "	<LinearGradientBrush  StartPoint=""0,0"" EndPoint=""0,1"">" & vbCrLf
            ' The mask applies before the flip, so its opaque end (#88 alpha) lands next to the
            ' image. The reflection then fades out downward and is fully clear over the last 37%.
            xaml = xaml + "	<GradientStop Offset=""0.37"" Color=""#00000000""  />" & vbCrLf
            xaml = xaml + "	<GradientStop Offset=""1"" Color=""#88000000""  />" & vbCrLf
            xaml = xaml + "	</LinearGradientBrush>" & vbCrLf
            xaml = xaml + " </Canvas.OpacityMask>" & vbCrLf
            xaml = xaml + "	<Canvas.RenderTransform><TransformGroup><ScaleTransform Name=""ReflectionScaleTransform_" + i.ToString + """ ScaleY=""-1"" ScaleX=""1"" CenterX=""0"" CenterY=""0"" /></TransformGroup></Canvas.RenderTransform>" & vbCrLf
            xaml = xaml + "	<Image Name=""imgReflection_" + i.ToString + """ Stretch=""Uniform"" Width=""" & tileObjs(i).width & """ Height=""" & tileObjs(i).height & """ Source=""" + abelimg + """ />" & vbCrLf
            xaml = xaml + "	</Canvas>" & vbCrLf
            xaml = xaml + "	<Canvas Name=""imgHolder_" + i.ToString + """ > " & vbCrLf
            xaml = xaml + "	<Image Name=""img_" + i.ToString + """ Stretch=""Uniform"" Width=""" & tileObjs(i).width & """ Height=""" & tileObjs(i).height & """  Source=""" + abelimg + """ />" & vbCrLf
            xaml = xaml + "	</Canvas>" & vbCrLf

            xaml = xaml + "	<Canvas.RenderTransform><ScaleTransform Name=""st_" + i.ToString + """ ScaleX=""" + tileObjs(i).scale.ToString(Globalization.CultureInfo.InvariantCulture) + """ ScaleY=""" + tileObjs(i).scale.ToString(Globalization.CultureInfo.InvariantCulture) + """ CenterX=""" + tileObjs(i).center_x.ToString + """ CenterY=""" + tileObjs(i).center_y.ToString + """/></Canvas.RenderTransform>	" & vbCrLf
            xaml = xaml + "		</Canvas>" & vbCrLf

        Next
        xaml = xaml + "</Canvas>"

        'Setup our XAML into an Object
        ' The loaded fragment has its own name scope, so the names are looked up on tilesholder,
        ' not on the page.
        tilesholder = XamlReader.Load(xaml)


        'Setup the event Handlers for the image we have just added to the Tilesholder
        mainCanvas.Children.Add(tilesholder)
        ' With ImageHeight 80 this puts the strip 40 above the top of the grey bar;
        ' Page_SizeChanged later uses 60.
        Canvas.SetTop(tilesholder, TwoTop - CInt(ImageHeight / 2))


        For i As Integer = 0 To activecams
            Dim tempimg As Image
            Dim imgname As String = "img_" + i.ToString

            tempimg = tilesholder.FindName(imgname)

            AddHandler tempimg.MouseEnter, AddressOf MouseEnterImg
            AddHandler tempimg.MouseLeave, AddressOf MouseLeavImg
            AddHandler tempimg.MouseLeftButtonDown, AddressOf MouseButtonDown

        Next
        'Setup the timer to refresh the tiles with new images
        'with the latest time stamp so that it is not chached
        tiletimer = New DispatcherTimer
        ' The timer reloads one tile per tick, so with 7 tiles each tile is refreshed about every
        ' 140 seconds.
        tiletimer.Interval = New TimeSpan(0, 0, 0, 20, 0)
        tiletimer.Start()

    End Sub

    Public Sub MouseEnterImg(ByVal o As Object, ByVal e As EventArgs)
        Dim tmpstring As String
        Dim tmpstring2 As String
        Dim thiscam As Integer
        Dim thisimg As Image
        Dim thiscanv As Canvas
        Dim thisholder As Canvas
        Dim thisst As ScaleTransform
        thisimg = o  'We get ths image that triggerd this event
        tmpstring2 = thisimg.Name
        ' Gets the tile index from "img_3" as 3 through implicit string-to-Integer conversion. It
        ' indexes cams, tileObjs and the storyboard arrays alike.
        thiscam = tmpstring2.Substring(tmpstring2.IndexOf("_") + 1) 'We evaluate the cam number
        ' "img_3" becomes "st_3", the ScaleTransform of the same tile.
        tmpstring = thisimg.Name.Replace("img", "st") 'We create the scale transform name for this image
        thiscanv = thisimg.Parent
        thisholder = thiscanv.Parent
        thisst = thiscanv.FindName(tmpstring) 'We get the actual st object 

        ' 50 lifts the hovered tile over all others, whose z is at most activecams, never above
        ' 20.
        Canvas.SetZIndex(thisholder, 50) 'Set this elements z-index to the highest
        debugtext.Text = cams(thiscam).camname 'We set the debug textbox to the cam name

        'We create the image size altering animation 
        Dim animDuration As Duration = New Duration(TimeSpan.FromSeconds(ZoomDuration))

        'Next if the storyboard in question is still holds null we need to create all these elements
        'we need a storyboard, a cam number specific storyboard for all of our image animations
        '3 doubleanimations, for the scaling on both axis and for the top position
        'in the storyboard we also need the targets properties and the end positions for our objects
        If zoomIn(thiscam) Is Nothing Then
            'We are setting the zoomIn holes and target data here 
            Dim doubleanimationsx As New DoubleAnimation
            Dim doubleanimationsy As New DoubleAnimation
            Dim doubleanimationDown As New DoubleAnimation

            ' Built only once per tile. The From/To values are captured now, so later hovers
            ' replay the same motion.
            zoomIn(thiscam) = New Storyboard
            doubleanimationsx.Duration = animDuration
            doubleanimationsy.Duration = animDuration
            doubleanimationDown.Duration = animDuration
            zoomIn(thiscam).Duration = animDuration
            zoomIn(thiscam).Children.Add(doubleanimationsx)
            zoomIn(thiscam).Children.Add(doubleanimationsy)
            zoomIn(thiscam).Children.Add(doubleanimationDown)
            Storyboard.SetTarget(doubleanimationsx, thisst)
            Storyboard.SetTarget(doubleanimationsy, thisst)
            Storyboard.SetTarget(doubleanimationDown, thisholder)
            Storyboard.SetTargetProperty(doubleanimationsx, New PropertyPath("(ScaleTransform.ScaleX)"))
            Storyboard.SetTargetProperty(doubleanimationsy, New PropertyPath("(ScaleTransform.ScaleY)"))
            Storyboard.SetTargetProperty(doubleanimationDown, New PropertyPath("(Canvas.Top)"))

            ' Starts from the tile's base scale, 1 for even and 1.1 for odd tiles.
            doubleanimationsx.From = thisst.ScaleX
            doubleanimationsx.To = scaleUp
            doubleanimationsy.From = thisst.ScaleY
            doubleanimationsy.To = scaleUp
            doubleanimationDown.From = tileObjs(thiscam).y
            ' Drops the tile by a third of its shown height while it grows, e.g. 79 / 3 gives 26.
            doubleanimationDown.To = tileObjs(thiscam).y + CInt(thisimg.ActualHeight / 3)

            ' (New Random).ToString gives the type name, so only TickCount makes this key differ
            ' between tiles.
            thiscanv.Resources.Add("Animation" + System.Environment.TickCount.ToString + (New Random).ToString, zoomIn(thiscam))


        Else
            'The Storyboard already exists, so we stop it before it is started again
            zoomIn(thiscam).Stop()
        End If
        If (Not zoomOut(thiscam) Is Nothing) Then
            zoomOut(thiscam).Stop()
        End If

        If Not introdone Then
            RemoveIntro()
        End If
        ' Both storyboards of this tile are stopped first, so only one animates the transform at a
        ' time.
        zoomIn(thiscam).Begin()

    End Sub

    Public Sub MouseLeavImg(ByVal o As Object, ByVal e As EventArgs)
        Dim tmpstring As String
        Dim tmpstring2 As String
        Dim thiscam As Integer
        Dim thisimg As Image
        Dim thiscanv As Canvas
        Dim thisholder As Canvas
        Dim thisst As ScaleTransform
        thisimg = o  'We get ths image that triggerd this event
        tmpstring2 = thisimg.Name
        thiscam = tmpstring2.Substring(tmpstring2.IndexOf("_") + 1) 'We evaluate the cam number
        tmpstring = thisimg.Name.Replace("img", "st") 'We create the scale transform name for this image
        thiscanv = thisimg.Parent
        thisholder = thiscanv.Parent
        thisst = thiscanv.FindName(tmpstring) 'We get the actual st object 
        If activecam > -1 Then
            debugtext.Text = cams(activecam).camname
        End If
        ' 49 keeps a shrinking tile above the others but below one being hovered.
        Canvas.SetZIndex(thisholder, 49) 'Set this elements z-index just below the highest

        'We create the image size altering animation 
        Dim animDuration As Duration = New Duration(TimeSpan.FromSeconds(ZoomDuration))

        'We stop any/all previous Animations
        If Not zoomIn(thiscam) Is Nothing Then
            ' Stopping zoomIn returns ScaleX/ScaleY to their base values, which a newly built
            ' zoomOut reads as its end point below.
            zoomIn(thiscam).Stop()
        End If
        'In case the element was hindled while being in an animation state
        'Next if the storyboard in question is still holds null we need to create all these elements
        'we need a storyboard, a cam number specific storyboard for all of our image animations
        '3 doubleanimations, for the scaling on both axis and for the top position
        'in the storyboard we also need the targets properties and the end positions for our objects
        If zoomOut(thiscam) Is Nothing Then
            'We are setting the zoomOut holes and target data here 
            Dim doubleanimationsx As New DoubleAnimation
            Dim doubleanimationsy As New DoubleAnimation
            Dim doubleanimationDown As New DoubleAnimation

            zoomOut(thiscam) = New Storyboard
            doubleanimationsx.Duration = animDuration
            doubleanimationsy.Duration = animDuration
            doubleanimationDown.Duration = animDuration
            zoomOut(thiscam).Duration = animDuration
            zoomOut(thiscam).Children.Add(doubleanimationsx)
            zoomOut(thiscam).Children.Add(doubleanimationsy)
            zoomOut(thiscam).Children.Add(doubleanimationDown)
            Storyboard.SetTarget(doubleanimationsx, thisst)
            Storyboard.SetTarget(doubleanimationsy, thisst)
            Storyboard.SetTarget(doubleanimationDown, thisholder)
            Storyboard.SetTargetProperty(doubleanimationsx, New PropertyPath("(ScaleTransform.ScaleX)"))
            Storyboard.SetTargetProperty(doubleanimationsy, New PropertyPath("(ScaleTransform.ScaleY)"))
            Storyboard.SetTargetProperty(doubleanimationDown, New PropertyPath("(Canvas.Top)"))

            doubleanimationsx.From = scaleUp
            doubleanimationsx.To = thisst.ScaleX
            doubleanimationsy.From = scaleUp
            doubleanimationsy.To = thisst.ScaleY
            doubleanimationDown.From = tileObjs(thiscam).y + CInt(thisimg.ActualHeight / 3)
            doubleanimationDown.To = tileObjs(thiscam).y
            Try
                thiscanv.Resources.Add("Animation" + System.Environment.TickCount.ToString + (New Random).ToString, zoomOut(thiscam))
            Catch ex As Exception
            End Try
        Else
            'The Storyboard already exists, so we stop it before it is started again
            zoomOut(thiscam).Stop()

        End If
        zoomOut(thiscam).Begin()

    End Sub

    Public Sub MouseButtonDown(ByVal sender As Object, ByVal e As EventArgs)
        Dim tmpstring As String
        Dim thisimg As Image
        Dim thiscam As Integer
        thisimg = sender
        tmpstring = thisimg.Name
        thiscam = tmpstring.Substring(tmpstring.IndexOf("_") + 1) 'We evaluate the cam number

        ' A positive WMVPort means the camera also has a Windows Media stream, so the image/stream
        ' selector is offered.
        If (cams(thiscam).WMVPort > 0) Then
            mediaselector = New MediaTypeSelector
            ' Uses the same "img_n" form, so ButtonImageClick can read the index back from the
            ' button name.
            mediaselector.bImages.Name = "img_" + thiscam.ToString
            AddHandler mediaselector.bImages.Click, AddressOf ButtonImageClick
            AddHandler mediaselector.bWMV.Click, AddressOf WMVDown
            Me.CanvasOne.Children.Add(mediaselector)
            Canvas.SetLeft(mediaselector, 2)
            Canvas.SetTop(mediaselector, 2)
            mediaselector.bImages.Background = New SolidColorBrush(Colors.Red)

        Else
            If (Me.CanvasOne.FindName("MediaSelector") IsNot Nothing) Then
                Me.CanvasOne.Children.Remove(Me.CanvasOne.FindName("MediaSelector"))
                mediaselector = Nothing
            End If
        End If
        ImageDown(thiscam)
    End Sub

    Public Sub ButtonImageClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim thisbutton As Button
        Dim tmpstring As String
        Dim thiscam As Integer
        thisbutton = sender
        tmpstring = thisbutton.Name
        thiscam = tmpstring.Substring(tmpstring.IndexOf("_") + 1)
        currentcam = thiscam
        showwmv = False

        If Not singlecam Then
            mediaselector.bImages.Background = New SolidColorBrush(Colors.Red)
            mediaselector.bWMV.Background = New SolidColorBrush(Colors.White)
        End If

        ImageDown(currentcam)
        If singlecam And cams(currentcam).WMVPort > 0 Then
            ShowWMVButton()
        End If

    End Sub

    Public Sub ImageDown(ByVal camnr As Integer)
        ' RemovePlayers must run first. initImageGrid builds a new grid only while no "imageGrid"
        ' is found in the canvas.
        imageuri = New Uri(ServerUrl + "/current" + camnr.ToString + ".jpg", UriKind.Absolute)
        RemovePlayers()
        StartWebCam(camnr)

    End Sub

    Public Sub WMVDown(ByVal sender As Object, ByVal e As System.EventArgs)
        showwmv = True
        Dim wmvhost As String
        Dim thisHeight, thisWidth As Integer
        wmvuri = New Uri(ServerUrl, UriKind.Absolute)
        'We take the host out of the server url
        wmvhost = wmvuri.Host
        ' The stream uses the host of ServerUrl with the camera's WMVPort, scheme mms and path
        ' "/;".
        wmvuri = New Uri("mms://" + wmvhost + ":" + cams(currentcam).WMVPort.ToString + "/;")
        If Not imageGrid Is Nothing Then
            Dim tmpimager As ImageReloading = imageGrid.FindName("Imager")
            ' The size is read before the image control is halted and removed, so the player takes
            ' the same size.
            thisWidth = tmpimager.ActualWidth
            thisHeight = tmpimager.ActualHeight
            tmpimager.Halt()
            If singlecam Then
                mainCanvas.Children.Remove(tmpimager)
            Else
                CanvasOne.Children.Remove(tmpimager)
            End If

        End If
        StartWMV(streamCamNr, thisWidth, thisHeight)

        If singlecam Then
            If cams(currentcam).WMVPort > 0 Then
                ShowImageButton()
            End If

        Else
            mediaselector.bImages.Background = New SolidColorBrush(Colors.White)
            mediaselector.bWMV.Background = New SolidColorBrush(Colors.Red)
        End If

    End Sub

    Public Sub StartWMV(ByVal camnr As Integer, ByVal width As Integer, ByVal height As Integer)
        Dim wmvplayer As New WMV
        wmvplayer.Media.Source = wmvuri
        wmvplayer.Media.Height = height
        wmvplayer.Media.Width = width
        wmvplayer.Media.AutoPlay = True
        ' The player goes into column 1, row 1, the cell the image control occupied.
        imageGrid.LayoutRoot.Children.Add(wmvplayer)
        Grid.SetColumn(wmvplayer, 1)
        Grid.SetRow(wmvplayer, 1)

    End Sub

    Public Sub StartWebCam(ByVal selectedcam As Integer)

        'Here is where we setup the proper image size, starting its start position etc
        fixImageSize(selectedcam)  'We fixate the right proportions, ones they are bypassed

        initImageGrid(selectedcam)   'Initialize the app interface
        CreateCam(selectedcam)     ' Setup the Timer to get the Position
        ' Set last; CreateCam gets the index through its parameter.
        currentcam = selectedcam 'activate the selected cam

    End Sub

    Public Sub RemovePlayers()
        If Not imageGrid Is Nothing Then
            ' Stop and close the VideoControl
            Dim tmpimager As ImageReloading = imageGrid.FindName("Imager")
            ' Halting the image control and stopping ptztimer ends picture reloads and position
            ' polling for the old camera.
            tmpimager.Halt()
            If singlecam Then
                mainCanvas.Children.Remove(imageGrid)
            Else
                CanvasOne.Children.Remove(imageGrid)
            End If
            imageGrid = Nothing

            ' Stop and close the webcontrol's getting position trigger
            If Not ptztimer Is Nothing Then ptztimer.Stop()
        End If
    End Sub

    Public Sub initImageGrid(ByVal selectedcam As Integer)
        ' For a Web cam, create an instance of PtzControl, set its 
        ' name and add it to the holding canvas
        ' Note that only one player image can be in the holding canvas at 
        ' any one time.
        Dim thisCanvas As Canvas
        thisCanvas = IIf(singlecam, mainCanvas, CanvasOne)

        ' Only one grid may exist at a time; when one is still present, nothing is built.
        If thisCanvas.FindName("imageGrid") Is Nothing Then
            ' Set up the debugging textbox.
            debugtext.Text = cams(selectedcam).camname
            If (singlecam) Then
                debugtext.Visibility = Windows.Visibility.Collapsed
            End If


            imageGrid = New PtzControl
            imageGrid.Name = "imageGrid"


            ' The MouseWheelHelper() requires a reference to a UIElement; 
            ' therefore, imageGrid is a better target than the WebCamControl()
            Dim mwh As New MouseWheelHelper(imageGrid)

            ' MouseWheelHelper uses a delegate to send you the delta
            ' data from Moved each time the mouse wheel is moved
            AddHandler mwh.Moved, AddressOf MouseWheel_Moved

            ' Set up the WebCamControl Instance "Imager"
            Dim newimage As New ImageReloading(cams(selectedcam), ServerUrl, cams(selectedcam).width, cams(selectedcam).height, cams(selectedcam).fps, "img_" + Str(selectedcam))
            newimage.Name = "Imager"
            imageGrid.LayoutRoot.Children.Add(newimage)
            Grid.SetColumn(newimage, 1)
            Grid.SetRow(newimage, 1)

            Dim thissize As Size
            If singlecam Then
                thissize = New Size(cams(selectedcam).width, cams(selectedcam).height)

            Else

                ' Also resizes the image control as a side effect.
                thissize = fixGridSize(selectedcam) 'This scales down the Grid that incloses our image so there is a html box around it, scale depending on host size
            End If
            ' Grid layout: column 0 tilt, column 1 image, pan slider and description, column 2
            ' zoom. Row 1 is the image, row 2 pan, row 3 description.
            If cams(selectedcam).canpt Then
                ' The horizontal and vertical slider are set up and added
                ' to the grid - their boundaries are set up and their
                ' MouseLeftButtonDown event is wired up.
                TiltVisualizer = New VLSlider
                TiltVisualizer.Name = "TiltSlider"
                ' The tilt slider always gets -tilt, here and in every later SetSlider call.
                TiltVisualizer.SetProperties(-100, 100, -cams(selectedcam).tilt)
                TiltVisualizer.Height = thissize.Height
                TiltVisualizer.SetGradient(New Point(0, 0), New Point(1, 0), 0, 1)
                imageGrid.LayoutRoot.Children.Add(TiltVisualizer)
                Grid.SetColumn(TiltVisualizer, 0)
                Grid.SetRow(TiltVisualizer, 1)
                ToolTipService.SetToolTip(TiltVisualizer, "Tilt")

                PanVisualizer = New HSlider
                PanVisualizer.Name = "PanSlider"
                PanVisualizer.SetProperties(-100, 100, cams(selectedcam).pan)
                PanVisualizer.Width = thissize.Width
                imageGrid.LayoutRoot.Children.Add(PanVisualizer)
                Grid.SetColumn(PanVisualizer, 1)
                Grid.SetRow(PanVisualizer, 2)
                ToolTipService.SetToolTip(PanVisualizer, "Pan")

            End If

            ' A zoom slider exists only when minzoom differs from maxzoom, so ZMouseDown never
            ' divides by a zero range.
            If (cams(selectedcam).minzoom <> cams(selectedcam).maxzoom) Then
                haszoom = True
                ZoomVisualizer = New VRSlider
                ZoomVisualizer.Name = "ZoomSlider"
                ' The zoom range and value are passed negated, and all later SetSlider calls pass
                ' -zoom.
                ZoomVisualizer.SetProperties(-cams(selectedcam).maxzoom, -cams(selectedcam).minzoom, -cams(selectedcam).zoom)
                ZoomVisualizer.SetGradient(New Point(0, 0), New Point(1, 0), 1, 0)
                ZoomVisualizer.Height = thissize.Height
                imageGrid.LayoutRoot.Children.Add(ZoomVisualizer)
                Grid.SetColumn(ZoomVisualizer, 2)
                Grid.SetRow(ZoomVisualizer, 1)
                ToolTipService.SetToolTip(ZoomVisualizer, "Zoom")

            End If

            ' String comparison: any non-empty description is greater than "".
            If ((cams(selectedcam).description IsNot Nothing) AndAlso (cams(selectedcam).description > "")) Then
                Dim tmptextblock As New TextBox
                tmptextblock.Text = cams(selectedcam).description
                tmptextblock.Background = New SolidColorBrush(Colors.Transparent)
                tmptextblock.IsTabStop = False
                tmptextblock.BorderThickness = New Thickness(0)
                tmptextblock.TextAlignment = TextAlignment.Left
                tmptextblock.Foreground = New SolidColorBrush(Colors.Black)
                imageGrid.LayoutRoot.Children.Add(tmptextblock)
                Grid.SetRow(tmptextblock, 3)
                Grid.SetColumn(tmptextblock, 1)
                ToolTipService.SetToolTip(tmptextblock, "Description")
            End If
            ' The grid is added after all its children are in place.
            thisCanvas.Children.Add(imageGrid)
            If (cams(selectedcam).canpt) Then
                Dim imagemoving As Grid
                imagemoving = newimage.FindName("img_" + Str(selectedcam))
                imagemoving.Cursor = Cursors.Hand
                ToolTipService.SetToolTip(imagemoving, "Click to move Cam")
            End If
            AddHandler newimage.MouseLeftButtonDown, AddressOf ImageClick
        End If
    End Sub

    Public Sub ZMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ZoomVisualizer.MouseLeftButtonDown
        Dim position As Point = e.GetPosition(sender)
        Dim ipos As Integer
        Dim zoom As Double
        ' Keeps an 8-pixel margin at each end, so the track length is ActualHeight - 16.
        ipos = CInt(position.Y)
        ipos = Math.Max(8, ipos)
        ipos = Math.Min(sender.actualheight - 8, ipos)
        ipos -= 8
        ' The top of the track gives maxzoom and the bottom minzoom. Example: height 216 (track
        ' 200), zoom 1 to 5, a click at y 108 gives ipos 100 and zoom 1 + 100 * 4 / 200 = 3.
        zoom = cams(currentcam).minzoom - (ipos - (sender.ActualHeight - 16)) / ((sender.ActualHeight - 16) / (cams(currentcam).maxzoom - cams(currentcam).minzoom))
        CType(sender, VRSlider).SetSlider(-zoom)
        zoom = Math.Min(cams(currentcam).maxzoom, zoom)
        zoom = Math.Max(cams(currentcam).minzoom, zoom)
        Me.setZoom(zoom)

    End Sub

    Public Sub PMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles PanVisualizer.MouseLeftButtonDown
        Dim position As Point = e.GetPosition(sender)
        Dim pan As Integer
        ' Maps the width onto -102..102, rounded, at most 100. On a 200-wide slider x 150 gives
        ' 204 * 0.75 - 102 = 51.
        pan = Math.Min(Math.Round((204 * (position.X / sender.ActualWidth)) - 102), 100)
        CType(sender, HSlider).SetSlider(pan)
        Me.setPan(pan)
    End Sub

    Public Sub TMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles TiltVisualizer.MouseLeftButtonDown
        Dim position As Point = e.GetPosition(sender)
        Dim tilt As Integer
        ' Top gives +100 and bottom -100. The slider itself gets -tilt.
        tilt = Math.Min(Math.Round(102 - (204 * (position.Y / sender.ActualHeight))), 100)
        tilt = Math.Max(tilt, -100)
        CType(sender, VLSlider).SetSlider(-tilt)
        Me.setTilt(tilt)
    End Sub

    Public Sub ImageClick(ByVal sender As Object, ByVal e As MouseEventArgs)


        ' The [0,0] of the DirectShow Visual (the image) is the upper
        ' left corner. The ImageClick routine uses this to compute
        ' the new PTZ camera settings. This routine assume a fixed 
        ' PTZ from  -100 to 100 for pan and tilt and zoom from 0 to max_zoom
        ' (in units of 0.1 to X.0) - the DirectShow Visual image extends from
        ' [0,0] to ([width - 1], [height - 1]). 

        ' Note that x- and y- coordinates are greater than or equal to 
        ' zero and less than the full width and height.
        Dim mousepos As Point
        Dim panx, tilty As Double
        mousepos = e.GetPosition(sender)

        ' The same mapping as the sliders: the image's left and top edges map to -102 and +102,
        ' clamped to -100..100.
        panx = Math.Min(Math.Round(204 * (mousepos.X / sender.ActualWidth) - 102), 100)
        panx = Math.Max(panx, -100)
        tilty = Math.Min(Math.Round(102 - 204 * (mousepos.Y / sender.ActualHeight)), 100)
        tilty = Math.Max(tilty, -100)

        ' If the x, y coordinates are in a small rectangle centered
        ' on the image, set them to zero.
        If ((panx < 8) AndAlso (panx > -8)) AndAlso ((tilty < 8) AndAlso (tilty > -8)) Then
            panx = 0
            tilty = 0
        End If
        setPanTilt(panx, tilty)
    End Sub

    Public Sub webclientGetPos_DownloadStringCompleted(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs) Handles webclientGetPos.DownloadStringCompleted
        ' Retrieves the pan, tilt and zoom from the server
        If (requestpostime < cams(currentcam).timestamp) Then
            'Ther are newer postions avaiable, clean this one out
            requestpostime = System.Environment.TickCount
            gettingpos = False
            ptztimer.Start()
            Exit Sub
        End If
        Dim thisresult As String
        Dim intptr As Integer
        Dim intptr2 As Integer
        Try
            thisresult = e.Result
            ' While a command is in flight the server position is not read, so the sliders do not
            ' jump back to the old position.
            If Not ismoving Then
                With cams(currentcam)
                    intptr = thisresult.IndexOf("<pan>")
                    If (intptr > -1) Then
                        'reprenset a newly found pan
                        intptr2 = thisresult.IndexOf("<"c, intptr + 5)
                        If (intptr2 > -1) Then
                            ' The text between "<pan>" and the next "<": "<pan>-20</pan>" gives
                            ' "-20". A non-numeric value throws and is swallowed, but fields
                            ' parsed before it keep their new values.
                            .pan = thisresult.Substring(intptr + 5, ((intptr2 - 5) - intptr))
                        End If
                    End If
                    intptr = thisresult.IndexOf("<tilt>")
                    If (intptr > -1) Then
                        'represent a newly found tilt
                        intptr2 = thisresult.IndexOf("<"c, intptr + 6)
                        If (intptr2 > -1) Then
                            .tilt = thisresult.Substring(intptr + 6, ((intptr2 - 6) - intptr))
                        End If
                    End If

                    intptr = thisresult.IndexOf("<zoom>")
                    If (intptr > -1) Then
                        'represent a newly found zoom
                        intptr2 = thisresult.IndexOf("<"c, intptr + 6)
                        If (intptr2 > -1) Then
                            ' Val reads up to the first character it cannot use and gives 0 when
                            ' there is no number.
                            .zoom = Val(thisresult.Substring(intptr + 6, ((intptr2 - 6) - intptr)))
                        End If
                    End If
                End With
            End If
        Catch wex As WebException
        Catch ex As Exception
        End Try

        If Not imageGrid Is Nothing Then
            Dim slider As Object = imageGrid.FindName("ZoomSlider")
            If Not ismoving Then
                If (Not slider Is Nothing) Then
                    DirectCast(slider, VRSlider).SetSlider(-cams(currentcam).zoom)
                End If
                slider = imageGrid.FindName("TiltSlider")
                If (Not slider Is Nothing) Then
                    DirectCast(slider, VLSlider).SetSlider(-cams(currentcam).tilt)
                End If
                slider = imageGrid.FindName("PanSlider")
                If (Not slider Is Nothing) Then
                    DirectCast(slider, HSlider).SetSlider(cams(currentcam).pan)
                End If

            End If
        End If
        ' The timer restarts only after a reply, so the next poll comes one second after the last
        ' answer and never overlaps it.
        gettingpos = False
        ptztimer.Start()
    End Sub

    ''' <summary>
    ''' Handles only the client currently held in webclientPositioner.
    ''' </summary>
    Public Sub webclientPositioner_DownloadStringCompleted(ByVal sender As Object, ByVal e As DownloadStringCompletedEventArgs) Handles webclientPositioner.DownloadStringCompleted
        Dim thisresult As String
        Dim stopaddress As Integer
        Dim intptr As Integer
        Dim positions() As String
        Try
            thisresult = e.Result

            'we gotthe pan/tilt
            intptr = thisresult.IndexOf("pos-")
            ' Stamped before parsing, so any poll reply still pending is dropped.
            cams(currentcam).timestamp = System.Environment.TickCount
            If (intptr > -1) Then
                Dim intptr2 As Integer
                intptr2 = thisresult.IndexOf("<"c, intptr)
                If (intptr2 > -1) Then
                    ' "pos-10,-20<" gives pan 10 and tilt -20.
                    positions = Split(thisresult.Substring(intptr + 4, ((intptr2 - 4) - intptr)), ",")
                    cams(currentcam).pan = positions(0)
                    cams(currentcam).tilt = positions(1)
                End If
            End If
            intptr = thisresult.IndexOf("zoom=")
            If (intptr > -1) Then
                ' represents a newly found zoom string
                stopaddress = thisresult.IndexOf(" ", intptr)
                If (stopaddress > -1) Then
                    ' "zoom=2.5 " gives 2.5; the value must end with a space.
                    cams(currentcam).zoom = Val(thisresult.Substring(intptr + 5, ((stopaddress - intptr) - 5)))
                End If
            End If

        Catch wex As WebException
            'if all else fails go back to old ptz
            If cams(currentcam).canpt Then cams(currentcam).canpt = False
            If haszoom Then haszoom = False
        Catch ex As Exception
            'if all else fails go back to old ptz
            If cams(currentcam).canpt Then cams(currentcam).canpt = False
            If haszoom Then haszoom = False
        End Try

        ' Reached on success and on failure, so polled positions are used again.
        ismoving = False
    End Sub

    Private Sub Page_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        '' Keep everything against the top left of the control.
        '' Supports shrinking and expanding the control by dragging
        '' at the bottom right corner of the control.
        '' Note that the calculations are relative only to the control size
        '' and have no bearing on the WebCam size.
        'This will set the newly size of our holding panel, thus making us be resized with the brower window
        mainCanvas.Width = Me.ActualWidth
        mainCanvas.Height = Me.ActualHeight

        If Not singlecam Then
            'demensions set so the resize the first canvas within
            CanvasOne.Width = Me.ActualWidth
            CanvasOne.Height = Me.ActualHeight
            CanvasZero.Width = Me.ActualWidth
            CanvasZero.Height = Me.ActualHeight

            'We need to move and start next to set the Two grey bar
            'We are setting its upper border and left border to virtual zero
            'Except for when this canvas should be in the normal position
            'Then we set it to real zero
            TwoTop = Me.ActualHeight / 6 * 5
            Canvas.SetTop(CanvasTwo, CInt(Me.ActualHeight / 6 * 5))
            CanvasTwo.Height = CInt(Me.ActualHeight / 6)
            CanvasTwo.Width = Me.ActualWidth
            RectOne.Width = Me.ActualWidth()
            RectOne.Height = CanvasOne.Height()

            RectTwo.Width = Me.ActualWidth()
            RectTwo.Height = CanvasTwo.Height()

            'Reset the Intros start position
            Canvas.SetLeft(introControl, CInt(Me.ActualWidth - introControl.Width) / 2)


            If Not tilesholder Is Nothing Then
                'Move our tile holder along the y-axis
                Canvas.SetTop(tilesholder, TwoTop - CInt((ImageHeight / 4) * 3))
            End If
        Else
            'This canvas is fully adjusted to the space it sits in
            If Not imageGrid Is Nothing Then
                imageGrid.Width = mainCanvas.ActualWidth
                imageGrid.Height = mainCanvas.ActualHeight
            End If

        End If

        'We need to redo our sliders for horizontal aling cams in case different window sizes
        If currentcam > -1 Then
            ' Called for its effect on the image control's size. The returned size is dropped, so
            ' the sliders keep their length.
            fixGridSize(currentcam)
        End If
    End Sub

    Private Sub MouseWheel_Moved(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        Dim newzoom As Double

        ' Fires each time a MouseWheel moved event is detected over
        ' the WebCamControl(). The delta value in the MouseWheelEventArgs
        ' is the number of clicks moved. Each click represents 5% of the
        ' total zoom range.
        newzoom = cams(currentcam).zoom + (e.Delta * (cams(currentcam).maxzoom - cams(currentcam).minzoom) / 20)
        newzoom = Math.Min(cams(currentcam).maxzoom, newzoom)
        newzoom = Math.Max(cams(currentcam).minzoom, newzoom)
        ' At a limit the clamp leaves zoom unchanged, and nothing is sent.
        If (newzoom <> cams(currentcam).zoom) Then
            ZoomVisualizer.SetSlider(-newzoom)
            setZoom(newzoom)
        End If
    End Sub

    Public Sub getCamsXML(ByVal t As String)
        Dim currentnr As Integer = -1
        Dim ReadMore, newSection As Boolean
        newSection = True
        ReadMore = True
        ' Throws on malformed XML; the caller reports it.
        Dim xdoc As XDocument = XDocument.Parse(t)

        ' Create an XmlReader
        Using reader As XmlReader = xdoc.CreateReader()
            reader.Read()
            ' Ends only when reader.Read returns False. The ReadElementContentAs calls already
            ' move past their element, so they do not call Read.
            While ReadMore
                Try
                    If newSection = True Then
                        Select Case reader.NodeType
                            Case XmlNodeType.Element, XmlNodeType.Text
                                ' Element names are matched without regard to case.
                                Select Case reader.Name.ToLower
                                    Case "release"
                                        release = reader.ReadElementContentAsString
                                    Case "version"
                                        version = reader.ReadElementContentAsString
                                    Case "camera"
                                        ' A camera still without a positive fps when the next
                                        ' <camera> starts has its slot reused. This is checked
                                        ' only at the next camera, so the last one is kept
                                        ' whatever its fps.
                                        If ((currentnr > -1) AndAlso (cams(currentnr).fps = 0)) Then
                                            currentnr -= 1
                                        End If
                                        currentnr += 1
                                        reader.Read() 'This only works on complete startups of new section
                                    Case "number"
                                        cams(currentnr).camnr = reader.ReadElementContentAsInt
                                    Case "name"
                                        'this, will eventually mark the beginniing of the next fest, thus if we ar reading at a end of a header we shouldnt do a thing
                                        cams(currentnr).camname = reader.ReadElementContentAsString
                                    Case "width"
                                        cams(currentnr).width = reader.ReadElementContentAsInt
                                        cams(currentnr).imagewidth = cams(currentnr).width
                                    Case "height"
                                        cams(currentnr).height = reader.ReadElementContentAsInt
                                        cams(currentnr).imageheight = cams(currentnr).height
                                    Case "wmvport"
                                        cams(currentnr).WMVPort = reader.ReadElementContentAsInt
                                    Case "pt"
                                        ' Only the exact text "True" enables pan/tilt; "true" does
                                        ' not.
                                        cams(currentnr).canpt = (reader.ReadElementContentAsString = "True")
                                    Case "zoommin"
                                        cams(currentnr).minzoom = reader.ReadElementContentAsDouble
                                    Case "zoommax"
                                        cams(currentnr).maxzoom = reader.ReadElementContentAsDouble
                                    Case "fps"
                                        cams(currentnr).fps = reader.ReadElementContentAsDouble
                                    Case "pan"
                                        cams(currentnr).pan = reader.ReadElementContentAsInt
                                    Case "tilt"
                                        cams(currentnr).tilt = reader.ReadElementContentAsInt
                                    Case "zoom"
                                        cams(currentnr).zoom = reader.ReadElementContentAsDouble
                                    Case "description"
                                        cams(currentnr).description = reader.ReadElementContentAsString
                                    Case Else
                                        ReadMore = reader.Read
                                End Select
                            Case Else
                                'any other node is skipped
                                ReadMore = reader.Read

                        End Select
                    End If
                Catch ex As IndexOutOfRangeException
                    ' A field outside the camera slots (before the first camera or past the
                    ' last slot) fails before the reader moves on, so it is skipped here.
                    ReadMore = reader.Read
                Catch ex As Exception
                End Try
            End While
        End Using

        ' The last used index, not a count: three cameras give 2, none gives -1, and more than 21
        ' give 20, the last slot.
        activecams = Math.Min(currentnr, cams.Length - 1)
        'This will stash  the activecams as an variable so the tiles will repeat properly
    End Sub

    Public Sub CreateCam(ByVal currentcam As Integer)
        ' Start requesting the pan, tilt and zoom (ptz) values
        ' for this camera, if it has any of them.

        webclientGetPos = New WebClient
        ' activecam lets MouseLeavImg restore the open camera's name after a hover.
        activecam = currentcam
        Dim sourcepos As String
        With cams(currentcam)
            If (.canpt Or (.maxzoom <> .minzoom)) Then
                sourcepos = ServerUrl & "/getpos" & .camnr & ".xml"
                webclientPositioner = New WebClient
                gettingpos = True

                ' The first poll goes out at once. gettingpos stays True until its reply, so
                ' Each_Tick skips its own request until then.
                webclientGetPos.DownloadStringAsync(New Uri(sourcepos))
                ptztimer = New DispatcherTimer
                ptztimer.Interval = New TimeSpan(0, 0, 0, 1, 0)
                ptztimer.Start()
            End If
        End With
    End Sub

    Public Sub Each_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ptztimer.Tick
        ' Stop this time for further evaluation, also the timer should always start over after an seek getpos,
        ' that way we throtle the number of request, in case of a slow server or slow backend
        ptztimer.Stop()


        If currentcam > -1 Then
            Dim sourcepos As String

            With cams(currentcam)
                If (.canpt Or (.maxzoom <> .minzoom)) Then
                    sourcepos = (ServerUrl + "/getpos" + .camnr.ToString + ".xml")
                    'we check if we already have any requests in que
                    If Not gettingpos Then
                        webclientGetPos.DownloadStringAsync(New Uri(sourcepos))
                    End If
                End If
            End With
        End If

    End Sub

    Public Sub Tile_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tiletimer.Tick
        If tilerefreshActive Then
            Exit Sub
        End If
        ' Wraps round to the first tile after the last index.
        If tilerefresh > activecams Then
            tilerefresh = 0
        End If
        ' A new client each time; the WithEvents field hands the completion handler to it.
        tilerefresher = New WebClient
        tilerefreshActive = True

        tilerefresher.OpenReadAsync(New Uri(tileObjs(tilerefresh).imgurl))

    End Sub

    Public Sub tilerefresher_OpenReadCompleted(ByVal sender As Object, ByVal e As OpenReadCompletedEventArgs) Handles tilerefresher.OpenReadCompleted
        Try
            Dim img As New BitmapImage
            img.SetSource(e.Result)
            Dim mytile As Image = tilesholder.FindName("img_" + tilerefresh.ToString)
            Dim myreflection As Image = tilesholder.FindName("imgReflection_" + tilerefresh.ToString)
            If Not mytile Is Nothing Then
                mytile.Source = img
            End If
            If Not myreflection Is Nothing Then
                myreflection.Source = img
            End If
            ' Advances only after a successful load, so a failed read is swallowed and the same
            ' tile is requested on the next tick.
            tilerefresh += 1
            tilerefreshActive = False
        Catch ex As Exception
            tilerefreshActive = False
        End Try

    End Sub

    Public Sub setPos(ByVal pan As Integer, ByVal tilt As Integer, ByVal zoom As Double)
        ' Set the position of the current camera and send an
        ' asynchronous command to set the ptz of the camera

        ' You can only call webclientPositioner.DownloadStringAsync() once - if you 
        ' try to call it again while it's still running, it will fail. Calling 
        ' webclientPositioner.CancelAsync() and then DownloadStringAsync() will often work, 
        ' but not always. The strategy (aside from fancy queues and locks) is to create 
        ' a new WebClient() each time (as is done below).
        Dim source As String
        With cams(currentcam)
            'we set the current positions with the timestaemp for when we set the positions
            'this way we will be lning out with other pictures already in que
            .pan = pan
            .tilt = tilt
            .zoom = zoom
            ' The stamp makes webclientGetPos_DownloadStringCompleted drop poll replies that
            ' arrive after this command.
            .timestamp = System.Environment.TickCount
        End With
        source = ""
        With cams(currentcam)
            If (cams(currentcam).canpt = True) Then
                ' For camera 3 at pan 10, tilt -20, zoom 2: "/pos3-10,-20,2" in the newer form,
                ' "/pos3-10,-20&zoom3-2" in the older form, and "/zoom3-2" for a zoom-only camera.
                source = ServerUrl + "/pos" & .camnr & "-" + .pan.ToString + "," + .tilt.ToString
                If (haszoom) Then
                    ' version and release come from config.xml when it has them, and are compared
                    ' as strings. The constructor defaults select the older form.
                    If (version > "3.0.2" Or release > "2009-04-06") Then
                        source = source + "," & .zoom.ToString(Globalization.CultureInfo.InvariantCulture)
                    Else
                        source = source + "&zoom" & .camnr & "-" & .zoom.ToString(Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            ElseIf (haszoom) Then
                source = ServerUrl + "/zoom" & .camnr & "-" & .zoom.ToString(Globalization.CultureInfo.InvariantCulture)
            End If
        End With
        ' Assigning here detaches the previous positioner client, so only the latest command's
        ' reply is handled.
        webclientPositioner = New WebClient
        ' A camera without pan/tilt and zoom sends nothing.
        If (source > "") Then
            webclientPositioner.DownloadStringAsync(New Uri(source))
        End If

    End Sub

    ''' <summary>
    ''' Unlike setZoom and setPanTilt, this sends even when the value is unchanged and leaves
    ''' ismoving as it is.
    ''' </summary>
    Public Sub setPan(ByVal pan As Integer)
        ' Explicitly expose the camera's pan value
        With cams(currentcam)
            .pan = pan
            setPos(.pan, .tilt, .zoom)

        End With
    End Sub

    Public Sub setTilt(ByVal tilt As Integer)
        ' Explicitly expose the camera's tilt value
        With cams(currentcam)
            .tilt = tilt
            setPos(.pan, .tilt, .zoom)
        End With
    End Sub

    Public Sub setZoom(ByVal zoom As Double)
        ' Explicitly expose the camera's zoom value
        With cams(currentcam)
            ' An unchanged value sends nothing and leaves ismoving alone.
            If .zoom <> zoom Then
                ismoving = True
                .zoom = zoom
                setPos(.pan, .tilt, .zoom)
            End If
        End With
    End Sub

    Public Sub setPanTilt(ByVal pan As Integer, ByVal tilt As Integer)
        ' Allows a simpler interface in ImageClick() when only the
        ' pan and tilt are being set
        With cams(currentcam)
            If ((.pan <> pan) Or (.tilt <> tilt)) Then
                ismoving = True
                .pan = pan
                .tilt = tilt
                setPos(.pan, .tilt, .zoom)
            End If
        End With
    End Sub

    Public Sub setPanTiltZoom(ByVal pan As Integer, ByVal tilt As Integer, ByVal zoom As Double)
        ' Allows a simpler interface to be used for setting pan, tilt and zoom
        With cams(currentcam)
            If ((.pan <> pan) Or (.tilt <> tilt) Or (.zoom <> zoom)) Then
                ismoving = True
                .pan = pan
                .tilt = tilt
                .zoom = zoom
                setPos(.pan, .tilt, .zoom)
            End If
        End With
    End Sub

    Public Sub fixImageSize(ByVal cc As Integer)

        ' At startup set width and height to the default values
        If singlecam Then
            'here we will need to bounce to illustrate the image size
            cams(cc).width = mainCanvas.ActualWidth - 20
            cams(cc).height = mainCanvas.ActualHeight - 20
        Else
            'resets current cams to basic size when startup
            cams(cc).width = cams(cc).imagewidth
            cams(cc).height = cams(cc).imageheight

            'Fixate correct width/height proportions
            While (Me.ActualWidth < cams(cc).width + 20)       ' Originally 320x240 less than 142%
                cams(cc).width -= 5
            End While

            ' If the width was changed, adjust the height to keep the proportions
            If (cams(cc).width <> cams(cc).imagewidth) Then
                cams(cc).height = ((cams(cc).imageheight / cams(cc).imagewidth) * cams(cc).width)

            End If
            Dim fittedheight As Integer = cams(cc).height 'After fixing width, stash height tomporary so we can compare it after firxing our height

            ' The image plus the 80-pixel strip must fit in 4/5 of the height: 600 gives 480, so
            ' 435 shrinks to 400 and width becomes 640 / 480 * 400, about 533.
            While (CInt(Me.ActualHeight / 5 * 4) < cams(cc).height + ImageHeight)    ' Originally 320x240 less than 142%
                cams(cc).height -= 5
            End While


            ' If the height was changed, adjust the width to keep the proportions
            If (cams(cc).height <> fittedheight) Then
                cams(cc).width = ((cams(cc).imagewidth / cams(cc).imageheight) * cams(cc).height)

            End If


        End If

    End Sub

    Public Function fixGridSize(ByVal thiscam As Integer) As Size
        Dim newwidth, newheight As Integer
        Dim changed As Boolean
        'We need to test if this cam should be bigger or smaller
        newwidth = cams(thiscam).width
        newheight = cams(thiscam).height
        ' Grows by 1.2 while 1.5 times the size still fits. A 320x240 camera in a 1000 by 600
        ' canvas gives 384x288, then 461x346, and stops there, because 346 * 1.5 is not below 480.
        While (((newwidth * 1.5) < (Me.ActualWidth - (cams(thiscam).width / 2))) And ((newheight * 1.5) < (CanvasOne.Height - (cams(thiscam).height / 2))))
            ' Get bigger
            newwidth *= 1.2
            newheight *= 1.2

            changed = True
        End While
        If Not changed Then
            ' Shrinks only when nothing grew above.
            While (((newwidth / 1.2) > (Me.ActualWidth + (cams(thiscam).width / 2))) And ((newheight / 1.2) > (CanvasOne.Height + (cams(thiscam).height / 2))))
                ' If image gets smaller due to resize of browser windows give smaller image
                newwidth /= 1.5
                newheight /= 1.5

                changed = True
            End While
        End If

        ' Capped at twice the configured size plus 20: 240 high gives 500 at most, with width set
        ' from imagewidth the same way.
        If ((newheight) > ((cams(thiscam).imageheight * 2) + 20)) Then
            ' We can't be larger than the originalimage
            newheight = ((cams(thiscam).imageheight * 2) + 20)
            newwidth = ((cams(thiscam).imagewidth * 2) + 20)
            changed = True
        End If


        If changed Then
            ' Requires imageGrid to be set.
            Dim tmpVideoControl As ImageReloading = imageGrid.FindName("Imager")
            If Not tmpVideoControl Is Nothing Then
                tmpVideoControl.SetSize(newwidth, newheight)
            End If

        End If

        Return New Size(newwidth, newheight)

    End Function

    Public Sub RemoveIntro()
        ' Set before anything else. Callers check introdone, so the fixed resource key "Animation"
        ' is added only once; a second Add with the same key would throw.
        introdone = True
        ' Create the animation
        Dim fadeDuration As Duration = New Duration(TimeSpan.FromSeconds(25))

        Dim introstoryboard As Storyboard = New Storyboard()
        Dim fadeAnimation As DoubleAnimation = New DoubleAnimation()

        fadeAnimation.Duration = fadeDuration
        introstoryboard.Duration = fadeDuration
        introstoryboard.Children.Add(fadeAnimation)
        Storyboard.SetTarget(fadeAnimation, introControl)
        Storyboard.SetTargetProperty(fadeAnimation, New PropertyPath("(Opacity)"))

        fadeAnimation.From = 1
        fadeAnimation.To = 0

        ' Keep the storyboard in the resources of the canvas
        CanvasOne.Resources.Add("Animation", introstoryboard)

        ' Start the animation
        introstoryboard.Begin()
    End Sub


    Public Sub doFade(ByVal o As Object, ByVal seconds As Integer)
        If CanvasOne.FindName("Animation" + o.name.ToString) IsNot Nothing Then
            CanvasOne.Children.Remove(CanvasOne.FindName("Animation" + o.name.ToString))
        End If
        Dim fadeDuration As Duration = New Duration(TimeSpan.FromSeconds(seconds))
        Dim introstoryboard As Storyboard = New Storyboard()
        Dim fadeAnimation As DoubleAnimation = New DoubleAnimation()

        fadeAnimation.Duration = fadeDuration
        introstoryboard.Duration = fadeDuration
        introstoryboard.Children.Add(fadeAnimation)
        Storyboard.SetTarget(fadeAnimation, o)
        Storyboard.SetTargetProperty(fadeAnimation, New PropertyPath("(Opacity)"))

        fadeAnimation.From = 1
        fadeAnimation.To = 0

        ' Keep the storyboard in the resources of the canvas
        CanvasOne.Resources.Add("Animation" + o.name.ToString, introstoryboard)

        ' Start the animation
        introstoryboard.Begin()
    End Sub

    Public Sub ShowWMVButton()
        ' Removing first lets the Add succeed when buttonCanvas is already a child, and puts it
        ' last so it draws above the image.
        imageGrid.LayoutRoot.Children.Remove(imageGrid.buttonCanvas)
        imageGrid.LayoutRoot.Children.Add(imageGrid.buttonCanvas)

        AddHandler imageGrid.WMVbutton.Click, AddressOf WMVDown
        imageGrid.WMVbutton.Visibility = Windows.Visibility.Visible
        ToolTipService.SetToolTip(imageGrid.WMVbutton, "Click here to switch to the Windows Media Stream")
        imageGrid.Imagebutton.Visibility = Windows.Visibility.Collapsed

        ' The button stays available for 20 seconds; buttontimer_Tick then hides it and removes
        ' its handler.
        If Not buttontimer Is Nothing Then buttontimer.Stop()
        buttontimer = New DispatcherTimer
        buttontimer.Interval = New TimeSpan(0, 0, 20)
        buttontimer.Start()
    End Sub

    Public Sub ShowImageButton()
        imageGrid.LayoutRoot.Children.Remove(imageGrid.buttonCanvas)
        imageGrid.LayoutRoot.Children.Add(imageGrid.buttonCanvas)
        ' The "img_n" form lets ButtonImageClick read the camera index from the button.
        imageGrid.Imagebutton.Name = "img_" + currentcam.ToString
        AddHandler imageGrid.Imagebutton.Click, AddressOf ButtonImageClick
        imageGrid.Imagebutton.Visibility = Windows.Visibility.Visible
        ToolTipService.SetToolTip(imageGrid.Imagebutton, "Click here to switch to the Image Stream")
        imageGrid.WMVbutton.Visibility = Windows.Visibility.Collapsed
        If Not buttontimer Is Nothing Then buttontimer.Stop()
        buttontimer = New DispatcherTimer
        buttontimer.Interval = New TimeSpan(0, 0, 20)
        buttontimer.Start()
    End Sub

    Private Sub buttontimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttontimer.Tick
        buttontimer.Stop()
        ' The grid can be gone if another camera was opened meanwhile.
        If imageGrid Is Nothing Then
            Exit Sub
        End If
        Try
            RemoveHandler imageGrid.WMVbutton.Click, AddressOf WMVDown
            imageGrid.WMVbutton.Visibility = Windows.Visibility.Collapsed
            ToolTipService.SetToolTip(imageGrid.WMVbutton, "")
            RemoveHandler imageGrid.Imagebutton.Click, AddressOf ButtonImageClick
            imageGrid.Imagebutton.Visibility = Windows.Visibility.Collapsed
            ToolTipService.SetToolTip(imageGrid.Imagebutton, "")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Page_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If currentcam < 0 Then Exit Sub
        Dim allowMove As Boolean = False
        ' Each key press moves 10 on the -100..100 scale.
        Dim thismove As Double = 10
        ' allows the user to move the cam with the arrow keys, center it with Home
        ' and zoom with the numpad keys *, - and +
        Dim tmpx, tmpy, tmpz, tmpzoomstep As Double
        With cams(currentcam)
            tmpx = .pan
            tmpy = .tilt
            tmpz = .zoom
            ' Ten steps cover the zoom range: zoom 1 to 5 steps by 0.4. Multiply jumps to minzoom.
            tmpzoomstep = (.maxzoom - .minzoom) / 10
            If .canpt Then

                Select Case e.Key
                    Case Key.Up
                        If tmpy < 100 Then
                            tmpy = Math.Min(100, tmpy + thismove)
                            allowMove = True
                        End If
                    Case Key.Down
                        If tmpy > -100 Then
                            tmpy = Math.Max(-100, tmpy - thismove)
                            allowMove = True
                        End If
                    Case Key.Left
                        If tmpx > -100 Then
                            tmpx = Math.Max(-100, tmpx - thismove)
                            allowMove = True
                        End If
                    Case Key.Right
                        If tmpx < 100 Then
                            tmpx = Math.Min(100, tmpx + thismove)
                            allowMove = True
                        End If
                    Case Key.Home
                        allowMove = True
                        tmpx = 0
                        tmpy = 0
                End Select
            End If
            If .maxzoom <> .minzoom Then
                Select Case e.Key
                    Case Key.Multiply
                        If tmpz <> .minzoom Then
                            tmpz = .minzoom
                            allowMove = True
                        End If
                    Case Key.Subtract
                        If tmpz > .minzoom Then
                            tmpz = Math.Max(.minzoom, tmpz - tmpzoomstep)
                            allowMove = True
                        End If
                    Case Key.Add
                        If tmpz < .maxzoom Then
                            tmpz = Math.Min(.maxzoom, tmpz + tmpzoomstep)
                            allowMove = True
                        End If
                End Select
            End If

            If allowMove Then
                ' pan and tilt are passed as Integer, so the Double values are converted here.
                setPanTiltZoom(tmpx, tmpy, tmpz)
            End If
        End With
    End Sub
#End Region

End Class

' Stand-in for the Silverlight plug-in: starts an application with the page's initParams, works its
' dispatcher queue, runs the layout pass that raises SizeChanged, delivers the host's input
' commands and dumps the element tree. The host program and the tests both drive this class.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class SilverlightPlugin
    Friend Shared Width As Double
    Friend Shared Height As Double
    Friend Shared Output As TextWriter = Console.Out
    ''' <summary>When set, a wait skips idle time up to the next timer instead of sleeping.</summary>
    Public Shared Fast As Boolean
    Private Shared lastSizes As New Dictionary(Of FrameworkElement, Size)
    Private ReadOnly dispatcher As Dispatcher
    Public ReadOnly Property App As Application

    ''' <summary>
    ''' initParams as the page gives them ("key=value,key=value"); source is the plug-in's URI.
    ''' </summary>
    Public Sub New(createApp As Func(Of Application), initParams As String, source As Uri, width As Double, height As Double, output As TextWriter)
        SilverlightPlugin.Width = width
        SilverlightPlugin.Height = height
        SilverlightPlugin.Output = output
        lastSizes.Clear()
        Deployment.Current = New Deployment
        dispatcher = Deployment.Current.Dispatcher
        SynchronizationContext.SetSynchronizationContext(New DispatcherSynchronizationContext(dispatcher))
        Dim params As New Dictionary(Of String, String)
        For Each pair In initParams.Split(","c, StringSplitOptions.RemoveEmptyEntries)
            Dim kv As String() = pair.Split("="c, 2)
            params(kv(0).Trim()) = If(kv.Length > 1, kv(1).Trim(), "")
        Next
        _App = createApp()
        App.Host.Source = source
        Run(Sub() App.RaiseStartup(New StartupEventArgs(params)))
    End Sub

    ''' <summary>Runs one command of the host and then works the queue until it is idle.</summary>
    Public Sub Execute(line As String)
        Dim words As String() = line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Settle()
        Select Case words(0)
            Case "enter", "leave", "click", "wheel"
                Dim element As FrameworkElement = Find(words(1))
                If element Is Nothing Then
                    Output.WriteLine("no element " & words(1))
                    Return
                End If
                Output.WriteLine(words(0) & " " & Describe(element))
                Run(Sub() Deliver(words, element))
            Case "key"
                Output.WriteLine(line.Trim())
                Run(Sub() App.RootVisual.RaiseInput("key", New KeyEventArgs([Enum].Parse(GetType(Key), words(1)))))
            Case "resize"
                Output.WriteLine(line.Trim())
                Width = Double.Parse(words(1))
                Height = Double.Parse(words(2))
                Run(Sub()
                    End Sub)
            Case "wait"
                Wait(Double.Parse(words(1)))
            Case "dump"
                Dump(App.RootVisual, 0)
            Case Else
                Output.WriteLine("unknown command " & words(0))
        End Select
        Settle()
    End Sub

    ''' <summary>Works the queue and the timers for the given time, as the plug-in runs on.</summary>
    Public Sub Wait(milliseconds As Double)
        Dim until As TimeSpan = dispatcher.Now() + TimeSpan.FromMilliseconds(milliseconds)
        While dispatcher.Now() < until
            If WorkOne() Then Continue While
            Dim due As TimeSpan = dispatcher.NextDue()
            Dim gap As TimeSpan = If(due < until, due, until) - dispatcher.Now()
            If Fast AndAlso dispatcher.Idle AndAlso gap > TimeSpan.Zero Then dispatcher.Skipped += gap Else dispatcher.Signal.WaitOne(Clamp(gap))
        End While
    End Sub

    ''' <summary>Raises Exit, as when the page is left.</summary>
    Public Sub Quit()
        Run(Sub() App.RaiseExit())
    End Sub

    Private Shared Sub Deliver(words As String(), element As FrameworkElement)
        Select Case words(0)
            Case "enter", "leave"
                element.RaiseInput(words(0), New MouseEventArgs(New Point))
            Case "click"
                If TypeOf element Is Button Then
                    CType(element, Button).RaiseClick()
                    Return
                End If
                Dim e As New MouseButtonEventArgs(If(words.Length > 3, New Point(Double.Parse(words(2)), Double.Parse(words(3))), New Point))
                Bubble(element, "click", e, Function() e.Handled)
            Case "wheel"
                Dim e As New MouseWheelEventArgs(Integer.Parse(words(2)))
                Bubble(element, "wheel", e, Function() e.Handled)
        End Select
    End Sub

    ''' <summary>Raises the event on element and up through its parents until one handles it.</summary>
    Private Shared Sub Bubble(element As FrameworkElement, kind As String, e As EventArgs, handled As Func(Of Boolean))
        While element IsNot Nothing AndAlso Not handled()
            element.RaiseInput(kind, e)
            element = TryCast(element.Parent, FrameworkElement)
        End While
    End Sub

    ''' <summary>Works queued calls and due timers until nothing is queued and no request runs.</summary>
    Public Sub Settle()
        Dim limit As TimeSpan = dispatcher.Now() + TimeSpan.FromSeconds(10)
        While dispatcher.Now() < limit
            If Not WorkOne() Then
                If dispatcher.Idle Then Return
                dispatcher.Signal.WaitOne(Clamp(dispatcher.NextDue() - dispatcher.Now()))
            End If
        End While
    End Sub

    Private Shared Function Clamp(gap As TimeSpan) As TimeSpan
        Return If(gap < TimeSpan.Zero, TimeSpan.Zero, If(gap > TimeSpan.FromMilliseconds(50), TimeSpan.FromMilliseconds(50), gap))
    End Function

    Private Function WorkOne() As Boolean
        Dim work As Action = dispatcher.NextWork()
        If work Is Nothing Then Return False
        Run(work)
        Return True
    End Function

    ''' <summary>
    ''' Runs one call and the layout pass after it. An exception that escapes goes to
    ''' Application.UnhandledException; unhandled there, it ends the plug-in.
    ''' </summary>
    Private Sub Run(work As Action)
        Try
            work()
            Layout()
        Catch ex As Exception When TypeOf ex IsNot PluginEndedException
            Dim e As New ApplicationUnhandledExceptionEventArgs(ex)
            App.RaiseUnhandledException(e)
            If Not e.Handled Then Throw New PluginEndedException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raises SizeChanged, parents first, on each element of the root's tree whose actual size
    ''' differs from the last pass; again while handlers change sizes.
    ''' </summary>
    Private Sub Layout()
        For pass As Integer = 1 To 20
            Dim sizes As New Dictionary(Of FrameworkElement, Size)
            Dim changed As Boolean = False
            Visit(TryCast(App.RootVisual, FrameworkElement), sizes, changed)
            lastSizes = sizes
            If Not changed Then Return
        Next
    End Sub

    Private Shared Sub Visit(element As FrameworkElement, sizes As Dictionary(Of FrameworkElement, Size), ByRef changed As Boolean)
        If element Is Nothing Then Return
        Dim now As New Size(element.ActualWidth, element.ActualHeight)
        Dim before As Size
        lastSizes.TryGetValue(element, before)
        sizes(element) = now
        If now.Width <> before.Width OrElse now.Height <> before.Height Then
            changed = True
            element.RaiseSizeChanged(New SizeChangedEventArgs)
        End If
        For Each child In element.VisualChildren().ToArray()
            Visit(child, sizes, changed)
        Next
    End Sub

    ''' <summary>
    ''' The first element in the tree whose current Name is name ("Type:name" also checks the
    ''' type), else one that a name table knows by that name.
    ''' </summary>
    Public Function Find(name As String) As FrameworkElement
        Dim typeName As String = Nothing
        If name.Contains(":"c) Then
            typeName = name.Split(":"c)(0)
            name = name.Split(":"c)(1)
        End If
        Dim all As List(Of FrameworkElement) = Elements(App.RootVisual).Where(Function(e) typeName Is Nothing OrElse e.GetType().Name = typeName).ToList()
        Dim found As FrameworkElement = all.FirstOrDefault(Function(e) e.Name = name)
        If found IsNot Nothing Then Return found
        Return all.FirstOrDefault(Function(e) all.Any(Function(o) o.NameTable IsNot Nothing AndAlso o.NameTable.ContainsKey(name) AndAlso o.NameTable(name) Is e))
    End Function

    Private Shared Iterator Function Elements(element As FrameworkElement) As IEnumerable(Of FrameworkElement)
        Yield element
        For Each child In element.VisualChildren()
            For Each e In Elements(child)
                Yield e
            Next
        Next
    End Function

    Private Shared Function Describe(element As FrameworkElement) As String
        Return element.GetType().Name & If(element.Name = "", "", " " & element.Name)
    End Function

    Private Shared Sub Dump(element As FrameworkElement, depth As Integer)
        Dim line As String = New String(" "c, depth * 2) & Describe(element) &
            $" @{Canvas.GetLeft(element)},{Canvas.GetTop(element)} {element.ActualWidth}x{element.ActualHeight}"
        If element.Visibility <> Visibility.Visible Then line &= " Visibility=" & element.Visibility.ToString()
        If element.Opacity <> 1 Then line &= " Opacity=" & element.Opacity
        If element.Values.ContainsKey(Canvas.ZIndexProperty) Then line &= " ZIndex=" & element.GetValue(Canvas.ZIndexProperty)
        Dim scale As ScaleTransform = TryCast(element.RenderTransform, ScaleTransform)
        If element.RenderTransform IsNot Nothing AndAlso TypeOf element.RenderTransform Is TransformGroup Then
            scale = CType(element.RenderTransform, TransformGroup).Children.OfType(Of ScaleTransform)().FirstOrDefault()
        End If
        If scale IsNot Nothing Then line &= $" Scale={scale.ScaleX},{scale.ScaleY}"
        If TypeOf element Is TextBox Then line &= " Text=""" & CType(element, TextBox).Text & """"
        If TypeOf element Is Image Then
            Dim source As BitmapImage = TryCast(CType(element, Image).Source, BitmapImage)
            If source IsNot Nothing Then line &= " Source=" & If(source.Bytes IsNot Nothing, source.Bytes.Length & " bytes", source.UriSource?.ToString())
        End If
        If TypeOf element Is MediaElement Then line &= " Media=" & CType(element, MediaElement).Source?.ToString()
        Dim tip As Object = element.GetValue(ToolTipService.ToolTipProperty)
        If tip IsNot Nothing AndAlso tip.ToString() <> "" Then line &= " ToolTip=""" & tip.ToString() & """"
        Output.WriteLine(line)
        For Each child In element.VisualChildren()
            Dump(child, depth + 1)
        Next
    End Sub
End Class

''' <summary>An exception that Application.UnhandledException left unhandled ended the plug-in.</summary>
Public Class PluginEndedException
    Inherits Exception
    Public Sub New(inner As Exception)
        MyBase.New("Unhandled error in the application: " & inner.Message, inner)
    End Sub
End Class

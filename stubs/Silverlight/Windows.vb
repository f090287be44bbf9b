' Stand-in for the Silverlight runtime (System.Windows): only what LorbeTro uses. It draws nothing;
' sizes, the element tree, names and events behave as the README's stand-in section describes.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Threading

Namespace System.Windows

    Public Enum Visibility
        Visible
        Collapsed
    End Enum

    Public Enum TextAlignment
        Center
        Left
        Right
    End Enum

    Public Structure Point
        Public Property X As Double
        Public Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Size
        Public Property Width As Double
        Public Property Height As Double
        Public Sub New(width As Double, height As Double)
            Me.Width = width
            Me.Height = height
        End Sub
    End Structure

    ''' <summary>
    ''' Holds only the uniform length and exposes no Left, Top, Right or Bottom, unlike
    ''' Silverlight's Thickness, whose four sides can each be read and set.
    ''' </summary>
    Public Structure Thickness
        Private ReadOnly uniformLength As Double
        Public Sub New(uniformLength As Double)
            Me.uniformLength = uniformLength
        End Sub
    End Structure

    ''' <summary>
    ''' Holds only a TimeSpan, whereas Silverlight's Duration also offers Automatic, Forever and
    ''' HasTimeSpan, none of which this stub has.
    ''' </summary>
    Public Structure Duration
        Public ReadOnly Property TimeSpan As TimeSpan
        Public Sub New(timeSpan As TimeSpan)
            Me.TimeSpan = timeSpan
        End Sub
    End Structure

    Public Class PropertyPath
        Public ReadOnly Property Path As String
        Public Sub New(path As String)
            Me.Path = path
        End Sub
    End Class

    Public Class DependencyProperty
        Friend ReadOnly DefaultValue As Object
        Friend Sub New(defaultValue As Object)
            Me.DefaultValue = defaultValue
        End Sub
    End Class

    Public Class DependencyObject
        Friend ReadOnly Values As New Dictionary(Of DependencyProperty, Object)

        Public Function GetValue(dp As DependencyProperty) As Object
            Dim value As Object = Nothing
            Return If(Values.TryGetValue(dp, value), value, dp.DefaultValue)
        End Function

        Public Sub SetValue(dp As DependencyProperty, value As Object)
            Values(dp) = value
        End Sub
    End Class

    Public Class RoutedEventArgs
        Inherits EventArgs
    End Class

    Public Class SizeChangedEventArgs
        Inherits RoutedEventArgs
    End Class

    Public Class UIElement
        Inherits DependencyObject

        Public Property Visibility As Visibility
        Public Property Opacity As Double = 1
        Public Property OpacityMask As Brush
        Public Property RenderTransform As Transform

        Public Event MouseEnter(sender As Object, e As MouseEventArgs)
        Public Event MouseLeave(sender As Object, e As MouseEventArgs)
        Public Event MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Public Event MouseWheel(sender As Object, e As MouseWheelEventArgs)
        Public Event KeyDown(sender As Object, e As KeyEventArgs)

        ''' <summary>Raises one of the input events; only button down and wheel bubble.</summary>
        Friend Sub RaiseInput(kind As String, e As EventArgs)
            Select Case kind
                Case "enter"
                    RaiseEvent MouseEnter(Me, e)
                Case "leave"
                    RaiseEvent MouseLeave(Me, e)
                Case "click"
                    RaiseEvent MouseLeftButtonDown(Me, e)
                Case "wheel"
                    RaiseEvent MouseWheel(Me, e)
                Case "key"
                    RaiseEvent KeyDown(Me, e)
            End Select
        End Sub
    End Class

    Public Class FrameworkElement
        Inherits UIElement

        Private nameValue As String = ""
        Public Property Name As String
            Get
                Return nameValue
            End Get
            Set(value As String)
                nameValue = If(value, "")
            End Set
        End Property
        Public Property Width As Double = Double.NaN
        Public Property Height As Double = Double.NaN
        Public Property Cursor As Cursor
        Public ReadOnly Property Resources As New Dictionary(Of Object, Object)
        Public Property Parent As DependencyObject
        ''' <summary>The x:Name table of a root loaded from XAML, else Nothing.</summary>
        Friend NameTable As Dictionary(Of String, Object)

        Public Event SizeChanged(sender As Object, e As SizeChangedEventArgs)

        ''' <summary>
        ''' This stub works the size out when asked. The root visual reports the plug-in's size, an
        ''' element with a set Width returns that Width, and any other element returns its widest
        ''' visual child's value, or 0 if it has none. In Silverlight, ActualWidth comes from a
        ''' layout pass and stays 0 until one has run.
        ''' </summary>
        Public ReadOnly Property ActualWidth As Double
            Get
                Return Measure(True)
            End Get
        End Property

        Public ReadOnly Property ActualHeight As Double
            Get
                Return Measure(False)
            End Get
        End Property

        Private Function Measure(wide As Boolean) As Double
            If Application.Current IsNot Nothing AndAlso Application.Current.RootVisual Is Me Then
                Return If(wide, SilverlightPlugin.Width, SilverlightPlugin.Height)
            End If
            Dim own As Double = If(wide, Width, Height)
            If Not Double.IsNaN(own) Then Return own
            Dim largest As Double = 0
            For Each child In VisualChildren()
                largest = Math.Max(largest, child.Measure(wide))
            Next
            Return largest
        End Function

        Friend Overridable Function VisualChildren() As IEnumerable(Of FrameworkElement)
            Return Array.Empty(Of FrameworkElement)()
        End Function

        Friend Sub RaiseSizeChanged(e As SizeChangedEventArgs)
            RaiseEvent SizeChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Looks the name up in the nearest name table above, then walks that owner's subtree by
        ''' current names without entering other loaded roots.
        ''' </summary>
        Public Function FindName(name As String) As Object
            Dim owner As FrameworkElement = Me
            While owner.NameTable Is Nothing AndAlso TypeOf owner.Parent Is FrameworkElement
                owner = owner.Parent
            End While
            Dim found As Object = Nothing
            If owner.NameTable IsNot Nothing AndAlso owner.NameTable.TryGetValue(name, found) Then Return found
            Return WalkForName(owner, name, True)
        End Function

        Private Shared Function WalkForName(element As FrameworkElement, name As String, isOwner As Boolean) As Object
            If element.Name = name Then Return element
            If Not isOwner AndAlso element.NameTable IsNot Nothing Then Return Nothing
            For Each child In element.VisualChildren()
                Dim found As Object = WalkForName(child, name, False)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function
    End Class

    Public Class StartupEventArgs
        Inherits EventArgs
        Public ReadOnly Property InitParams As IDictionary(Of String, String)
        Friend Sub New(initParams As IDictionary(Of String, String))
            Me.InitParams = initParams
        End Sub
    End Class

    Public Class ApplicationUnhandledExceptionEventArgs
        Inherits EventArgs
        Public ReadOnly Property ExceptionObject As Exception
        Public Property Handled As Boolean
        Friend Sub New(ex As Exception)
            ExceptionObject = ex
        End Sub
    End Class

    Public Class Application
        Public Shared Property Current As Application
        Public Property RootVisual As UIElement
        Public ReadOnly Property Host As New SilverlightHost

        Public Event Startup(sender As Object, e As StartupEventArgs)
        Public Event [Exit](sender As Object, e As EventArgs)
        Public Event UnhandledException(sender As Object, e As ApplicationUnhandledExceptionEventArgs)

        Public Sub New()
            Current = Me
        End Sub

        Friend Sub RaiseStartup(e As StartupEventArgs)
            RaiseEvent Startup(Me, e)
        End Sub

        Friend Sub RaiseExit()
            RaiseEvent [Exit](Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseUnhandledException(e As ApplicationUnhandledExceptionEventArgs)
            RaiseEvent UnhandledException(Me, e)
        End Sub

        ''' <summary>Fills component from "/Assembly;component/X.xaml" embedded in that assembly.</summary>
        Public Shared Sub LoadComponent(component As Object, resourceLocator As Uri)
            Dim parts As String() = resourceLocator.OriginalString.TrimStart("/"c).Split(";component/")
            Dim asm = AppDomain.CurrentDomain.GetAssemblies().First(Function(a) a.GetName().Name = parts(0))
            Using stream = asm.GetManifestResourceStream(parts(1))
                Markup.XamlReader.Build(XDocument.Load(stream).Root, component)
            End Using
        End Sub
    End Class

    Public Class Deployment
        Public Shared Property Current As Deployment
        Public ReadOnly Property Dispatcher As New Dispatcher
    End Class

End Namespace

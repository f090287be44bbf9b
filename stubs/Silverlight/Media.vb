' Stand-in for the Silverlight runtime (System.Windows.Media, .Imaging and .Animation): only what
' LorbeTro uses. Brushes and transforms are plain values, images keep their URI or bytes, and a
' storyboard jumps straight to its end values: no timing is rendered.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows.Controls

Namespace System.Windows.Media

    Public Structure Color
        Public Property A As Byte
        Public Property R As Byte
        Public Property G As Byte
        Public Property B As Byte
        Public Shared Function FromArgb(a As Byte, r As Byte, g As Byte, b As Byte) As Color
            Return New Color With {.A = a, .R = r, .G = g, .B = b}
        End Function
    End Structure

    Public NotInheritable Class Colors
        ''' <summary>
        ''' Only four colors exist here; Silverlight's Colors also has others, such as Blue, Green
        ''' and Yellow.
        ''' </summary>
        Public Shared ReadOnly Property Black As Color = Color.FromArgb(255, 0, 0, 0)
        Public Shared ReadOnly Property Red As Color = Color.FromArgb(255, 255, 0, 0)
        Public Shared ReadOnly Property Transparent As Color = Color.FromArgb(0, 255, 255, 255)
        Public Shared ReadOnly Property White As Color = Color.FromArgb(255, 255, 255, 255)
    End Class

    Public Class Brush
        Inherits DependencyObject
    End Class

    Public Class SolidColorBrush
        Inherits Brush
        Public Property Color As Color
        Public Sub New()
        End Sub
        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class

    Public Class ImageBrush
        Inherits Brush
        Public Property ImageSource As ImageSource
    End Class

    Public Class GradientStop
        Inherits DependencyObject
        Public Property Color As Color
        Public Property Offset As Double
    End Class

    Public Class LinearGradientBrush
        Inherits Brush
        Public Property StartPoint As Point
        Public Property EndPoint As Point = New Point(1, 1)
        Public ReadOnly Property GradientStops As New Collection(Of GradientStop)
    End Class

    Public Class Transform
        Inherits DependencyObject
    End Class

    Public Class ScaleTransform
        Inherits Transform
        Public Property ScaleX As Double = 1
        Public Property ScaleY As Double = 1
        Public Property CenterX As Double
        Public Property CenterY As Double
    End Class

    Public Class TransformGroup
        Inherits Transform
        Public ReadOnly Property Children As New Collection(Of Transform)
    End Class

    Public Enum Stretch
        None
        Fill
        Uniform
        UniformToFill
    End Enum

    Public Class ImageSource
        Inherits DependencyObject
    End Class

End Namespace

Namespace System.Windows.Media.Imaging

    Public Class BitmapImage
        Inherits ImageSource
        Public Property UriSource As Uri
        ''' <summary>The bytes read by SetSource; nothing is decoded.</summary>
        Friend Bytes As Byte()

        Public Sub New()
        End Sub

        Public Sub New(uriSource As Uri)
            Me.UriSource = uriSource
        End Sub

        ''' <summary>
        ''' Silverlight decodes the stream into a bitmap here; this copy accepts any bytes.
        ''' </summary>
        Public Sub SetSource(streamSource As Stream)
            Using copy As New MemoryStream
                streamSource.CopyTo(copy)
                Bytes = copy.ToArray()
            End Using
        End Sub
    End Class

End Namespace

Namespace System.Windows.Media.Animation

    Public Class Timeline
        Inherits DependencyObject
        Public Property Duration As Duration
        Friend Target As DependencyObject
        Friend TargetProperty As PropertyPath
    End Class

    Public Class DoubleAnimation
        Inherits Timeline
        Public Property From As Double?
        Public Property [To] As Double?
    End Class

    Public Class Storyboard
        Inherits Timeline
        Public ReadOnly Property Children As New Collection(Of Timeline)
        Private saved As List(Of Double)

        Public Shared Sub SetTarget(element As Timeline, value As DependencyObject)
            element.Target = value
        End Sub

        Public Shared Sub SetTargetProperty(element As Timeline, path As PropertyPath)
            element.TargetProperty = path
        End Sub

        ''' <summary>Sets each animation's target to its To value at once.</summary>
        Public Sub Begin()
            Dim before As New List(Of Double)
            For Each animation As DoubleAnimation In Children
                before.Add(Access(animation, Nothing))
                ' From and Duration are never read; Silverlight runs the value from From, or from
                ' the current value, to To over Duration.
                If animation.To.HasValue Then Access(animation, animation.To.Value)
            Next
            saved = before
        End Sub

        ''' <summary>Puts back the values the targets had before Begin.</summary>
        Public Sub [Stop]()
            If saved Is Nothing Then Return
            For i As Integer = 0 To Children.Count - 1
                Access(Children(i), saved(i))
            Next
            saved = Nothing
        End Sub

        ''' <summary>Reads, or with a value writes, a path such as (Opacity) or (Canvas.Top).</summary>
        Private Shared Function Access(animation As Timeline, value As Double?) As Double
            Dim path As String() = animation.TargetProperty.Path.Trim("("c, ")"c).Split("."c)
            Dim target As DependencyObject = animation.Target
            If path(0) = "Canvas" Then
                Dim dp As DependencyProperty = If(path(1) = "Left", Canvas.LeftProperty, Canvas.TopProperty)
                If value.HasValue Then target.SetValue(dp, value.Value)
                Return target.GetValue(dp)
            End If
            ' Only the last name in the path is looked up, on the target itself; Silverlight
            ' follows each step of a path such as
            ' (UIElement.RenderTransform).(ScaleTransform.ScaleX).
            Dim member = target.GetType().GetProperty(path(path.Length - 1))
            If value.HasValue Then member.SetValue(target, value.Value)
            Return member.GetValue(target)
        End Function
    End Class

End Namespace

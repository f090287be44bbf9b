' Stand-in for the Silverlight runtime (System.Windows.Input, .Browser and .Interop): only what
' LorbeTro uses. Input arrives from SilverlightPlugin's commands; page script goes to its output.
Namespace System.Windows.Input

    Public Enum Key
        Left
        Up
        Right
        Down
        Home
        Multiply
        Add
        Subtract
    End Enum

    Public Class KeyEventArgs
        Inherits RoutedEventArgs
        Public ReadOnly Property Key As Key
        Public Property Handled As Boolean
        Friend Sub New(key As Key)
            Me.Key = key
        End Sub
    End Class

    Public Class MouseEventArgs
        Inherits RoutedEventArgs
        Private ReadOnly position As Point
        Friend Sub New(position As Point)
            Me.position = position
        End Sub
        ''' <summary>The point the host was given, relative to the element it named.</summary>
        Public Function GetPosition(relativeTo As UIElement) As Point
            Return position
        End Function
    End Class

    Public Class MouseButtonEventArgs
        Inherits MouseEventArgs
        Public Property Handled As Boolean
        Friend Sub New(position As Point)
            MyBase.New(position)
        End Sub
    End Class

    Public Class MouseWheelEventArgs
        Inherits MouseEventArgs
        ''' <summary>In 120ths of a wheel click.</summary>
        Public ReadOnly Property Delta As Integer
        Public Property Handled As Boolean
        Friend Sub New(delta As Integer)
            MyBase.New(New Point)
            Me.Delta = delta
        End Sub
    End Class

    Public Class Cursor
    End Class

    Public NotInheritable Class Cursors
        Public Shared ReadOnly Property Hand As New Cursor
    End Class

End Namespace

Namespace System.Windows.Browser

    Public Class HtmlWindow
        ''' <summary>Hands the code to the host, which prints it.</summary>
        Public Function Eval(code As String) As Object
            SilverlightPlugin.Output.WriteLine("script: " & code)
            Return Nothing
        End Function
    End Class

    Public NotInheritable Class HtmlPage
        Public Shared ReadOnly Property Window As New HtmlWindow
    End Class

End Namespace

Namespace System.Windows.Interop

    Public Class SilverlightHost
        Public Property Source As Uri
    End Class

End Namespace

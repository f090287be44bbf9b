Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ImageButton
    Inherits Button

    ''' <summary>
    ''' Keeps the image in an ImageBrush in the Background dependency property, so it shares its value
    ''' with Background; another brush there gives no image.
    ''' </summary>
    Public Property BackgroundImage() As ImageSource
        Get
            Dim result As ImageBrush = TryCast(Me.GetValue(Control.BackgroundProperty), ImageBrush)
            Return If(result Is Nothing, Nothing, result.ImageSource)
        End Get
        Set(ByVal value As ImageSource)
            Me.SetValue(Control.BackgroundProperty, New ImageBrush With {.ImageSource = value})
        End Set
    End Property

End Class

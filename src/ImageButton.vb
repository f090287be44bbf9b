Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ImageButton
    Inherits Button

    ''' <summary>
    ''' Reads and writes the Background dependency property, so it shares its value with Background.
    ''' </summary>
    Public Property BackgroundImage() As ImageSource
        Get
            Dim result As ImageSource = CType(Me.GetValue(Control.BackgroundProperty), ImageSource)
            Return result
        End Get
        Set(ByVal value As ImageSource)
            Me.SetValue(Control.BackgroundProperty, value)
        End Set
    End Property

End Class

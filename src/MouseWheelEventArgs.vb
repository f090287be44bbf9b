''' <summary>
''' Event data that carries a wheel delta fixed at construction and a Handled flag. The flag starts
''' False, and a receiver can set it to mark the event as dealt with.
''' </summary>
Public Class MouseWheelEventArgs
    Inherits EventArgs

    Private _delta As Double
    Private _handled As Boolean
    Public Sub New(ByVal delta As Double)
        MyBase.New()
        Me._handled = False
        Me._delta = delta
    End Sub
    Public ReadOnly Property Delta() As Double
        Get
            Return _delta
        End Get
    End Property
    Public Property Handled() As Boolean
        Get
            Return _handled
        End Get
        Set(ByVal Value As Boolean)
            _handled = Value
        End Set
    End Property

End Class

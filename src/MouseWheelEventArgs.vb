''' <summary>
''' Carries a mouse wheel delta that is fixed at construction. Handled starts False and lets a
''' handler mark the event as consumed.
''' </summary>
Public Class MouseWheelEventArgs
    Inherits EventArgs

    Private delta_Renamed As Double
    Private handled_Renamed As Boolean
    Public Sub New(ByVal delta As Double)
        MyBase.New()
        Me.handled_Renamed = False
        Me.delta_Renamed = delta
    End Sub
    Public ReadOnly Property Delta() As Double
        Get
            Return delta_Renamed
        End Get
    End Property
    Public Property Handled() As Boolean
        Get
            Return handled_Renamed
        End Get
        Set(ByVal Value As Boolean)
            handled_Renamed = Value
        End Set
    End Property

End Class

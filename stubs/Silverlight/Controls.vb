' Stand-in for the Silverlight runtime (System.Windows.Controls and .Shapes): only what LorbeTro
' uses. Panels and user controls keep the tree and set Parent; attached values live on the element.
Imports System.Collections.ObjectModel
Imports System.Windows.Media

Namespace System.Windows.Controls

    Public Class UIElementCollection
        Inherits Collection(Of UIElement)
        Private ReadOnly owner As FrameworkElement

        Friend Sub New(owner As FrameworkElement)
            Me.owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As UIElement)
            Dim element As FrameworkElement = item
            If element.Parent IsNot Nothing Then Throw New InvalidOperationException("Element is already the child of another element.")
            element.Parent = owner
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            CType(Me(index), FrameworkElement).Parent = Nothing
            MyBase.RemoveItem(index)
        End Sub
    End Class

    Public Class Panel
        Inherits FrameworkElement
        Public Property Background As Brush
        Public ReadOnly Property Children As UIElementCollection

        Public Sub New()
            Children = New UIElementCollection(Me)
        End Sub

        Friend Overrides Function VisualChildren() As IEnumerable(Of FrameworkElement)
            Return Children.Cast(Of FrameworkElement)()
        End Function
    End Class

    Public Class Canvas
        Inherits Panel
        Public Shared ReadOnly LeftProperty As New DependencyProperty(0.0)
        Public Shared ReadOnly TopProperty As New DependencyProperty(0.0)
        Public Shared ReadOnly ZIndexProperty As New DependencyProperty(0)

        Public Shared Sub SetLeft(element As UIElement, length As Double)
            element.SetValue(LeftProperty, length)
        End Sub
        Public Shared Function GetLeft(element As UIElement) As Double
            Return element.GetValue(LeftProperty)
        End Function
        Public Shared Sub SetTop(element As UIElement, length As Double)
            element.SetValue(TopProperty, length)
        End Sub
        Public Shared Function GetTop(element As UIElement) As Double
            Return element.GetValue(TopProperty)
        End Function
        Public Shared Sub SetZIndex(element As UIElement, value As Integer)
            element.SetValue(ZIndexProperty, value)
        End Sub
    End Class

    Public Class RowDefinition
        Inherits DependencyObject
    End Class

    Public Class ColumnDefinition
        Inherits DependencyObject
    End Class

    Public Class Grid
        Inherits Panel
        Public Shared ReadOnly RowProperty As New DependencyProperty(0)
        Public Shared ReadOnly ColumnProperty As New DependencyProperty(0)
        Public ReadOnly Property RowDefinitions As New Collection(Of RowDefinition)
        Public ReadOnly Property ColumnDefinitions As New Collection(Of ColumnDefinition)

        Public Shared Sub SetRow(element As FrameworkElement, value As Integer)
            element.SetValue(RowProperty, value)
        End Sub
        Public Shared Sub SetColumn(element As FrameworkElement, value As Integer)
            element.SetValue(ColumnProperty, value)
        End Sub
    End Class

    Public Class Control
        Inherits FrameworkElement
        Public Shared ReadOnly BackgroundProperty As New DependencyProperty(Nothing)
        Public Property Background As Brush
            Get
                Return TryCast(GetValue(BackgroundProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(BackgroundProperty, value)
            End Set
        End Property
        Public Property Foreground As Brush
        Public Property BorderThickness As Thickness
        Public Property FontSize As Double = 11
        Public Property IsTabStop As Boolean = True
    End Class

    Public Class UserControl
        Inherits Control
        Private contentValue As UIElement
        Public Property Content As UIElement
            Get
                Return contentValue
            End Get
            Set(value As UIElement)
                If contentValue IsNot Nothing Then CType(contentValue, FrameworkElement).Parent = Nothing
                contentValue = value
                If value IsNot Nothing Then CType(value, FrameworkElement).Parent = Me
            End Set
        End Property

        Friend Overrides Function VisualChildren() As IEnumerable(Of FrameworkElement)
            Return If(contentValue Is Nothing, Array.Empty(Of FrameworkElement)(), {CType(contentValue, FrameworkElement)})
        End Function
    End Class

    Public Class ContentControl
        Inherits Control
        Public Property Content As Object
    End Class

    Public Class Button
        Inherits ContentControl
        Public Event Click(sender As Object, e As RoutedEventArgs)

        Friend Sub RaiseClick()
            RaiseEvent Click(Me, New RoutedEventArgs)
        End Sub
    End Class

    Public Class TextChangedEventArgs
        Inherits RoutedEventArgs
    End Class

    Public Class TextBox
        Inherits Control
        Private textValue As String = ""
        Public Property TextAlignment As TextAlignment
        Public Event TextChanged(sender As Object, e As TextChangedEventArgs)

        Public Property Text As String
            Get
                Return textValue
            End Get
            Set(value As String)
                If value = textValue Then Return
                textValue = value
                RaiseEvent TextChanged(Me, New TextChangedEventArgs)
            End Set
        End Property
    End Class

    Public Class Image
        Inherits FrameworkElement
        Public Property Source As ImageSource
        Public Property Stretch As Stretch = Stretch.Uniform
    End Class

    Public Class MediaElement
        Inherits FrameworkElement
        ''' <summary>
        ''' Source and AutoPlay are only stored and no media is opened or played, whereas
        ''' Silverlight starts loading the source when it is set and plays it when AutoPlay is true.
        ''' </summary>
        Public Property Source As Uri
        Public Property AutoPlay As Boolean = True
    End Class

    Public NotInheritable Class ToolTipService
        Friend Shared ReadOnly ToolTipProperty As New DependencyProperty(Nothing)
        ''' <summary>
        ''' The value is only stored and no tooltip ever opens; the property is Friend here, while
        ''' Silverlight exposes ToolTipService.ToolTipProperty publicly.
        ''' </summary>
        Public Shared Sub SetToolTip(element As DependencyObject, value As Object)
            element.SetValue(ToolTipProperty, value)
        End Sub
    End Class

End Namespace

Namespace System.Windows.Shapes

    Public Class Rectangle
        Inherits FrameworkElement
        Public Property Fill As Brush
    End Class

End Namespace

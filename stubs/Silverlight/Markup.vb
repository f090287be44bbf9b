' Stand-in for the Silverlight runtime (System.Windows.Markup): a XAML loader for what LorbeTro's
' views and its tile strip use. Elements map by local name to the stand-in's types, attributes set
' properties by reflection, and the root gets a table of every x:Name or Name.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace System.Windows.Markup

    Public NotInheritable Class XamlReader

        Public Shared Function Load(xaml As String) As Object
            ' Elements and attributes are matched by local name only, so XML namespaces play no
            ' part; Silverlight's loader resolves types through their namespaces and rejects a
            ' root without the default one.
            Return Build(XElement.Parse(xaml), Nothing)
        End Function

        ''' <summary>Builds the tree of root into component, or into a new object without one.</summary>
        Friend Shared Function Build(root As XElement, component As Object) As Object
            Dim table As New Dictionary(Of String, Object)
            Dim result As Object = Create(root, component, table)
            If TypeOf result Is FrameworkElement Then CType(result, FrameworkElement).NameTable = table
            Return result
        End Function

        Private Shared Function Create(node As XElement, target As Object, table As Dictionary(Of String, Object)) As Object
            If target Is Nothing Then target = Activator.CreateInstance(TypeNamed(node.Name.LocalName))
            For Each attribute In node.Attributes()
                Dim name As String = attribute.Name.LocalName
                If attribute.IsNamespaceDeclaration OrElse name = "Class" Then Continue For
                If name = "Name" Then
                    table(attribute.Value) = target
                    If TypeOf target Is FrameworkElement Then CType(target, FrameworkElement).Name = attribute.Value
                ElseIf name.Contains("."c) Then
                    Dim setter As MethodInfo = TypeNamed(name.Split("."c)(0)).GetMethod("Set" & name.Split("."c)(1))
                    setter.Invoke(Nothing, {target, Convert(attribute.Value, setter.GetParameters()(1).ParameterType)})
                Else
                    Dim member As PropertyInfo = target.GetType().GetProperty(name)
                    member.SetValue(target, Convert(attribute.Value, member.PropertyType))
                End If
            Next
            For Each child In node.Elements()
                If child.Name.LocalName.Contains("."c) Then
                    Dim member As PropertyInfo = target.GetType().GetProperty(child.Name.LocalName.Split("."c)(1))
                    For Each item In child.Elements()
                        Dim value As Object = Create(item, Nothing, table)
                        If member.CanWrite Then member.SetValue(target, value) Else CType(member.GetValue(target), IList).Add(value)
                    Next
                Else
                    AddChild(target, Create(child, Nothing, table))
                End If
            Next
            Return target
        End Function

        Private Shared Sub AddChild(parent As Object, child As Object)
            If TypeOf parent Is Panel Then
                CType(parent, Panel).Children.Add(child)
            ElseIf TypeOf parent Is UserControl Then
                CType(parent, UserControl).Content = child
            ElseIf TypeOf parent Is LinearGradientBrush Then
                CType(parent, LinearGradientBrush).GradientStops.Add(child)
            Else
                ' Any other parent, such as a Button, fails this cast, whereas Silverlight puts a
                ' child element into the parent's content property.
                CType(parent, TransformGroup).Children.Add(child)
            End If
        End Sub

        Private Shared Function TypeNamed(name As String) As Type
            Return GetType(XamlReader).Assembly.GetTypes().First(Function(t) t.Name = name AndAlso t.Namespace.StartsWith("System.Windows"))
        End Function

        Private Shared Function Convert(text As String, type As Type) As Object
            If type.IsEnum Then Return [Enum].Parse(type, text)
            If type Is GetType(Point) Then
                Dim xy As Double() = text.Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
                Return New Point(xy(0), xy(1))
            End If
            ' Only one uniform value is read; Silverlight also accepts two or four comma-separated
            ' values.
            If type Is GetType(Thickness) Then Return New Thickness(Double.Parse(text, CultureInfo.InvariantCulture))
            If type Is GetType(Color) Then Return ColorNamed(text)
            If type Is GetType(Brush) Then Return New SolidColorBrush(ColorNamed(text))
            If type Is GetType(ImageSource) Then Return New BitmapImage(New Uri(text, UriKind.RelativeOrAbsolute))
            If type Is GetType(Uri) Then Return New Uri(text, UriKind.RelativeOrAbsolute)
            Return System.Convert.ChangeType(text, type, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>#AARRGGBB, #RRGGBB or a name of Colors.</summary>
        Private Shared Function ColorNamed(text As String) As Color
            If Not text.StartsWith("#") Then Return GetType(Colors).GetProperty(text).GetValue(Nothing)
            Dim hex As String = text.Substring(1)
            If hex.Length = 6 Then hex = "FF" & hex
            Dim argb As Byte() = System.Convert.FromHexString(hex)
            Return Color.FromArgb(argb(0), argb(1), argb(2), argb(3))
        End Function
    End Class

End Namespace

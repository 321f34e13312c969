' Stand-in for the Silverlight runtime: the elements, templates and bindings that MainPage.xaml uses. Nothing
' is drawn.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Data

''' <summary>
''' Base of the elements: a name, a DataContext inherited from the parent element unless set, and the
''' bindings that read it.
''' </summary>
Public Class FrameworkElement
    Private ReadOnly bindings As New List(Of BindingExpression)
    Private _dataContext As Object
    Private inheritedContext As Object

    Public Property Name As String
    Public Property Width As Double
    Public Property Height As Double
    ''' <summary>
    ''' Margin and VerticalAlignment are kept as plain strings, where Silverlight parses them into a
    ''' Thickness and a VerticalAlignment value.
    ''' </summary>
    Public Property Margin As String
    Public Property VerticalAlignment As String
    Public ReadOnly Property Resources As New ResourceDictionary

    Public Property DataContext As Object
        Get
            Return If(_dataContext, inheritedContext)
        End Get
        Set(ByVal value As Object)
            _dataContext = value
            ApplyBindings()
        End Set
    End Property

    Public Overridable Function LogicalChildren() As IEnumerable(Of FrameworkElement)
        Return New FrameworkElement() {}
    End Function

    Public Sub SetBinding(ByVal propertyName As String, ByVal binding As Binding)
        Dim expression As New BindingExpression With {.Target = Me, .TargetProperty = [GetType]().GetProperty(propertyName), .Binding = binding}
        bindings.Add(expression)
        expression.Attach(DataContext)
    End Sub

    Private Sub ApplyBindings()
        For Each expression In bindings
            expression.Attach(DataContext)
        Next
        For Each child In LogicalChildren
            ' A child takes the parent's context only here, when DataContext is set. A child added
            ' to Children later gets nothing until the next set, whereas Silverlight's inherited
            ' DataContext reaches it at once.
            child.inheritedContext = DataContext
            child.ApplyBindings()
        Next
    End Sub

    Public Function FindName(ByVal name As String) As Object
        If Me.Name = name Then Return Me
        Return (From child In LogicalChildren Let found = child.FindName(name) Where found IsNot Nothing Select found).FirstOrDefault()
    End Function
End Class

Public Class DataTemplate
    Friend Factory As Func(Of Object)

    Public Function LoadContent() As FrameworkElement
        Return DirectCast(Factory(), FrameworkElement)
    End Function
End Class

Namespace Controls

    Public Class UserControl
        Inherits FrameworkElement

        Public Property Content As FrameworkElement

        Public Overrides Function LogicalChildren() As IEnumerable(Of FrameworkElement)
            Return {Content}
        End Function
    End Class

    Public Class Panel
        Inherits FrameworkElement

        Public Property Background As String
        Public ReadOnly Property Children As New List(Of FrameworkElement)

        Public Overrides Function LogicalChildren() As IEnumerable(Of FrameworkElement)
            Return Children
        End Function
    End Class

    Public Class Grid
        Inherits Panel

        Public ReadOnly Property RowDefinitions As New List(Of RowDefinition)

        Public Shared Sub SetRow(ByVal element As FrameworkElement, ByVal value As Integer)
            ' Rows only place elements on the screen, which the stand-in does not draw.
        End Sub
    End Class

    Public Class RowDefinition
        Public Property Height As String
    End Class

    Public Class StackPanel
        Inherits Panel

        Public Property Orientation As String
    End Class

    Public Class Button
        Inherits FrameworkElement

        Public Property Content As Object
        Public Event Click As EventHandler(Of RoutedEventArgs)

        ''' <summary>
        ''' The user's click.
        ''' </summary>
        Public Sub OnClick()
            RaiseEvent Click(Me, New RoutedEventArgs())
        End Sub
    End Class

    Public Class Image
        Inherits FrameworkElement

        Public Property Source As Media.Imaging.BitmapImage
    End Class

    Public Class TextBlock
        Inherits FrameworkElement

        Public Property Text As String
    End Class

End Namespace

Namespace Media.Imaging

    Public Class BitmapImage
        Public Sub New(ByVal uriSource As Uri)
            Me.UriSource = uriSource
        End Sub

        Public Property UriSource As Uri
    End Class

End Namespace

Namespace Data

    Public Interface IValueConverter
        Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object
        Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object
    End Interface

    Public Class Binding
        Public Property Path As String
        Public Property Converter As IValueConverter
    End Class

    ''' <summary>
    ''' One binding on one element's property: sets it from the source, the element's DataContext, and again
    ''' when the source raises PropertyChanged for the binding's Path.
    ''' </summary>
    Friend Class BindingExpression
        Friend Target As Object
        Friend TargetProperty As PropertyInfo
        Friend Binding As Binding
        Private source As Object

        Public Sub Attach(ByVal newSource As Object)
            If newSource Is source Then Return
            Dim notifier = TryCast(source, INotifyPropertyChanged)
            If notifier IsNot Nothing Then RemoveHandler notifier.PropertyChanged, AddressOf SourcePropertyChanged
            source = newSource
            notifier = TryCast(source, INotifyPropertyChanged)
            If notifier IsNot Nothing Then AddHandler notifier.PropertyChanged, AddressOf SourcePropertyChanged
            Update()
        End Sub

        Private Sub SourcePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
            If Not String.IsNullOrEmpty(Binding.Path) AndAlso e.PropertyName = Binding.Path Then Update()
        End Sub

        Private Sub Update()
            If source Is Nothing Then Return
            ' CallByName reads a single property, so a dotted Path such as A.B, which Silverlight
            ' follows step by step, fails here.
            Dim value = If(String.IsNullOrEmpty(Binding.Path), source, CallByName(source, Binding.Path, CallType.Get))
            If Binding.Converter IsNot Nothing Then
                ' The converter parameter is always Nothing, because this Binding has no
                ' ConverterParameter.
                value = Binding.Converter.Convert(value, TargetProperty.PropertyType, Nothing, CultureInfo.CurrentCulture)
            End If
            TargetProperty.SetValue(Target, XamlLoader.ConvertTo(value, TargetProperty.PropertyType))
        End Sub
    End Class

End Namespace

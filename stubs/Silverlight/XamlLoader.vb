' Stand-in for the Silverlight runtime: the XAML reader behind Application.LoadComponent.
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Xml.Linq

''' <summary>
''' Reads a XAML document into objects: the root element fills the component, event attributes hook the
''' component's own methods, and a DataTemplate keeps its content to create it anew on each use.
''' </summary>
Friend Class XamlLoader
    Private Const XamlNamespace As String = "http://schemas.microsoft.com/winfx/2006/xaml"
    Private ReadOnly component As Object
    Private ReadOnly assemblies As List(Of Assembly)
    Private ReadOnly resources As New List(Of ResourceDictionary)

    ''' <summary>
    ''' The CLR namespaces of the runtime's and of Telerik's XAML namespaces.
    ''' </summary>
    Private Shared ReadOnly ClrNamespaces As New Dictionary(Of String, String()) From {
        {"http://schemas.microsoft.com/winfx/2006/xaml/presentation", {"System.Windows", "System.Windows.Controls"}},
        {"http://schemas.telerik.com/2008/xaml/presentation", {"Telerik.Windows.Controls"}}}

    Public Sub New(ByVal component As Object, ByVal assembly As Assembly)
        Me.component = component
        assemblies = (From name In assembly.GetReferencedAssemblies() Select Assembly.Load(name)).ToList()
        assemblies.Insert(0, assembly)
    End Sub

    Public Shared Function ConvertTo(ByVal value As Object, ByVal type As Type) As Object
        If value Is Nothing OrElse type.IsInstanceOfType(value) Then Return value
        ' Text reaches a property only through Convert.ChangeType, so a type such as Uri, which
        ' Silverlight builds with a type converter, cannot be set from an attribute.
        Return Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
    End Function

    Private Function Create(ByVal element As XElement) As Object
        Dim instance = Activator.CreateInstance(ResolveType(element.Name))
        Populate(instance, element)
        Return instance
    End Function

    Public Sub Populate(ByVal instance As Object, ByVal element As XElement)
        For Each attribute In element.Attributes()
            SetAttribute(instance, element, attribute)
        Next
        Dim template = TryCast(instance, DataTemplate)
        If template IsNot Nothing Then
            Dim content = element.Elements().Single()
            template.Factory = Function() Create(content)
            Return
        End If
        For Each child In element.Elements()
            If child.Name.LocalName.Contains(".") Then
                ' A property element: its children go into the collection the property holds.
                Dim collection = CallByName(instance, child.Name.LocalName.Split("."c)(1), CallType.Get)
                If TypeOf collection Is ResourceDictionary Then resources.Add(collection)
                ' Every item is added with Add, so a property element works only for a collection
                ' or dictionary property. Silverlight also accepts one that sets a single value.
                For Each item In child.Elements()
                    Dim key = item.Attribute(XName.Get("Key", XamlNamespace))
                    If key IsNot Nothing Then collection.Add(key.Value, Create(item)) Else collection.Add(Create(item))
                Next
            ElseIf TypeOf instance Is Panel Then
                DirectCast(instance, Panel).Children.Add(Create(child))
            Else
                CallByName(instance, "Content", CallType.Let, Create(child))
            End If
        Next
    End Sub

    Private Sub SetAttribute(ByVal instance As Object, ByVal element As XElement, ByVal attribute As XAttribute)
        Dim name = attribute.Name.LocalName
        If attribute.IsNamespaceDeclaration Then Return
        If attribute.Name.NamespaceName = XamlNamespace Then
            ' x:Class is the build's and x:Key the parent's; x:Name names the element.
            If name = "Name" Then DirectCast(instance, FrameworkElement).Name = attribute.Value
            Return
        End If
        If name.Contains(".") Then
            ' An attached property: Owner.Property="value" calls Owner.SetProperty(element, value).
            Dim parts = name.Split("."c)
            Dim ownerNamespace = If(attribute.Name.Namespace = XNamespace.None, element.GetDefaultNamespace(), attribute.Name.Namespace)
            Dim setter = ResolveType(ownerNamespace + parts(0)).GetMethod("Set" & parts(1))
            setter.Invoke(Nothing, {instance, ConvertTo(attribute.Value, setter.GetParameters()(1).ParameterType)})
            Return
        End If
        Dim handledEvent = instance.GetType().GetEvent(name)
        If handledEvent IsNot Nothing Then
            handledEvent.AddEventHandler(instance, [Delegate].CreateDelegate(handledEvent.EventHandlerType, component, attribute.Value))
            Return
        End If
        Dim [property] = instance.GetType().GetProperty(name)
        Dim value = If(attribute.Value.StartsWith("{"), ProvideValue(attribute.Value), attribute.Value)
        If TypeOf value Is Binding AndAlso [property].PropertyType IsNot GetType(Binding) Then
            DirectCast(instance, FrameworkElement).SetBinding(name, value)
        Else
            [property].SetValue(instance, ConvertTo(value, [property].PropertyType))
        End If
    End Sub

    ''' <summary>
    ''' {StaticResource Key}, or {Binding Path, Name=Value, ...} whose values may be extensions too.
    ''' </summary>
    Private Function ProvideValue(ByVal text As String) As Object
        Dim match = Regex.Match(text, "^\{(\w+)\s*(.*)\}$")
        Dim argument = match.Groups(2).Value
        If match.Groups(1).Value = "StaticResource" Then
            ' The last dictionary read by this loader that holds the key wins, wherever it sits.
            ' Silverlight searches from the element up through its ancestors to the application
            ' resources.
            Return (From dictionary In resources Where dictionary.ContainsKey(argument) Select dictionary(argument)).Last()
        End If
        ' Any extension other than StaticResource is read as a Binding, so x:Null or
        ' TemplateBinding is not understood here.
        Dim binding As New Binding()
        For Each part In Regex.Split(argument, ",(?![^{]*\})")
            If part.Trim() = "" Then Continue For
            Dim pair = part.Split({"="c}, 2)
            If pair.Length = 1 Then pair = {"Path", part}
            Dim value = pair(1).Trim()
            CallByName(binding, pair(0).Trim(), CallType.Let, If(value.StartsWith("{"), ProvideValue(value), value))
        Next
        Return binding
    End Function

    Private Function ResolveType(ByVal name As XName) As Type
        Dim uri = name.NamespaceName
        Dim namespaces = If(uri.StartsWith("clr-namespace:"), {uri.Substring(14).Split(";"c)(0)}, ClrNamespaces(uri))
        Return (From assembly In assemblies From clrNamespace In namespaces
                Let type = assembly.GetType(clrNamespace & "." & name.LocalName) Where type IsNot Nothing Select type).First()
    End Function

End Class


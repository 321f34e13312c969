' Stand-in for the Silverlight runtime: the application object, its dispatcher and the browser page, with
' the part that the browser plug-in plays (start, a user's action, exit) for stubs/Host and the tests.
Imports System.Xml.Linq

Public Class Application
    Public Shared Property Current As Application
    Public Property RootVisual As FrameworkElement
    Public ReadOnly Property Resources As New ResourceDictionary
    Public ReadOnly Property ApplicationLifetimeObjects As New List(Of Object)

    Public Event Startup As EventHandler(Of StartupEventArgs)
    Public Event [Exit] As EventHandler
    Public Event UnhandledException As EventHandler(Of ApplicationUnhandledExceptionEventArgs)

    Public Sub New()
        Current = Me
    End Sub

    ''' <summary>
    ''' Populates component from the XAML resource named by "/Assembly;component/File.xaml".
    ''' </summary>
    Public Shared Sub LoadComponent(ByVal component As Object, ByVal resourceLocator As Uri)
        Dim parts = resourceLocator.OriginalString.TrimStart("/"c).Split({";component/"}, StringSplitOptions.None)
        Dim assembly = Reflection.Assembly.Load(parts(0))
        Using stream = assembly.GetManifestResourceStream(parts(1))
            Call New XamlLoader(component, assembly).Populate(component, XDocument.Load(stream).Root)
        End Using
    End Sub

    Public Sub Start()
        Deliver(Sub() RaiseEvent Startup(Me, New StartupEventArgs()))
    End Sub

    ''' <summary>
    ''' Runs a user's action as the plug-in does: an exception that escapes it goes to UnhandledException
    ''' and, left unhandled there, ends the host; then what was queued on the dispatcher runs.
    ''' </summary>
    Public Sub Deliver(ByVal action As Action)
        Try
            action()
        Catch ex As Exception
            Dim args As New ApplicationUnhandledExceptionEventArgs(ex)
            RaiseEvent UnhandledException(Me, args)
            If Not args.Handled Then Throw
        End Try
        Deployment.Current.Dispatcher.RunQueue()
    End Sub

    Public Sub Shutdown()
        RaiseEvent [Exit](Me, EventArgs.Empty)
    End Sub
End Class

Public Class ResourceDictionary
    Inherits Dictionary(Of Object, Object)
End Class

Public Class RoutedEventArgs
    Inherits EventArgs
End Class

Public Class StartupEventArgs
    Inherits EventArgs
End Class

Public Class ApplicationUnhandledExceptionEventArgs
    Inherits EventArgs

    Public Sub New(ByVal exceptionObject As Exception)
        Me.ExceptionObject = exceptionObject
    End Sub

    Public ReadOnly Property ExceptionObject As Exception
    Public Property Handled As Boolean
End Class

Public Class Deployment
    Public Shared ReadOnly Property Current As New Deployment
    Public ReadOnly Property Dispatcher As New Threading.Dispatcher
End Class

Namespace Threading

    Public Class Dispatcher
        Private ReadOnly queue As New Queue(Of Action)

        Public Sub BeginInvoke(ByVal method As [Delegate], ByVal ParamArray args() As Object)
            queue.Enqueue(Sub() method.DynamicInvoke(args))
        End Sub

        Friend Sub RunQueue()
            Do While queue.Count > 0
                queue.Dequeue().Invoke()
            Loop
        End Sub
    End Class

End Namespace

Namespace Browser

    Public NotInheritable Class HtmlPage
        Public Shared ReadOnly Property Window As New HtmlWindow
    End Class

    ''' <summary>
    ''' The browser page is not rebuilt: a script given to it is printed with the page output.
    ''' </summary>
    Public Class HtmlWindow
        Public Function Eval(ByVal code As String) As Object
            Console.WriteLine("script: " & code)
            Return Nothing
        End Function
    End Class

End Namespace

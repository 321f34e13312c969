' The part of App that the Silverlight build generates from App.xaml.
Partial Public Class App
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/TreeViewTestVB;component/App.xaml", System.UriKind.Relative))
    End Sub
End Class

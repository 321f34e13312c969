' The part of MainPage that the Silverlight build generates from MainPage.xaml.
Partial Public Class MainPage
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents explorerBreadcrumb As Telerik.Windows.Controls.RadBreadcrumb
    Friend WithEvents radTreeView As Telerik.Windows.Controls.RadTreeView
    Friend WithEvents btAdd As System.Windows.Controls.Button
    Friend WithEvents btChange As System.Windows.Controls.Button
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        System.Windows.Application.LoadComponent(Me, New System.Uri("/TreeViewTestVB;component/MainPage.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), System.Windows.Controls.Grid)
        Me.explorerBreadcrumb = CType(Me.FindName("explorerBreadcrumb"), Telerik.Windows.Controls.RadBreadcrumb)
        Me.radTreeView = CType(Me.FindName("radTreeView"), Telerik.Windows.Controls.RadTreeView)
        Me.btAdd = CType(Me.FindName("btAdd"), System.Windows.Controls.Button)
        Me.btChange = CType(Me.FindName("btChange"), System.Windows.Controls.Button)
    End Sub
End Class

' Stand-in for the WCF RIA Services client: the application's context, with no services behind it.

''' <summary>
''' The context that the application creates, as a lifetime object in App.xaml, becomes Current.
''' </summary>
Public Class WebContextBase
    Private Shared _current As WebContextBase

    Public Sub New()
        _current = Me
    End Sub

    Public Shared ReadOnly Property Current() As WebContextBase
        Get
            Return _current
        End Get
    End Property
End Class


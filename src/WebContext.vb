' Gives typed access to the application's current WebContext by casting the base class's Current
' instance.
Imports System.ServiceModel.DomainServices.Client
Imports System.ServiceModel.DomainServices.Client.ApplicationServices

Public NotInheritable Class WebContext
    Inherits WebContextBase

    Public Shared ReadOnly Property Current() As WebContext
        Get
            Return DirectCast(WebContextBase.Current, WebContext)
        End Get
    End Property

End Class

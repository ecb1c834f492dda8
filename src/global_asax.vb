Namespace ASP
    ' The application class that the page's designer file names as its ApplicationInstance.
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace

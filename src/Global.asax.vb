''' <summary>
''' ASP.NET application class; it adds no members to HttpApplication.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

End Class

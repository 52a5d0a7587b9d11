''' <summary>
''' start.ashx: sets the session as the page that lists passwords does, then opens the confirm page.
''' </summary>
Public Class StartHandler
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Session("DeletePL_PasswordListID") = context.Request.QueryString("PasswordListID")
        context.Session("NavigatedFromAdministration") = (context.Request.QueryString("NavigatedFromAdministration") = "True")
        context.Response.Redirect("/confirmdeletepasswordlist.aspx")
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable

End Class

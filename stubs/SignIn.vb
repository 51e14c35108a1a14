' Stand-in for the hospital system's login, which is not part of this code. Served as /SignIn.ashx,
' it stores each of the session values the lab pages read that its query string gives, under the
' same name, and answers one short line. It checks nothing and sets no value it was not given.
Public Class SignIn
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each name As String In {"UserCode", "UserName", "HoCode", "LbCode", "PgCode", "OutletCode"}
            If context.Request.QueryString(name) IsNot Nothing Then context.Session(name) = context.Request.QueryString(name)
        Next
        context.Response.Write("Signed in as " & HttpUtility.HtmlEncode(Convert.ToString(context.Session("UserCode"))))
    End Sub

End Class

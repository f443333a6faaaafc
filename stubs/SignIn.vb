' Stand-in for the larger program's sign-in and lab choice, which put the signed-in user, the hospital,
' the lab outlet and the procedure groups into the session before the lab screens call LRAjaxRequest.aspx.
' Mapped in src/Web.config as SignIn.aspx: it stores UserCode, HoCode, LbCode and PgCode as its request
' gives them, and nothing more.
Public Class SignIn
    Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each key As String In {"UserCode", "HoCode", "LbCode", "PgCode"}
            context.Session(key) = context.Request(key)
        Next
    End Sub
End Class

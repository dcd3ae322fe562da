' STAND-IN: the CRM's sign-in and patient choice are outside this project. This handler only
' stores what the real CRM would put in the session: UserName, HoCode and CRMPtno, each from the
' query string when given. It checks no password and is not part of the print page.
Imports System.Web
Imports System.Web.SessionState

Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each name As String In {"UserName", "HoCode", "CRMPtno"}
            If context.Request.QueryString(name) IsNot Nothing Then
                context.Session(name) = context.Request.QueryString(name)
            End If
        Next
        context.Response.ContentType = "text/plain"
        context.Response.Write("Signed in as " & Convert.ToString(context.Session("UserName")))
    End Sub

End Class

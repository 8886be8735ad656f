' Stand-in for the accounting system's sign-in (mapped in web.config as SignIn.axd).
' GET shows a plain form; POST sets the six Session values the pages read and opens Default.aspx for the role.
' It checks no password.
Imports System.Web

Namespace SignIn
    Public Class SignInHandler
        Implements IHttpHandler, System.Web.SessionState.IRequiresSessionState

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim f = context.Request.Form
            If context.Request.HttpMethod = "POST" Then
                context.Session("Login_UserNo") = f("UserNo")
                context.Session("Login_UserName") = f("UserName")
                context.Session("Default_UserName") = f("UserName")
                context.Session("Default_UnitNo") = f("UnitNo")
                context.Session("Default_Year") = CInt(f("Year"))
                context.Session("Default_Month") = CInt(f("Month"))
                context.Response.Redirect("Default.aspx?mod=" & HttpUtility.UrlEncode(f("mod")) & "&RejectFun=" & HttpUtility.UrlEncode(f("RejectFun")))
                Return
            End If
            Dim y = DateTime.Today.Year - 1911
            context.Response.ContentType = "text/html; charset=utf-8"
            context.Response.Write("<html><body><h3>Sign in (stand-in)</h3><form method=""post"">" &
                "User no <input name=""UserNo"" value=""A001""><br>User name <input name=""UserName"" value=""Admin""><br>" &
                "Unit no <input name=""UnitNo"" value=""D01""><br>Year <input name=""Year"" value=""" & y & """><br>" &
                "Month <input name=""Month"" value=""" & DateTime.Today.Month & """><br>" &
                "Role <select name=""mod""><option value=""5"">5 unit budget control</option><option value=""3"">3 secretary</option><option value=""2"">2 accounting</option></select><br>" &
                "Reject <select name=""RejectFun""><option value="""">no</option><option value=""1"">yes</option></select><br>" &
                "<input type=""submit"" value=""Sign in""></form></body></html>")
        End Sub
    End Class
End Namespace

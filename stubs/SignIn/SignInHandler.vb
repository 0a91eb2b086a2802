' A plain stand-in for the larger program's sign-in: a form that signs a user in with the values
' the pages read from the session (user number, account and name, unit, team, level, ROC year and
' month), and sends the user on to the page that asked for the sign-in. Web.config serves it as
' SignIn.axd and names it the login page; it checks no password.

Namespace SignInStub
    Public Class SignInHandler
        Implements IHttpHandler, IRequiresSessionState

        ''' <summary>Session key and label of each field.</summary>
        Private Shared ReadOnly Fields(,) As String = {{"default_UserSysNo", "使用者序號"}, {"Default_UserName", "帳號"}, {"Login_UserName", "姓名"},
            {"default_UnitNo", "單位代碼"}, {"Default_TeamNo", "分組"}, {"default_Level", "層級"}, {"Default_Year", "年度(民國)"}, {"Default_Month", "月份"}}

        Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
            Get
                Return True
            End Get
        End Property

        Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
            Dim objForm As Specialized.NameValueCollection = context.Request.Form
            If context.Request.HttpMethod = "POST" AndAlso objForm("default_UserSysNo") & "" <> "" Then
                For i As Integer = 0 To Fields.GetUpperBound(0)
                    context.Session(Fields(i, 0)) = objForm(Fields(i, 0)) & ""
                Next
                FormsAuthentication.SetAuthCookie(objForm("Default_UserName") & "", False)
                context.Response.Redirect(FormsAuthentication.GetRedirectUrl(objForm("Default_UserName") & "", False), False)
                Exit Sub
            End If
            Dim strDefaults() As String = {"", "", "", "", "", "1", (Date.Today.Year - 1911).ToString, Date.Today.Month.ToString}
            Dim sb As New Text.StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>登入</title></head><body><form method=""post""><table>")
            For i As Integer = 0 To Fields.GetUpperBound(0)
                sb.AppendFormat("<tr><td>{0}</td><td><input name=""{1}"" value=""{2}""></td></tr>", Fields(i, 1), Fields(i, 0), HttpUtility.HtmlAttributeEncode(strDefaults(i)))
            Next
            sb.Append("</table><input type=""submit"" value=""登入""></form></body></html>")
            context.Response.ContentType = "text/html"
            context.Response.Write(sb.ToString)
        End Sub
    End Class
End Namespace

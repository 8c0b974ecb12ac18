' Stand-in for the larger system's sign-in (Web.config: forms authentication, loginUrl SignIn.ashx).
' A user of the sysBaseUser table picks his name and the working year and month; the handler sets
' the forms ticket and the session values that MyBasePage and SessionManager read, and returns to
' the page that was asked for. It checks no password.
Imports System.Web.Security
Imports System.Web.SessionState
Imports MySessionTools

Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim req As HttpRequest = context.Request
        Dim strReturn As String = If(req("ReturnUrl"), FormsAuthentication.DefaultUrl)
        If req.HttpMethod = "POST" Then
            Dim pc As New MyDBTools.DBBaseTool.ParameterCollection
            pc.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parUserID", req.Form("userID"), SqlDbType.VarChar))
            Dim dt As DataTable = MyDBTools.DBSQLTool.GetDBTable("SELECT userSysNo, userName FROM sysBaseUser WHERE userID=@parUserID", pc)
            If dt.Rows.Count > 0 Then
                Default_UserSysNo = dt.Rows(0)("userSysNo")
                Login_UserName = dt.Rows(0)("userName")
                Default_Year = Val(req.Form("year"))
                Default_Month = Val(req.Form("month"))
                FormsAuthentication.SetAuthCookie(req.Form("userID"), False)
                context.Response.Redirect(strReturn)
                Exit Sub
            End If
        End If
        context.Response.ContentType = "text/html; charset=utf-8"
        context.Response.Write("<html><body><form method=""post"" action=""SignIn.ashx?ReturnUrl=" & HttpUtility.UrlEncode(strReturn) & """>" &
            "帳號 <input name=""userID"" /> 年度 <input name=""year"" value=""" & (Now.Year - 1911) & """ /> 月份 <input name=""month"" value=""" & Now.Month & """ />" &
            " <input type=""submit"" value=""登入"" /></form></body></html>")
    End Sub

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property
End Class

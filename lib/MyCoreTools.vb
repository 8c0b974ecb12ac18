Imports System.Web.Security
Imports System.Web.UI.HtmlControls

Namespace MyCoreTools

    ''' <summary>
    ''' 所有作業頁面的基底：登入與連線檢查、不快取設定，以及頁面參數 objParamBox。
    ''' </summary>
    Public Class MyBasePage
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' OnLoad and OnPreRender read these three switches. They default to False, so a page that
        ''' sets none gets no checks and no cache headers.
        ''' </summary>
        Public Property CheckAuthentication As Boolean
        Public Property CheckSession As Boolean
        Public Property AddMetaNoCache As Boolean

        ''' <summary>頁面參數，於 Init 時由 QueryString 取得，背景執行緒也可讀取。</summary>
        Protected objParamBox As ParamBox

        ''' <summary>
        ''' objParamBox is built before the base OnInit, so the page's own Init handlers can already
        ''' read parameters.
        ''' </summary>
        Protected Overrides Sub OnInit(e As EventArgs)
            objParamBox = New ParamBox(Request.QueryString)
            MyBase.OnInit(e)
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            ' Redirect with a single argument ends the response, so the page's Load handlers never
            ' run for an anonymous user. ReturnUrl carries the encoded current URL back after
            ' login.
            If CheckAuthentication AndAlso Not Request.IsAuthenticated Then
                Response.Redirect(FormsAuthentication.LoginUrl & "?ReturnUrl=" & HttpUtility.UrlEncode(Request.RawUrl))
            End If
            ' Login_UserName returns "" when the session value is missing, so an expired session
            ' fails this test. The user gets a page with a login link instead of a redirect, and
            ' Response.End stops processing.
            If CheckSession AndAlso MySessionTools.SessionManager.Login_UserName = "" Then
                Response.Clear()
                Response.Write("<html><head><meta charset=""utf-8"" /></head><body><p>連線已逾時或尚未登入，請重新<a href=""" & FormsAuthentication.LoginUrl & "?ReturnUrl=" & HttpUtility.UrlEncode(Request.RawUrl) & """>登入</a>。</p></body></html>")
                Response.End()
            End If
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            ' Header is Nothing when the page has no server-side head element; then neither the
            ' meta tag nor the no-cache header is added.
            If AddMetaNoCache AndAlso Header IsNot Nothing Then
                Dim meta As New HtmlMeta
                meta.HttpEquiv = "Pragma"
                meta.Content = "no-cache"
                Header.Controls.Add(meta)
                Response.Cache.SetCacheability(HttpCacheability.NoCache)
            End If
            MyBase.OnPreRender(e)
        End Sub
    End Class

    ''' <summary>
    ''' 頁面參數，名稱不分大小寫；未傳入的參數為空字串。
    ''' </summary>
    Public Class ParamBox
        Private ReadOnly dicParam As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(parValues As Specialized.NameValueCollection)
            ' AllKeys can contain Nothing for a query item written without "=", and such items are
            ' skipped. A name given twice yields its values joined with commas.
            For Each strKey As String In parValues.AllKeys
                If strKey IsNot Nothing Then dicParam(strKey) = parValues(strKey)
            Next
        End Sub

        Default Public ReadOnly Property Item(parName As String) As String
            Get
                Dim strValue As String = Nothing
                ' Lookups ignore case, so "ID" and "id" find the same value. A missing name gives
                ' "" and never Nothing.
                If dicParam.TryGetValue(parName, strValue) Then Return strValue
                Return ""
            End Get
        End Property
    End Class

End Namespace

Namespace MySessionTools

    ''' <summary>登入者與作業年月，存放於 Session。</summary>
    Public Module SessionManager
        Private ReadOnly Property Session As SessionState.HttpSessionState
            Get
                Return HttpContext.Current.Session
            End Get
        End Property

        Public Property Default_Year As Integer
            Get
                ' Val parses the leading number of the stored text and yields 0 when the value is
                ' missing. A stored "12" gives 12.
                Return Val(Session("Default_Year") & "")
            End Get
            Set(value As Integer)
                Session("Default_Year") = value
            End Set
        End Property

        Public Property Default_Month As Integer
            Get
                Return Val(Session("Default_Month") & "")
            End Get
            Set(value As Integer)
                Session("Default_Month") = value
            End Set
        End Property

        Public Property Login_UserName As String
            Get
                ' Concatenating with "" turns a missing session value into an empty string.
                Return Session("Login_UserName") & ""
            End Get
            Set(value As String)
                Session("Login_UserName") = value
            End Set
        End Property

        Public Property Default_UserSysNo As Integer
            Get
                Return Val(Session("Default_UserSysNo") & "")
            End Get
            Set(value As Integer)
                Session("Default_UserSysNo") = value
            End Set
        End Property
    End Module

End Namespace

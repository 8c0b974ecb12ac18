Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The started site as a browser sees it (one cookie jar each), the database through the
''' connection string the site uses, and the mail pickup folder.
''' </summary>
Public Class Site
    Public Shared ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080/")
    Public Shared ReadOnly MailDir As String = If(Environment.GetEnvironmentVariable("MAIL_DIR"), "/tmp/uiemail/mail")
    Private ReadOnly Client As HttpClient
    Public LastUrl As String

    Public Sub New(Optional signIn As Boolean = True, Optional year As Integer = 115)
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(BaseUrl)}
        If signIn Then Post("SignIn.ashx?ReturnUrl=%2fFrmMailBox.aspx", New Dictionary(Of String, String) From {{"userID", "admin"}, {"year", year.ToString}, {"month", "11"}})
    End Sub

    Public Function Response(url As String) As HttpResponseMessage
        Dim res As HttpResponseMessage = Client.GetAsync(url).Result
        LastUrl = res.RequestMessage.RequestUri.PathAndQuery
        Return res
    End Function

    Public Function GetPage(url As String) As String
        Dim res As HttpResponseMessage = Response(url)
        Dim html As String = res.Content.ReadAsStringAsync().Result
        Assert.True(res.IsSuccessStatusCode, html)
        Return html
    End Function

    Public Function Post(url As String, fields As Dictionary(Of String, String)) As String
        Dim res As HttpResponseMessage = Client.PostAsync(url, New FormUrlEncodedContent(fields)).Result
        LastUrl = res.RequestMessage.RequestUri.PathAndQuery
        Dim html As String = res.Content.ReadAsStringAsync().Result
        Assert.True(res.IsSuccessStatusCode, html)
        Return html
    End Function

    ''' <summary>
    ''' Opens the page, then posts it back as a browser does: its form fields with what they show (inputs that are
    ''' not buttons, checked boxes only, each select's chosen option, textareas; none that is disabled), then the
    ''' given name/value pairs over them (the clicked button among them; a value of Nothing unchecks the box).
    ''' </summary>
    Public Function PostBack(url As String, ParamArray nameValues As String()) As String
        Dim html As String = GetPage(url)
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<(?<tag>input)\b(?<attrs>[^>]*)>|<(?<tag>select|textarea)\b(?<attrs>[^>]*)>\r?\n?(?<inner>.*?)</\k<tag>>", RegexOptions.Singleline)
            Dim attrs As String = m.Groups("attrs").Value
            Dim name As String = Attribute(attrs, "name"), type As String = Attribute(attrs, "type")
            If name = "" OrElse Regex.IsMatch(attrs, "\sdisabled\b") OrElse {"submit", "button", "image", "reset"}.Contains(type) Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(attrs, "\schecked\b") Then Continue For
            Select Case m.Groups("tag").Value
                Case "select"
                    Dim options As Match() = Regex.Matches(m.Groups("inner").Value, "<option\b([^>]*)>").Cast(Of Match).ToArray
                    Dim chosen As Match = If(options.FirstOrDefault(Function(o) Regex.IsMatch(o.Value, "\sselected\b")), options.FirstOrDefault)
                    If chosen IsNot Nothing Then fields(name) = Attribute(chosen.Groups(1).Value, "value")
                Case "textarea"
                    fields(name) = WebUtility.HtmlDecode(m.Groups("inner").Value)
                Case Else
                    fields(name) = If(type = "checkbox" AndAlso Not Regex.IsMatch(attrs, "\svalue="), "on", Attribute(attrs, "value"))
            End Select
        Next
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            If nameValues(i + 1) Is Nothing Then fields.Remove(nameValues(i)) Else fields(nameValues(i)) = nameValues(i + 1)
        Next
        Return Post(url, fields)
    End Function

    Private Shared Function Attribute(attrs As String, name As String) As String
        Return WebUtility.HtmlDecode(Regex.Match(attrs, "\s" & name & "=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>The text of the page's alert, "" when it shows none.</summary>
    Public Shared Function Alert(html As String) As String
        Dim m As Match = Regex.Match(html, "alert\('(.*?)'\);")
        Return If(m.Success, Regex.Unescape(m.Groups(1).Value), "")
    End Function

    Public Shared Function Query(sql As String) As DataTable
        Return MyDBTools.DBSQLTool.GetDBTable(sql, Nothing)
    End Function

    Public Shared Function Count(sql As String) As Integer
        Return CInt(Query(sql).Rows(0)(0))
    End Function

    Public Shared Function MailFiles() As String()
        Directory.CreateDirectory(MailDir)
        Return Directory.GetFiles(MailDir, "*.eml")
    End Function

    ''' <summary>The .eml files written after the given list was taken (the pages send before they answer).</summary>
    Public Shared Function NewMails(before As String()) As String()
        Return MailFiles().Except(before).Select(Function(f) File.ReadAllText(f)).ToArray
    End Function

    ''' <summary>The query's one value is a time in the pages' format, of the last minute.</summary>
    Public Shared Sub AssertJustNow(sql As String)
        Dim time As Date = Date.ParseExact(Query(sql).Rows(0)(0).ToString, "yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Assert.InRange(time, Now.AddMinutes(-1), Now)
    End Sub

    ''' <summary>Builds the batch's outbox mails again through FrmEMailCreate, one per employee.</summary>
    Public Sub GenerateMails(aceNo As Integer, aceWordNum As String)
        Dim html As String = PostBack("FrmEMailCreate.aspx?aceYear=115&aceNo=" & aceNo & "&aceWordNum=" & aceWordNum, "btnGenMail", "x")
        Assert.Contains("筆郵件產生完畢", Alert(html))
    End Sub
End Class

Imports System.Text.RegularExpressions

''' <summary>Each job through its own page on the started site, on the sample data of db/.</summary>
Public Class PageTests

    <Fact>
    Public Sub SignInGuardsThePagesAndSearchPagesOpen()
        ' A site session with no sign-in, so the forms authentication set in Web.config sends
        ' guarded pages to SignIn.ashx, whose form has the userID field.
        Dim guest As New Site(signIn:=False)
        Assert.Contains("name=""userID""", guest.GetPage("FrmBatchList.aspx"))
        ' LastUrl is the address the request ended on after redirects; the ReturnUrl carries the
        ' asked-for page so that SignIn can send the user back to it after posting.
        Assert.Equal("/SignIn.ashx?ReturnUrl=%2fFrmBatchList.aspx", guest.LastUrl)
        ' The outbox list is expected to answer with its own not-signed-in notice in a UTF-8 page
        ' rather than the sign-in form, and the two search pages to open without signing in.
        Dim html As String = guest.GetPage("FrmOutBoxList.aspx")
        Assert.Contains("連線已逾時或尚未登入", html)
        Assert.Contains("<meta charset=""utf-8"" />", html)
        Assert.Contains("郵件查詢", guest.GetPage("FrmMailSearch.aspx"))
        Assert.Contains("附件查詢", guest.GetPage("FrmAttachSearch.aspx"))

        ' SignIn looks "clerk" up in sysBaseUser, stores the year and month in the session, sets
        ' the forms cookie and redirects to the ReturnUrl; 115 is the default that SignIn offers
        ' when the current year is 2026, since it subtracts 1911.
        html = guest.Post("SignIn.ashx?ReturnUrl=%2fFrmMailBox.aspx", New Dictionary(Of String, String) From {{"userID", "clerk"}, {"year", "115"}, {"month", "12"}})
        Assert.Equal("/FrmMailBox.aspx", guest.LastUrl)
        Assert.Contains("FrmOutBoxList.aspx", html)
        Assert.Contains("no-cache", html)
    End Sub

    <Fact>
    Public Sub BatchListShowsTheYearsBatchesWithTheSelectRule()
        ' The batch kind list offers kind 10 by name, and month 0 lists every batch of the
        ' session's year.
        Dim s As New Site
        Assert.Contains("<option value=""10"">薪資</option>", s.GetPage("FrmBatchList.aspx"))
        Dim html As String = s.PostBack("FrmBatchList.aspx", "ddlMonth", "0", "btnList", "x")
        Assert.Contains("aceYear=115&amp;aceNo=1&amp;aceWordNum=102100", html)
        Assert.Contains("4100.50", html)
        ' 102200 is not passed by accounting: its box is off; 102100 is passed: on.
        Assert.Matches("title=""會計尚未審核，故無法進行資料檢核。""><input id=""GridView1_ctl\d+_CBdgSelect_\d"" type=""checkbox"" name=""[^""]+"" disabled", html)
        ' Exactly one checkbox carries the disabled attribute, so among the listed batches just
        ' 102200 is blocked by the select rule.
        Assert.Equal(1, Regex.Matches(html, "disabled=""disabled""").Count)

        ' With aceCheckFlag=1 the page explains the cancel rule instead, and month 11 leaves batch
        ' 102200 out of the list.
        html = s.PostBack("FrmBatchList.aspx?aceCheckFlag=1", "ddlMonth", "11", "btnList", "x")
        Assert.Contains("已開立傳票，故無法取銷資料檢核。", html)
        Assert.DoesNotContain("102200", html)

        ' Kind 20 with word number 999999 matches no batch; the grid still draws its header but no
        ' row links to mail creation.
        html = s.PostBack("FrmBatchList.aspx", "ddlMonth", "0", "ddlAceKind", "20", "tbAceWordNum", "999999", "btnList", "x")
        Assert.Contains(">批號</th>", html)
        Assert.DoesNotContain("FrmEMailCreate.aspx?", html)
    End Sub

    <Fact>
    Public Sub EMailCreateReplacesTheBatchsMails()
        ' GenerateMails makes three mails for batch 102100, each with one attachment; the page
        ' post below must replace them rather than add to them, so the count goes to 4, not 7.
        Dim s As New Site
        s.GenerateMails(1, "102100")
        Assert.Equal(3, Site.Count("SELECT COUNT(*) FROM mmsOutBox WHERE mailGroupCode='102100'"))
        Assert.Equal(3, Site.Count("SELECT COUNT(*) FROM mmsOutBox o JOIN mmsOutBoxAttachment a ON a.mailYear=o.mailYear And a.mailNo=o.mailNo WHERE o.mailGroupCode='102100'"))

        ' CBGouping is posted empty, which leaves that checkbox unchecked for the generation.
        Dim html As String = s.PostBack("FrmEMailCreate.aspx?aceYear=115&aceNo=1&aceWordNum=102100", "CBGouping", Nothing, "btnGenMail", "x")
        Assert.Equal("共有4筆郵件產生完畢。請回主畫面點選寄送功能。", Site.Alert(html))
        Dim dt As DataTable = Site.Query("SELECT mailNo, mailTo, mailSubject FROM mmsOutBox WHERE mailGroupCode='102100' ORDER BY mailNo")
        Assert.Equal(4, dt.Rows.Count)
        Assert.Equal("陳大文<chen@example.com>", dt.Rows(0)("mailTo"))
        ' Ordered by mailNo, the first new mail is addressed and titled for the first payee.
        Assert.Equal("陳大文11月份加班費", dt.Rows(0)("mailSubject"))

        ' A batch with no payees leaves no mails and says so.
        html = s.PostBack("FrmEMailCreate.aspx?aceYear=115&aceNo=3&aceWordNum=102300", "btnGenMail", "x")
        Assert.Equal("共有0筆郵件產生完畢。請回主畫面點選寄送功能。", Site.Alert(html))

        ' A session of another working year replaces the mails it made for the batch too.
        Dim other As New Site(year:=114)
        ' Generating twice under year 114 still leaves three mails, so replacement works within
        ' each working year; the year-114 rows are then deleted so other tests see year 115 data
        ' alone.
        other.GenerateMails(1, "102100")
        other.GenerateMails(1, "102100")
        Assert.Equal(3, Site.Count("SELECT COUNT(*) FROM mmsOutBox WHERE mailGroupCode='102100' And mailYear=114"))
        Site.Query("DELETE FROM mmsOutBoxAttachment WHERE mailYear=114; DELETE FROM mmsOutBox WHERE mailYear=114")
    End Sub

    <Fact>
    Public Sub OutBoxSendsTheCheckedMailsAndDeletesToTrash()
        Dim s As New Site
        ' The sent time is cleared and the modify time set far back, so the trash check further
        ' down can prove that deleting stamps a fresh time.
        s.GenerateMails(2, "102200")
        Site.Query("UPDATE mmsOutBox SET mailSentDTime=NULL, mailModifyDTime='2020/01/01 00:00:00' WHERE mailGroupCode='102200'")
        ' The newest mail of the group gets an address that cannot be sent to, so one of the two
        ' checked mails fails.
        Site.Query("UPDATE mmsOutBox SET mailTo='壞地址<bad>' WHERE mailNo=(SELECT MAX(mailNo) FROM mmsOutBox WHERE mailGroupCode='102200')")
        Dim before As String() = Site.MailFiles()
        ' In GridView naming ctl01 is the header row, so ctl02 and ctl03 are the first two data
        ' rows; checking both sends both, and the alert names only the failed one.
        Dim html As String = s.PostBack("FrmOutBoxList.aspx?MailGroupCode=102200", "GridView1$ctl02$CBdgSelect", "on", "GridView1$ctl03$CBdgSelect", "on", "btnBatchSendMail", "x")
        Assert.Equal("收件人：壞地址<bad>寄送失敗。" & vbCrLf, Site.Alert(html))
        Dim mails As String() = Site.NewMails(before)
        Assert.Contains("<chen@example.com>", mails.Single)
        Assert.Contains("Content-Disposition: attachment", mails(0), StringComparison.OrdinalIgnoreCase)
        ' The newest sent row belongs to 102200 and carries its one attachment over.
        Assert.Equal(1, Site.Count("SELECT COUNT(*) FROM mmsSentBox s JOIN mmsSentBoxAttachment a ON a.mailSentNo=s.mailSentNo WHERE s.mailSentNo=(SELECT MAX(mailSentNo) FROM mmsSentBox) And s.mailGroupCode='102200'"))
        Site.AssertJustNow("SELECT mailSentDTime FROM mmsSentBox WHERE mailSentNo=(SELECT MAX(mailSentNo) FROM mmsSentBox)")

        Dim trash As Integer = Site.Count("SELECT COUNT(*) FROM mmsTrashBoxAttachment")
        ' A delete postback from the first row's button; with the grid bound without a data source
        ' control, RowDeleteGridView turns a Delete command into RowCommand and RowDeleting for
        ' that row.
        html = s.PostBack("FrmOutBoxList.aspx?MailGroupCode=102200", "__EVENTTARGET", "GridView1$ctl02$btnDelete")
        Assert.DoesNotContain("TableName=mmsOutBox", html)
        ' The failed mail was the last one left, so after the delete the group's outbox is empty
        ' and its attachment has moved to the trash.
        Assert.Equal(0, Site.Count("SELECT COUNT(*) FROM mmsOutBox WHERE mailGroupCode='102200'"))
        Assert.Equal(trash + 1, Site.Count("SELECT COUNT(*) FROM mmsTrashBoxAttachment"))
        Site.AssertJustNow("SELECT mailModifyDTime FROM mmsTrashBox WHERE trashNo=(SELECT MAX(trashNo) FROM mmsTrashBox)")
    End Sub

    <Fact>
    Public Sub SentAndTrashListsFilter()
        Dim s As New Site
        ' Each round adds mails and sends them, and the loop stops once more than ten sent mails
        ' exist, so the sent list needs at least two pages of ten.
        For round As Integer = 1 To 4
            If Site.Count("SELECT COUNT(*) FROM mmsSentBox WHERE mailGroupCode='102100'") > 10 Then Exit For
            s.GenerateMails(1, "102100")
            s.GetPage("FrmSendMail.aspx?MailGroupCode=102100&MailYear=115")
        Next
        Dim html As String = s.GetPage("FrmSentBoxList.aspx?aceWordNum=102100")
        ' Filtering by aceWordNum fixes the group code, so its search box is disabled.
        Assert.Contains("disabled", Regex.Match(html, "<input[^>]+ctl_mailGroupCode[^>]+>").Value)
        Assert.Equal(10, Regex.Matches(html, "FrmReSendMail.aspx").Count)
        ' The oldest sent mail is not on the first page.
        Assert.DoesNotContain("FrmReSendMail.aspx?mailSentNo=1""", html)
        ' The last page number is the count over the page size rounded up, e.g. 13 sent mails give
        ' Page$2.
        html = s.PostBack("FrmSentBoxList.aspx?aceWordNum=102100", "__EVENTTARGET", "GridView1", "__EVENTARGUMENT", "Page$" & Math.Ceiling(Site.Count("SELECT COUNT(*) FROM mmsSentBox WHERE mailGroupCode='102100'") / 10))
        Assert.Contains("FrmReSendMail.aspx?mailSentNo=1""", html)

        ' Filtering the trash by recipient name finds trash mail 1.
        html = s.PostBack("FrmTrashBoxList.aspx", "ctl_mailTo", "張志明", "btnList", "x")
        Assert.Contains("TableName=mmsTrashBox&amp;trashNo=1""", html)
        ' A subject that matches nothing still shows the grid header but no mail links.
        html = s.PostBack("FrmSentBoxList.aspx", "ctl_mailSubject", "沒有這封", "btnList", "x")
        Assert.Contains(">流水號</th>", html)
        Assert.DoesNotContain("TableName=mmsSentBox", html)
    End Sub

    <Fact>
    Public Sub EMailShowsTheMailAndItsAttachments()
        Dim s As New Site
        ' The recipient is shown HTML-encoded, and the attachment link carries the trash number
        ' with the other keys empty.
        Dim html As String = s.GetPage("FrmEMail.aspx?TableName=mmsTrashBox&trashNo=1")
        Assert.Contains("value=""張志明&lt;zhang@example.com>"" name=""ctl_mailTo""", html)
        Assert.Contains("DownloadFiles.ashx?tableName=mmsTrashBoxAttachment&amp;mailYear=&amp;mailNo=&amp;sentMailNo=&amp;trashNo=1&amp;attNo=1'>張志明_11_Salary.xls", html)
        ' A trash mail offers no save button even when AllowAdd=1 asks for one.
        Assert.DoesNotContain("btnSave", s.GetPage("FrmEMail.aspx?TableName=mmsTrashBox&trashNo=1&AllowAdd=1"))

        ' An unknown table name gives an empty form with no attachment links.
        html = s.GetPage("FrmEMail.aspx?TableName=mmsNoSuchBox")
        Assert.Contains("name=""ctl_mailTo"" id=""ctl_mailTo""", html)
        Assert.DoesNotContain("DownloadFiles.ashx", html)
    End Sub

    <Fact>
    Public Sub EMailSaveStoresADraftAndSendSendsIt()
        Dim s As New Site
        ' Saving from sent mail 1 keeps its sender and recipient but takes subject, CC and content
        ' from the form; the sample data make the new draft number 90.
        Dim html As String = s.PostBack("FrmEMail.aspx?TableName=mmsSentBox&MailSentNo=1", "ctl_mailSubject", "草稿測試", "ctl_mailCC", "陳大文<chen@example.com>", "ctl_mailContent", "<p>草稿<b>內容</b></p>", "btnSave", "x")
        Assert.Equal("已存製草稿夾中。", Site.Alert(html))
        Dim draft As DataRow = Site.Query("SELECT * FROM mmsDraftsBox WHERE mailNo=90").Rows(0)
        Assert.Equal(New Object() {"王小明<admin@example.com>", "林小芳<lin@example.com>", "陳大文<chen@example.com>", "草稿測試", "<p>草稿<b>內容</b></p>"},
                     New Object() {draft("mailFrom"), draft("mailTo"), draft("mailCC"), draft("mailSubject"), draft("mailContent")})
        Assert.Equal(1, Site.Count("SELECT COUNT(*) FROM mmsDraftsBoxAttachment WHERE mailNo=90"))

        Dim before As String() = Site.MailFiles()
        ' Sending from trash mail 1 posts an HTML body with a CC, then closes the window.
        html = s.PostBack("FrmEMail.aspx?TableName=mmsTrashBox&trashNo=1", "ctl_mailCC", "陳大文<chen@example.com>", "ctl_mailContent", "<p>HTML 內容</p>", "btnSend", "x")
        Assert.Contains("寄送完成。');window.close();", html)
        Dim mails As String() = Site.NewMails(before)
        Assert.Single(mails)
        Assert.Contains("<zhang@example.com>", mails(0))
        Assert.Matches("Cc: .*<chen@example.com>", mails(0))
        Assert.Contains("content-type: text/html", mails(0), StringComparison.OrdinalIgnoreCase)
        ' The mail gets number 91 and does not stay in the outbox after sending; the sent box
        ' keeps the HTML as posted.
        Assert.Equal(0, Site.Count("SELECT COUNT(*) FROM mmsOutBox WHERE mailNo=91"))
        Assert.Equal("<p>HTML 內容</p>", Site.Query("SELECT mailContent FROM mmsSentBox WHERE mailSentNo=(SELECT MAX(mailSentNo) FROM mmsSentBox WHERE mailNo=91)").Rows(0)(0))
        Site.AssertJustNow("SELECT mailSentDTime FROM mmsSentBox WHERE mailSentNo=(SELECT MAX(mailSentNo) FROM mmsSentBox WHERE mailNo=91)")

        ' A mail that the database refuses is not sent, nor said to be.
        before = Site.MailFiles()
        ' A 501-character subject is refused by the database, so an error alert appears and no
        ' mail file is written.
        html = s.PostBack("FrmEMail.aspx?TableName=mmsTrashBox&trashNo=1", "ctl_mailSubject", New String("長"c, 501), "btnSend", "x")
        Assert.NotEqual("", Site.Alert(html))
        Assert.DoesNotContain("寄送完成", html)
        Assert.Empty(Site.NewMails(before))
    End Sub

    <Fact>
    Public Sub SendMailSendsTheGroupOrRefuses()
        Dim s As New Site
        s.GenerateMails(2, "102200")
        Dim before As String() = Site.MailFiles()
        ' Sending the group writes two mail files and empties the group's outbox; without
        ' parameters the page refuses.
        Assert.Contains("alert('寄送完成。');window.close();", s.GetPage("FrmSendMail.aspx?MailGroupCode=102200&MailYear=115"))
        Assert.Equal(2, Site.NewMails(before).Length)
        Assert.Equal(0, Site.Count("SELECT COUNT(*) FROM mmsOutBox WHERE mailGroupCode='102200'"))

        Assert.Equal("傳入參數不正確，無法寄送電子信件。", Site.Alert(s.GetPage("FrmSendMail.aspx")))
    End Sub

    <Fact>
    Public Sub ReSendMailSendsTheSentMailAgain()
        Dim s As New Site
        Dim before As String() = Site.MailFiles()
        ' Resending sent mail 1 goes to its recipient again; without mailSentNo the page refuses.
        Assert.Equal("EMail重送完成。", Site.Alert(s.GetPage("FrmReSendMail.aspx?mailSentNo=1")))
        Dim mails As String() = Site.NewMails(before)
        Assert.Contains("<lin@example.com>", mails.Single)
        Assert.Contains("RTAwMgkxNTAwLjAw", mails.Single)
        Assert.Equal("傳入參數不正確，無法寄送電子信件。", Site.Alert(s.GetPage("FrmReSendMail.aspx")))
    End Sub

    <Fact>
    Public Sub DownloadsSendTheAttachment()
        Dim s As New Site
        ' The body of the response is the stored attachment, and the file name travels
        ' percent-encoded in Content-Disposition.
        Dim res = s.Response("DownloadFiles.ashx?tableName=mmsTrashBoxAttachment&trashNo=1&attNo=1")
        Assert.Equal("E003" & vbTab & "600.00", res.Content.ReadAsStringAsync().Result)
        Assert.Contains("filename=%e5%bc%b5%e5%bf%97%e6%98%8e_11_Salary.xls", res.Content.Headers.GetValues("Content-Disposition").Single)
        ' Draft attachments are served by FrmDownloadFile.aspx as well.
        Assert.Equal("draft", s.Response("FrmDownloadFile.aspx?tableName=mmsDraftsBoxAttachment&mailNo=92&attNo=1").Content.ReadAsStringAsync().Result)
        Assert.Equal("E002" & vbTab & "1500.00", s.Response("DownloadFiles.ashx?tableName=mmsSentBoxAttachment&sentMailNo=1&attNo=1").Content.ReadAsStringAsync().Result)

        ' A mail number that does not exist still answers with success, but with no attachment
        ' header.
        res = s.Response("DownloadFiles.ashx?tableName=mmsOutBoxAttachment&mailYear=115&mailNo=99999&attNo=1")
        Assert.True(res.IsSuccessStatusCode)
        Assert.False(res.Content.Headers.Contains("Content-Disposition"))
    End Sub

    <Fact>
    Public Sub SendMailV1SendsAndSendsInTheBackground()
        Dim s As New Site
        ' Every option of DropDownList1, once posted back, is echoed in Label3; the value is
        ' decoded from the option and encoded again for the comparison.
        For Each opt As Match In Regex.Matches(s.GetPage("FrmSendMailV1.aspx"), "<option[^>]* value=""([^""]*)""")
            Dim choice As String = Net.WebUtility.HtmlDecode(opt.Groups(1).Value)
            Assert.Contains("<span id=""Label3"">" & Net.WebUtility.HtmlEncode(choice) & "</span>", s.PostBack("FrmSendMailV1.aspx", "DropDownList1", choice))
        Next

        s.GenerateMails(2, "102200")
        Dim before As String() = Site.MailFiles()
        Dim html As String = s.PostBack("FrmSendMailV1.aspx?MailGroupCode=102200&MailYear=115", "Button2", "x")
        Assert.Contains("<p>成功郵件數量：2</p>", html)
        Assert.Contains("總共2 封郵件，已寄送2封郵件。", html)
        ' Button2 and Button3 each send the group's two mails, giving four files, and each mail
        ' carries today's date.
        Assert.Equal("完成。", Site.Alert(s.PostBack("FrmSendMailV1.aspx?MailGroupCode=102200&MailYear=115", "Button3", "x")))
        Dim mails As String() = Site.NewMails(before)
        Assert.Equal(4, mails.Length)
        Assert.All(mails, Sub(m) Assert.Contains(Now.ToString("yyyy'/'MM'/'dd"), m))

        ' Without parameters the sends find nothing to do and the site stays up.
        s.PostBack("FrmSendMailV1.aspx", "Button2", "x")
        s.PostBack("FrmSendMailV1.aspx", "Button3", "x")
        Assert.Contains("FrmOutBoxList.aspx", s.GetPage("FrmMailBox.aspx"))

        before = Site.MailFiles()
        ' Button1 sends the two remaining mails and empties the group's outbox.
        Assert.Equal("寄送完成。", Site.Alert(s.PostBack("FrmSendMailV1.aspx?MailGroupCode=102200&MailYear=115", "Button1", "x")))
        Assert.Equal(2, Site.NewMails(before).Length)
        Assert.Equal(0, Site.Count("SELECT COUNT(*) FROM mmsOutBox WHERE mailGroupCode='102200'"))

        ' A mail that cannot be sent is reported, not taken for done.
        s.GenerateMails(2, "102200")
        Site.Query("UPDATE mmsOutBox SET mailTo='壞地址<bad>' WHERE mailNo=(SELECT MAX(mailNo) FROM mmsOutBox WHERE mailGroupCode='102200')")
        ' The alert carries the send error for the bad e-mail address instead of reporting
        ' success.
        Assert.Contains("e-mail address", Site.Alert(s.PostBack("FrmSendMailV1.aspx?MailGroupCode=102200&MailYear=115", "Button3", "x")))
    End Sub

    <Fact>
    Public Sub MailAttachGenMailsStoresAndSendsTheBatch()
        Dim s As New Site
        Dim before As String() = Site.MailFiles()
        ' Button1 for batch 2 sends its two mails at once, one of them to chen.
        s.PostBack("FrmMailAttachGen.aspx?aceYear=115&aceNo=2", "Button1", "x")
        Dim mails As String() = Site.NewMails(before)
        Assert.Equal(2, mails.Length)
        Assert.Contains(mails, Function(m) m.Contains("<chen@example.com>"))

        s.GenerateMails(1, "102100")
        s.PostBack("FrmMailAttachGen.aspx?aceYear=115&aceNo=1", "Button2", "x")
        Assert.Equal(4, Site.Count("SELECT COUNT(*) FROM mmsOutBox WHERE mailGroupCode='102100' And mailFrom='mailer@example.com'"))
        Assert.Equal(7, Site.Count("SELECT COUNT(*) FROM mmsOutBoxAttachment a JOIN mmsOutBox o ON a.mailYear=o.mailYear And a.mailNo=o.mailNo WHERE o.mailGroupCode='102100'"))

        ' The third button sends the outbox of the batch that the request names.
        s.GenerateMails(2, "102200")
        before = Site.MailFiles()
        ' Button3 sends just the batch named by aceWordNum: 102200's two mails go while 102100's
        ' seven stay, until its own request sends all seven.
        Assert.Equal("OK", Site.Alert(s.PostBack("FrmMailAttachGen.aspx?aceYear=115&aceNo=2&aceWordNum=102200", "Button3", "x")))
        Assert.Equal(2, Site.NewMails(before).Length)
        Assert.Equal(7, Site.Count("SELECT COUNT(*) FROM mmsOutBox WHERE mailGroupCode='102100'"))
        before = Site.MailFiles()
        Assert.Equal("OK", Site.Alert(s.PostBack("FrmMailAttachGen.aspx?aceYear=115&aceNo=1&aceWordNum=102100", "Button3", "x")))
        Assert.Equal(7, Site.NewMails(before).Length)
        Assert.Equal(0, Site.Count("SELECT COUNT(*) FROM mmsOutBox WHERE mailGroupCode='102100'"))

        before = Site.MailFiles()
        ' Batch 3 has no payees, so Button1 sends nothing.
        s.PostBack("FrmMailAttachGen.aspx?aceYear=115&aceNo=3", "Button1", "x")
        Assert.Empty(Site.NewMails(before))
    End Sub

End Class

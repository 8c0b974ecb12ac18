Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text

Namespace MyEMailTools

    Public Class EnumFun
        Public Enum BodyFormat
            Text = 0
            HTML = 1
        End Enum
    End Class

    ''' <summary>郵件內容，GetMailMessage 組成 MailMessage。</summary>
    Public Class MailHelper
        Implements IDisposable

        Public Property MailAddressReply As MailAddress
        Public Property MailAddressFrom As MailAddress
        ''' <summary>
        ''' The address lists stay Nothing until they are set, and GetMailMessage skips a list that
        ''' is Nothing; GetEMailAddrs builds these lists from text.
        ''' </summary>
        Public Property MailAddressTo As MailAddressCollection
        Public Property MailAddressCC As MailAddressCollection
        Public Property MailAddressBCC As MailAddressCollection
        Public Property MailSubject As String
        Public Property MailContent As String
        Public Property MailContentFormat As EnumFun.BodyFormat = EnumFun.BodyFormat.Text
        Public Property MailContentEncoding As Encoding = Encoding.UTF8
        Public Property MailSubjectEncoding As Encoding = Encoding.UTF8
        Public Property MailReadNotification As Boolean
        Public Property MailDeliveryNotification As Boolean
        Public Property MailPriority As MailPriority = MailPriority.Normal
        ''' <summary>
        ''' GetMailMessage adds these same Attachment objects to each message, and Dispose here
        ''' disposes them, so dispose the helper only after the message has been sent.
        ''' </summary>
        Public Property MailAttachment As List(Of Attachment)

        ''' <summary>
        ''' Each call builds a new MailMessage from the current property values, so the helper can
        ''' build another message after its properties change.
        ''' </summary>
        Public Function GetMailMessage() As MailMessage
            Dim msg As New MailMessage
            If MailAddressFrom IsNot Nothing Then msg.From = MailAddressFrom
            If MailAddressReply IsNot Nothing Then msg.ReplyToList.Add(MailAddressReply)
            CopyAddrs(MailAddressTo, msg.To)
            CopyAddrs(MailAddressCC, msg.CC)
            CopyAddrs(MailAddressBCC, msg.Bcc)
            msg.Subject = MailSubject
            msg.SubjectEncoding = MailSubjectEncoding
            msg.Body = MailContent
            msg.BodyEncoding = MailContentEncoding
            msg.IsBodyHtml = (MailContentFormat = EnumFun.BodyFormat.HTML)
            msg.Priority = MailPriority
            ' The read-receipt header needs an address to reply to, so it is added only when a
            ' From address is set.
            If MailReadNotification AndAlso msg.From IsNot Nothing Then msg.Headers.Add("Disposition-Notification-To", msg.From.Address)
            ' This takes effect only when the SMTP server supports delivery status notifications.
            If MailDeliveryNotification Then msg.DeliveryNotificationOptions = DeliveryNotificationOptions.OnSuccess Or DeliveryNotificationOptions.OnFailure
            If MailAttachment IsNot Nothing Then
                For Each att As Attachment In MailAttachment
                    msg.Attachments.Add(att)
                Next
            End If
            Return msg
        End Function

        ''' <summary>
        ''' The To, CC and Bcc properties of MailMessage are read-only, so addresses are copied one
        ''' by one into the existing collections.
        ''' </summary>
        Private Shared Sub CopyAddrs(parFrom As MailAddressCollection, parTo As MailAddressCollection)
            If parFrom Is Nothing Then Exit Sub
            For Each addr As MailAddress In parFrom
                parTo.Add(addr)
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If MailAttachment IsNot Nothing Then
                For Each att As Attachment In MailAttachment
                    att.Dispose()
                Next
            End If
            ' Clearing the list makes a second Dispose do nothing.
            MailAttachment = Nothing
        End Sub
    End Class

    Public Class MailFun

        ''' <summary>"姓名&lt;地址&gt;" 或單純地址；空白為 Nothing。</summary>
        Public Shared Function GetEMailAddr(parAddr As String) As MailAddress
            ' Appending "" turns Nothing into an empty string before Trim.
            Dim strAddr As String = (parAddr & "").Trim
            If strAddr = "" Then Return Nothing
            Dim intPos As Integer = strAddr.IndexOf("<"c)
            If intPos < 0 Then Return New MailAddress(strAddr)
            ' For "Name <addr>", the address is the part after '<' with the trailing '>' removed,
            ' and the display name is the trimmed part before '<'. Text that MailAddress cannot
            ' parse throws FormatException.
            Return New MailAddress(strAddr.Substring(intPos + 1).TrimEnd(">"c).Trim, strAddr.Substring(0, intPos).Trim)
        End Function

        ''' <summary>以分號或逗號分隔的多個地址。</summary>
        Public Shared Function GetEMailAddrs(parAddrs As String) As MailAddressCollection
            Dim addrs As New MailAddressCollection
            ' Doubled or trailing separators give empty pieces, which GetEMailAddr turns into
            ' Nothing and the loop skips; empty input yields an empty collection.
            For Each strAddr As String In (parAddrs & "").Split(";"c, ","c)
                Dim addr As MailAddress = GetEMailAddr(strAddr)
                If addr IsNot Nothing Then addrs.Add(addr)
            Next
            Return addrs
        End Function

        ''' <summary>"1" 為 HTML，其餘為純文字。</summary>
        Public Shared Function GetEMailContentFormat(parCode As String) As EnumFun.BodyFormat
            ' Only exactly "1" selects HTML; Nothing, " 1" and "2" all give Text.
            Return If(parCode & "" = "1", EnumFun.BodyFormat.HTML, EnumFun.BodyFormat.Text)
        End Function

        ''' <summary>"1" 為 Big5，其餘為 UTF-8。</summary>
        Public Shared Function GetEMailContentEncoding(parCode As String) As Encoding
            ' Code page 950 must be available from the platform; where it is not registered,
            ' GetEncoding throws.
            Return If(parCode & "" = "1", Encoding.GetEncoding(950), Encoding.UTF8)
        End Function

        ''' <summary>"1" 為低、"2" 為高，其餘為一般。</summary>
        Public Shared Function GetEMailPriority(parCode As String) As MailPriority
            Select Case parCode & ""
                Case "1" : Return MailPriority.Low
                Case "2" : Return MailPriority.High
            End Select
            Return MailPriority.Normal
        End Function

        ''' <summary>一筆附件資料列（attContent、attFileName、attExtension）。</summary>
        Public Shared Function GetEMailAttachments(parRow As DataRow, Optional parZip As Boolean = False) As List(Of Attachment)
            ' A NULL attContent gives an empty attachment rather than an error.
            Dim content As Byte() = If(IsDBNull(parRow("attContent")), New Byte() {}, CType(parRow("attContent"), Byte()))
            ' The file name is attFileName, then a dot, then attExtension. The MemoryStream
            ' belongs to the Attachment and is released when the Attachment is disposed.
            Return New List(Of Attachment) From {New Attachment(New MemoryStream(content), CStr(parRow("attFileName") & "." & parRow("attExtension")))}
        End Function

        ''' <summary>附件資料表的每一列。</summary>
        Public Shared Function GetEMailAttachments(parDT As DataTable, Optional parZip As Boolean = False) As List(Of Attachment)
            Dim atts As New List(Of Attachment)
            ' A table with no rows gives an empty list.
            For Each dr As DataRow In parDT.Rows
                atts.AddRange(GetEMailAttachments(dr, parZip))
            Next
            Return atts
        End Function

        ''' <summary>文字內容（UTF-8）做成一個附件。</summary>
        Public Shared Function GetEMailAttachments(parContent As String, parFileName As String, parExtension As String, Optional parZip As Boolean = False) As List(Of Attachment)
            ' The text is stored as UTF-8 bytes; Nothing content makes GetBytes throw.
            Return New List(Of Attachment) From {New Attachment(New MemoryStream(Encoding.UTF8.GetBytes(parContent)), parFileName & "." & parExtension)}
        End Function
    End Class

    ''' <summary>SMTP 用戶端設定與寄送；寄送方式另依 Web.config 的 mailSettings。</summary>
    Public Class SmtpHelper
        Implements IDisposable

        ''' <summary>
        ''' ReSetUserSetting and Dispose both dispose this client, including a client passed to the
        ''' second constructor.
        ''' </summary>
        Private objClient As SmtpClient

        Public Property SmtpEnableSSL As Boolean
        Public Property SmtpPassWord As String
        Public Property SmtpUserName As String
        Public Property SmtpHostName As String
        Public Property SmtpPortNo As Integer = 25
        Public Property SmtpUseDefaultCredentials As Boolean

        ''' <summary>
        ''' A parameterless SmtpClient takes its host and port from the mailSettings configuration;
        ''' the Smtp* properties have no effect until ReSetUserSetting runs.
        ''' </summary>
        Public Sub New()
            objClient = New SmtpClient
        End Sub

        Public Sub New(parClient As SmtpClient)
            objClient = parClient
        End Sub

        ''' <summary>以目前的 Smtp* 屬性重設用戶端。</summary>
        Public Sub ReSetUserSetting()
            ' Set the properties before this call, because later changes are not copied to the
            ' client.
            objClient.Dispose()
            objClient = New SmtpClient(SmtpHostName, SmtpPortNo)
            objClient.EnableSsl = SmtpEnableSSL
            objClient.UseDefaultCredentials = SmtpUseDefaultCredentials
            ' With default credentials, the user name and password are ignored.
            If Not SmtpUseDefaultCredentials Then objClient.Credentials = New NetworkCredential(SmtpUserName, SmtpPassWord)
        End Sub

        Public Sub SendMail(parMessage As MailMessage)
            ' This goes through MailTool so that the pickup-directory setting applies here too.
            MailTool.SendMail(parMessage, objClient)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            objClient.Dispose()
        End Sub
    End Class

    Public Class SmtpServer
        Public Shared Function GetHiNetSmtpSrv() As SmtpClient
            ' The client has no credentials and no SSL.
            Return New SmtpClient("msa.hinet.net", 25)
        End Function

        Public Shared Function GetGMailSmtpSrv(parUserName As String, parPassWord As String) As SmtpClient
            Dim client As New SmtpClient("smtp.gmail.com", 587)
            client.EnableSsl = True
            ' UseDefaultCredentials is set before Credentials because changing it also replaces
            ' Credentials.
            client.UseDefaultCredentials = False
            client.Credentials = New NetworkCredential(parUserName, parPassWord)
            Return client
        End Function
    End Class

    Public Class MailTool
        ''' <summary>
        ''' 寄出郵件。Web.config 的 mailSettings 指定收件資料夾時，一律寫入該資料夾（不經 SSL）。
        ''' </summary>
        Public Shared Sub SendMail(parMessage As MailMessage, parClient As SmtpClient)
            Dim cfg As Configuration.SmtpSection = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp")
            ' Without that section, or with another delivery method, the client sends as it is
            ' configured.
            If cfg IsNot Nothing AndAlso cfg.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
                parClient.DeliveryMethod = cfg.DeliveryMethod
                parClient.PickupDirectoryLocation = cfg.SpecifiedPickupDirectory.PickupDirectoryLocation
                ' The message is written as a file into the folder instead of being sent;
                ' SmtpClient refuses pickup-directory delivery while EnableSsl is True.
                parClient.EnableSsl = False
            End If
            parClient.Send(parMessage)
        End Sub
    End Class

End Namespace

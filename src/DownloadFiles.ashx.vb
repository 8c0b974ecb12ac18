Imports System.Web
Imports MyExtensionsTools
Imports DB.EMail.DAT.DAL
Imports MyDownloadTools

''' <summary>
''' Serves one stored mail attachment as a file download. The query string names the attachment
''' table, and that table decides which keys find the row: drafts use mailNo, the outbox adds
''' mailYear, the sent box uses sentMailNo and the trash uses trashNo, each paired with attNo. The
''' first returned row's content bytes, file name and extension are handed to DownloadTool together
''' with this handler.
''' </summary>
Public Class DownloadFiles
    Implements System.Web.IHttpHandler

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim mailYear As Integer = ExtenNum.ToMyInteger(context.Request("mailYear"))
        Dim mailNo As Integer = ExtenNum.ToMyInteger(context.Request("mailNo"))
        Dim attNo As Integer = ExtenNum.ToMyInteger(context.Request("attNo"))

        Dim tableName As String = context.Request("tableName").ToString
        Dim sentMailNo As Integer = ExtenNum.ToMyInteger(context.Request("sentMailNo"))
        Dim trashNo As Integer = ExtenNum.ToMyInteger(context.Request("trashNo"))

        Dim dtAttachment As DataTable
        Dim strADD_WHERE As String = ""

        ' Both sides are lowercased, so the match ignores case; for example "MMSSENTBOXATTACHMENT"
        ' selects the sent box. A name matching no case leaves dtAttachment as Nothing.
        Select Case tableName.ToLower
            Case "mmsDraftsBoxAttachment".ToLower
                dtAttachment = mmsDraftsBoxAttachment.GetSelectDT(mailNo, attNo)

            Case "mmsOutBoxAttachment".ToLower
                dtAttachment = mmsOutBoxAttachment.GetSelectDT(mailYear, mailNo, attNo)

            Case "mmsSentBoxAttachment".ToLower
                dtAttachment = mmsSentBoxAttachment.GetSelectDT(sentMailNo, attNo)

            Case "mmsTrashBoxAttachment".ToLower
                dtAttachment = mmsTrashBoxAttachment.GetSelectDT(trashNo, attNo)
        End Select


        ' Only the first row is sent; when nothing was found, no file is written.
        If Not dtAttachment Is Nothing AndAlso dtAttachment.Rows.Count > 0 Then
            DownloadTool.DownloadFile(Me, CType(dtAttachment.Rows(0)("attContent"), Byte()), CStr(dtAttachment.Rows(0)("attFileName")), CStr(dtAttachment.Rows(0)("attExtension")))
        End If
    End Sub

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class

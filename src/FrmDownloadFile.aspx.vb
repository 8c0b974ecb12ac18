Imports System.Web
Imports MyDBTools
Imports MyExtensionsTools
Imports DB.EMail.DAT.DAL
Imports MyDownloadTools

Partial Public Class FrmDownloadFile
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Same lookup as the download handler, run in a page Load: picks the attachment table from
    ''' tableName, fetches the row by that table's keys, and downloads the first row's content, file
    ''' name and extension.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim mailYear As Integer = ExtenNum.ToMyInteger(Request("mailYear"))
        Dim mailNo As Integer = ExtenNum.ToMyInteger(Request("mailNo"))
        Dim attNo As Integer = ExtenNum.ToMyInteger(Request("attNo"))

        Dim tableName As String = Request("tableName").ToString
        Dim sentMailNo As Integer = ExtenNum.ToMyInteger(Request("sentMailNo"))
        Dim trashNo As Integer = ExtenNum.ToMyInteger(Request("trashNo"))

        Dim dtAttachment As DataTable
        Dim strADD_WHERE As String = ""

        ' Both sides are lowercased, so the match ignores case. An unknown name leaves
        ' dtAttachment as Nothing, and the page writes no file.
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


        If Not dtAttachment Is Nothing AndAlso dtAttachment.Rows.Count > 0 Then
            ' Passes the current handler, which is this page, and the raw column values without
            ' the explicit Byte() and String casts the handler uses.
            DownloadTool.DownloadFile(HttpContext.Current.Handler, dtAttachment.Rows(0)("attContent"), dtAttachment.Rows(0)("attFileName"), dtAttachment.Rows(0)("attExtension"))
        End If
    End Sub

End Class

' Lists sent-mail backup rows for the session's default year, filtered by an optional group code
' and optional recipient, subject and content text. Page_Load, the list button and paging all go
' through BindGridData, which calls LoadGridData to build a parameterized query over
' dbo.fn_GetMMSSentBoxDT and binds the result to GridView1. Each rebind reads the filter boxes
' again, so paging uses whatever they hold at that moment.
Imports System.Security.Cryptography
Imports MyCoreTools
Imports MyDBTools
Imports MySessionTools
Imports MyWebTools
Imports System.Data.SqlClient
Imports EMailTools
Imports ToolsFun.StringTools

Partial Public Class FrmSentBoxList
    Inherits MyBasePage


    ''' <summary>
    ''' Session is checked but authentication is not, and these flags are set here during Init,
    ''' ahead of Load.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        CheckAuthentication = False
        CheckSession = True
        AddMetaNoCache = True
    End Sub


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' On first request only, the group code comes from objParamBox; when it is non-empty
            ' the box is locked and the grid bound at once, otherwise the grid stays empty until
            ' btnList is clicked.
            ctl_mailGroupCode.Text = objParamBox.Item("aceWordNum").ToString
            If ctl_mailGroupCode.Text <> "" Then
                ctl_mailGroupCode.Enabled = False
                BindGridData()
            End If
        End If
    End Sub

    Private Function LoadGridData() As DataTable
        Dim strSQL As String = ""
        Dim strCondRef1 As String = ""

        Dim sqlParamCol As New DBBaseTool.ParameterCollection
        sqlParamCol.Add(DBSQLTool.GetSqlParameter("@parMailYear", SessionManager.Default_Year, SqlDbType.SmallInt))

        If ctl_mailGroupCode.Text.Trim <> "" Then
            sqlParamCol.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", ctl_mailGroupCode.Text.Trim, SqlDbType.VarChar))
        Else
            ' A blank group code is passed to the table function as SQL NULL, not as an empty
            ' string.
            sqlParamCol.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", SqlTypes.SqlChars.Null, SqlDbType.VarChar))
        End If

        '3.發送對象 @parMailTo
        If ctl_mailTo.Text.Trim <> "" Then
            ' Each filter adds its And clause and parameter only when its box has text; typing abc
            ' gives @parMailTo = %abc%, matching abc anywhere in [收件人].
            strCondRef1 += " And [收件人] Like @parMailTo " & vbNewLine
            sqlParamCol.Add(DBSQLTool.GetSqlParameter("@parMailTo", "%" & ctl_mailTo.Text.Trim & "%", SqlDbType.VarChar))
        End If
        '3.郵件主旨 @parMailSubject
        If ctl_mailSubject.Text.Trim <> "" Then
            strCondRef1 += " And [郵件主旨] Like @parMailSubject " & vbNewLine
            sqlParamCol.Add(DBSQLTool.GetSqlParameter("@parMailSubject", "%" & ctl_mailSubject.Text.Trim & "%", SqlDbType.NVarChar))
        End If
        '2.郵件內容 @parMailContent
        If ctl_mailContent.Text.Trim <> "" Then
            strCondRef1 += " And [郵件內容] Like @parMailContent " & vbNewLine
            sqlParamCol.Add(DBSQLTool.GetSqlParameter("@parMailContent", "%" & ctl_mailContent.Text.Trim & "%", SqlDbType.NVarChar))
        End If

        ' Where 1=1 lets every optional clause start with And; with no text filters every row the
        ' function returns is listed, highest [寄件備份流水號] first.
        strSQL = " Select DISTINCT " & vbNewLine &
                 "       * " & vbNewLine &
                 "   FROM dbo.fn_GetMMSSentBoxDT(@parMailYear, @parMailGroupCode) " & vbNewLine &
                 "   Where 1=1 " & strCondRef1 & vbNewLine &
                 "   Order By [寄件備份流水號] Desc "


        Return DBSQLTool.GetDBTable(strSQL, sqlParamCol)
    End Function

    Private Sub BindGridData()
        Dim dt As DataTable = LoadGridData()

        With GridView1
            .DataSource = dt
            .DataBind()
        End With

        GridViewTool.EmptyGridShowHeader(GridView1)
    End Sub

    Private Sub GridView1_PageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles GridView1.PageIndexChanging
        ' PageIndex is set before BindGridData so that DataBind shows the new page.
        GridView1.PageIndex = e.NewPageIndex
        BindGridData()
    End Sub

    Private Sub GridView1_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridView1.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then

        End If
    End Sub

    Protected Sub btnList_Click(sender As Object, e As System.EventArgs) Handles btnList.Click
        BindGridData()
    End Sub
End Class

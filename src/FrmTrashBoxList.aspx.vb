' Lists trash-box mail rows for the session's default year, filtered by an optional group code and
' optional recipient, subject and content text. The list button and paging both call BindGridData,
' which runs LoadGridData's parameterized query over dbo.fn_GetmmsTrashBoxDT and binds GridView1.
' Page_Load binds nothing, so the grid is empty until the list button is first clicked.
Imports System.Security.Cryptography
Imports MyCoreTools
Imports MyDBTools
Imports MySessionTools
Imports MyWebTools
Imports System.Data.SqlClient
Imports EMailTools
Imports ToolsFun.StringTools

Partial Public Class FrmTrashBoxList
    Inherits MyBasePage


    ''' <summary>
    ''' Only the session is checked, not authentication; the no-cache flag is also set during Init.
    ''' </summary>
    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        CheckAuthentication = False
        CheckSession = True
        AddMetaNoCache = True
    End Sub


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

        End If
    End Sub

    Private Function LoadGridData() As DataTable
        Dim strSQL As String = ""
        Dim strCondRef1 As String = ""

        Dim sqlParamCol As New DBBaseTool.ParameterCollection
        sqlParamCol.Add(DBSQLTool.GetSqlParameter("@parMailYear", SessionManager.Default_Year, SqlDbType.SmallInt))

        ' The group code box stays editable here; when it is blank the function receives NULL for
        ' @parMailGroupCode.
        If ctl_mailGroupCode.Text.Trim <> "" Then
            sqlParamCol.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", ctl_mailGroupCode.Text.Trim, SqlDbType.VarChar))
        Else
            sqlParamCol.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", SqlTypes.SqlChars.Null, SqlDbType.VarChar))
        End If

        '3.發送對象 @parMailTo
        If ctl_mailTo.Text.Trim <> "" Then
            ' Each box adds its clause only when non-empty; entering xyz in the subject box gives
            ' @parMailSubject = %xyz% against [郵件主旨].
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

        ' Starting from Where 1=1 lets any mix of the three optional clauses follow, and rows come
        ' back with the highest [垃圾桶流水號] first.
        strSQL = " Select DISTINCT " & vbNewLine &
                 "       * " & vbNewLine &
                 "   FROM dbo.fn_GetmmsTrashBoxDT(@parMailYear, @parMailGroupCode) " & vbNewLine &
                 "   Where 1=1 " & strCondRef1 & vbNewLine &
                 "   Order By [垃圾桶流水號] Desc "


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
        ' The query is rerun on every page change, so the new page reflects the current filter box
        ' values rather than those of the earlier search.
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

Imports System.Data.SqlClient
Imports MySessionTools
Imports MyDBTools
Imports MyWebTools
Imports MyAutoDataCollection
Imports DB.ActPayee.DAT.DAL

''' <summary>
''' Lists payment batches for the session's default year, filtered by month, batch number and
''' top-level expense kind, with counts of mails still waiting and already sent for each batch. On
''' the first load the kind list is bound and the month defaults to the session month; the grid is
''' filled only when the list button is clicked. While the grid binds, each row's selection checkbox
''' is enabled or disabled from the batch's voucher and audit state.
''' </summary>
Public Class FrmBatchList
    Inherits MyCoreTools.MyBasePage

#Region "Page InitComplete"

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.CheckAuthentication = True
        Me.CheckSession = True
        Me.AddMetaNoCache = True
    End Sub

    Private Sub Page_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
    End Sub

    Private Sub Page_PreInit(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreInit
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Done only on the first request, so postbacks keep the kind and month the user picked.
        If Not IsPostBack Then
            LoadDDLAceKind()

            ddlMonth.SelectedValue = SessionManager.Default_Month
        End If
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
    End Sub

    Private Sub Page_PreRenderComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRenderComplete
    End Sub

#End Region

#Region "LoadDDL"

    Private Sub LoadDDLAceKind()
        '顯示第一層會計科目
        Dim strADD_WHERE1 As String = " And pekLevel =1"
        Dim dtAceKind As DataTable = CodActPayeeKind.GetSelectDataForDDL(, , strADD_WHERE1)
        DDLTools.BindData(ddlAceKind, dtAceKind)
    End Sub

#End Region

#Region "BindGridData"

    Private Function LoadGridData() As DataTable
        Dim strADD_WHERE As String = ""
        Dim objParam As New DBBaseTool.ParameterCollection

        ' The year always comes from the session, never from the page, and is the argument to the
        ' table-valued function.
        objParam.Add(DBSQLTool.GetSqlParameter("@parAceYear", SessionManager.Default_Year, SqlDbType.SmallInt))

        ' Month "0" means no month filter. Each filter appends an " And ..." fragment after "Where
        ' 1=1" and adds its parameter, so month 3 with batch "A01" ends the query with "Where 1=1
        ' And [月份]=@parAceMonth And [批號]=@parAceWordNum".
        If ddlMonth.SelectedValue <> "0" Then
            strADD_WHERE &= " And [月份]=@parAceMonth " & vbCrLf
            objParam.Add(DBSQLTool.GetSqlParameter("@parAceMonth", ddlMonth.SelectedValue, SqlDbType.SmallInt))
        End If

        If tbAceWordNum.Text.Trim <> "" Then
            strADD_WHERE &= " And [批號]=@parAceWordNum " & vbCrLf
            objParam.Add(DBSQLTool.GetSqlParameter("@parAceWordNum", tbAceWordNum.Text.Trim, SqlDbType.VarChar))
        End If

        ' An empty kind value means all kinds.
        If ddlAceKind.SelectedValue <> "" Then
            strADD_WHERE &= " And [費用種類代碼]=@parAceKind " & vbCrLf
            objParam.Add(DBSQLTool.GetSqlParameter("@parAceKind", ddlAceKind.SelectedValue, SqlDbType.VarChar))
        End If


        ' The correlated subqueries count rows in mmsOutBox and mmsSentBox with the batch's year
        ' and batch number. EnableEMail turns a NULL remittance flag into '0'. DISTINCT collapses
        ' duplicate rows from the function, and the highest batch numbers come first.
        Dim sqlTxt As String = _
        " Select DISTINCT" & vbCrLf & _
        "       [年度], [系統號], [月份], [開始日期]" & vbCrLf & _
        "       , [批號], [備註]" & vbCrLf & _
        "       , [資料數量], [應付總金額], [傳票號碼], [檢核旗標]" & vbCrLf & _
        "       , IsNull([是否匯款], '0') As [EnableEMail]" & vbCrLf & _
        "       , [是否審核], [是否匯款], [匯款日期] " & vbCrLf & _
        "       , (SELECT COUNT(*) FROM mmsOutBox  mob WHERE mob.mailYear=[年度] And mob.mailGroupCode=[批號]) As [待寄數量] " & vbCrLf & _
        "       , (SELECT COUNT(*) FROM mmsSentBox mob WHERE mob.mailYear=[年度] And mob.mailGroupCode=[批號]) As [已寄數量]" & vbCrLf & _
        "   FROM dbo.fn_GetActPayeeDataDT(@parAceYear) " & vbCrLf & _
        "   Where 1=1 " & vbCrLf & _
        "       " & strADD_WHERE & "   Order By [批號] Desc "

        Return DBSQLTool.GetDBTable(sqlTxt, objParam)
    End Function

    Private Sub BindGridData()
        '先載入FORM格式資料
        Dim dt As DataTable = Me.LoadGridData()

        With GridView1
            .DataSource = dt
            .DataBind()
        End With

        '在利用Gridview的樣式定義將dtGrid帶入GridView中
        GridViewTool.EmptyGridShowHeader(GridView1)
    End Sub
#End Region

#Region "Object control"
    Private Sub GridView1_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridView1.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' With aceCheckFlag "1", a row is locked once its voucher label reads "是", because
            ' checking cannot be cancelled after a voucher is issued. Otherwise a row stays locked
            ' until its accounting pass flag is "1". Open rows are enabled explicitly in both
            ' branches.
            If objParamBox.Item("aceCheckFlag") = "1" Then
                If ObjCtrlTool.GetCtrlVal(e.Row, "LBdgAceVoucherFlag") = "是" Then
                    ObjCtrlTool.SetCtrlEnabled(e.Row, "CBdgSelect", False)
                    ObjCtrlTool.SetCtrlToolTip(e.Row, "CBdgSelect", "已開立傳票，故無法取銷資料檢核。")
                Else
                    ObjCtrlTool.SetCtrlEnabled(e.Row, "CBdgSelect", True)
                End If
            Else
                If ObjCtrlTool.GetCtrlVal(e.Row, "ctl_AcePassFlag") <> "1" Then
                    ObjCtrlTool.SetCtrlEnabled(e.Row, "CBdgSelect", False)
                    ObjCtrlTool.SetCtrlToolTip(e.Row, "CBdgSelect", "會計尚未審核，故無法進行資料檢核。")
                Else
                    ObjCtrlTool.SetCtrlEnabled(e.Row, "CBdgSelect", True)
                End If
            End If
        End If
    End Sub

    Protected Sub GridView1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles GridView1.SelectedIndexChanged
    End Sub
#End Region

#Region "Button click"
    Protected Sub btnList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnList.Click
        ' Changing filters has no effect until this button is clicked.
        BindGridData()
    End Sub
#End Region

End Class

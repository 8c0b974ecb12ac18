Imports System.Web.UI.WebControls
Imports MyCoreTools
Imports MyDBTools
Imports MySessionTools

Public Class FrmOutBoxList
  Inherits MyBasePage

  ''' <summary>
  ''' Runs in the Init stage, before Page_Load, and sets three base-page switches: authentication
  ''' checking off, session checking on, and the no-cache meta tag on.
  ''' </summary>
  Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        CheckAuthentication = False
        CheckSession = True
        AddMetaNoCache = True
    End Sub

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
     If Not IsPostBack Then
          ' The group code is read from objParamBox only on the first request; on a postback the
          ' text box keeps its own value. When a code arrives, the box is locked so later searches
          ' stay in that group and the grid binds at once. When the code is blank, nothing shows
          ' until the list button is clicked.
          ctl_mailGroupCode.Text = objParamBox.Item("MailGroupCode").ToString
         If ctl_mailGroupCode.Text <> "" Then
             ctl_mailGroupCode.Enabled = False
             BindGridData()
         End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a parameterized query over fn_GetMMSOutBoxDT for the session's default year. Each
    ''' non-blank filter box adds one "And ... Like" condition, and "Where 1=1" lets every condition
    ''' start with And. A filter of "abc" becomes the pattern "%abc%", so it is a substring match.
    ''' </summary>
    Private Function LoadGridData() As DataTable
        Dim mySQL As String = ""
        Dim inWhere As String = ""
        Dim pc As New DBBaseTool.ParameterCollection
        pc.Add(DBSQLTool.GetSqlParameter("@parMailYear", SessionManager.Default_Year, SqlDbType.SmallInt))
        If ctl_mailGroupCode.Text.Trim <> "" Then
            pc.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", ctl_mailGroupCode.Text.Trim, SqlDbType.VarChar))
        Else
            ' The group parameter is always added, because the table function takes two arguments.
            ' A blank box sends SQL NULL instead of an empty string.
            pc.Add(DBSQLTool.GetSqlParameter("@parMailGroupCode", SqlTypes.SqlChars.Null, SqlDbType.VarChar))
        End If

        If ctl_mailTo.Text.Trim <> "" Then
            inWhere += " And [收件人] Like @parMailTo " & vbCrLf
            pc.Add(DBSQLTool.GetSqlParameter("@parMailTo", "%" & ctl_mailTo.Text.Trim & "%", SqlDbType.VarChar))
        End If
        If ctl_mailSubject.Text.Trim <> "" Then
            inWhere += " And [郵件主旨] Like @parMailSubject " & vbCrLf
            ' Subject and content are sent as NVarChar, while the recipient filter is sent as
            ' VarChar.
            pc.Add(DBSQLTool.GetSqlParameter("@parMailSubject", "%" & ctl_mailSubject.Text.Trim & "%", SqlDbType.NVarChar))
        End If
        If ctl_mailContent.Text.Trim <> "" Then
            inWhere += " And [郵件內容] Like @parMailContent " & vbCrLf
            pc.Add(DBSQLTool.GetSqlParameter("@parMailContent", "%" & ctl_mailContent.Text.Trim & "%", SqlDbType.NVarChar))
        End If

        mySQL = " Select DISTINCT " & vbCrLf &
                "       * " & vbCrLf &
                "   FROM dbo.fn_GetMMSOutBoxDT(@parMailYear, @parMailGroupCode) " & vbCrLf &
                "   Where 1=1 " & inWhere & vbCrLf &
                "   Order By [批號] Desc "
        Return DBSQLTool.GetDBTable(mySQL, pc)
    End Function

    ''' <summary>
    ''' Every handler that changes the page index or the data calls this method, and each call
    ''' queries the database again.
    ''' </summary>
    Private Sub BindGridData()
        Dim dtListData As DataTable = LoadGridData()
        With GridView1
            .DataSource = dtListData
            .DataBind()
        End With
        MyWebTools.GridViewTool.EmptyGridShowHeader(GridView1)
    End Sub

    ''' <summary>
    ''' The grid is bound by hand, so changing PageIndex alone shows nothing until the grid is
    ''' rebound.
    ''' </summary>
    Private Sub GridView1_PageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs) Handles GridView1.PageIndexChanging
        GridView1.PageIndex = e.NewPageIndex
        BindGridData()
    End Sub

    Private Sub GridView1_RowCommand(sender As Object, e As System.Web.UI.WebControls.GridViewCommandEventArgs) Handles GridView1.RowCommand
        If e.CommandName = "Delete" Then
            ' CommandArgument is taken as the mail number, and the year comes from the session.
            ' CInt throws if the argument is not numeric.
            Call DB.EMail.DAT.mmsOutBoxFun.MoveDataToTrashBox(SessionManager.Default_Year, CInt(e.CommandArgument))
            BindGridData()
        End If
    End Sub

    ''' <summary>
    ''' This handler is left empty on purpose. GridView raises RowDeleting for any "Delete" command,
    ''' and it throws if that event goes unhandled when no data source control is bound.
    ''' </summary>
    Private Sub GridView1_RowDeleting(sender As Object, e As System.Web.UI.WebControls.GridViewDeleteEventArgs) Handles GridView1.RowDeleting
    End Sub

    Private Sub GridView1_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridView1.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then

        End If
    End Sub

    Protected Sub btnList_Click(sender As Object, e As EventArgs) Handles btnList.Click
        BindGridData()
    End Sub

    Protected Sub btnBatchSendMail_Click(sender As Object, e As EventArgs) Handles btnBatchSendMail.Click
        Dim mailYear, mailNo As Integer
        Dim errMSG As String = ""
        Dim cn As SqlClient.SqlConnection = DBSQLTool.NewCn()
        cn.Open()
        ' GridView1.Rows holds only the rows of the current page, so checked rows on other pages
        ' are not sent. All sends share the one open connection.
        For Each rowData As GridViewRow In GridView1.Rows
            If MyWebTools.ObjCtrlTool.GetCtrlVal(rowData, "CBdgSelect") = True Then
                Try
                    ' The year is read from each row's own control, not from the session.
                    mailYear = MyWebTools.ObjCtrlTool.GetCtrlVal(rowData, "ctl_mailYear")
                    mailNo = MyWebTools.ObjCtrlTool.GetCtrlVal(rowData, "ctl_mailNo")

                    Call DB.EMail.DAT.mmsOutBoxFun.SendMail(mailYear, mailNo, , , cn)
                Catch ex As Exception
                    ' A failed row adds a line naming its recipient, and the loop goes on to the
                    ' next checked row.
                    errMSG &= "收件人：" & MyWebTools.ObjCtrlTool.GetCtrlVal(rowData, "LBdgMailTo") & "寄送失敗。" & vbCrLf
                End Try
            End If
        Next
        Call DBSQLTool.CloseCn(cn)
        ' In VB a string compared with Nothing is compared with "", so this is true when at least
        ' one row failed.
        If errMSG <> Nothing Then
            MyWebTools.WebMsgBox.Show(errMSG)
        Else
            MyWebTools.WebMsgBox.Show("郵件寄送完成。")
        End If
    End Sub
End Class

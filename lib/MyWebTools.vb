Imports System.Runtime.CompilerServices
Imports System.Web.UI.HtmlControls

Namespace MyWebTools

    ''' <summary>依 ID（不分大小寫）尋找控制項並讀寫其值。</summary>
    Public Class ObjCtrlTool

        ''' <summary>
        ''' Each control is compared, then its whole subtree, before its next sibling. The first
        ''' match wins, and Nothing means no control matched.
        ''' </summary>
        Public Shared Function FindCtrl(parParent As Control, parID As String) As Control
            For Each ctrl As Control In parParent.Controls
                If String.Equals(ctrl.ID, parID, StringComparison.OrdinalIgnoreCase) Then Return ctrl
                Dim found As Control = FindCtrl(ctrl, parID)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        Public Shared Function GetCtrlVal(parCtrl As Control) As Object
            ' ListControl is tested before ITextControl because it also implements ITextControl.
            ' The result is a Boolean for checkboxes, a String otherwise, and "" for Nothing or a
            ' control type not listed here.
            If TypeOf parCtrl Is ICheckBoxControl Then Return CType(parCtrl, ICheckBoxControl).Checked
            If TypeOf parCtrl Is ListControl Then Return CType(parCtrl, ListControl).SelectedValue
            If TypeOf parCtrl Is ITextControl Then Return CType(parCtrl, ITextControl).Text
            If TypeOf parCtrl Is HiddenField Then Return CType(parCtrl, HiddenField).Value
            If TypeOf parCtrl Is HtmlInputControl Then Return CType(parCtrl, HtmlInputControl).Value
            Return ""
        End Function

        Public Shared Function GetCtrlVal(parParent As Control, parID As String) As Object
            Return GetCtrlVal(FindCtrl(parParent, parID))
        End Function

        Public Shared Sub SetCtrlVal(parCtrl As Control, parValue As Object)
            ' DBNull and Nothing both become ""; other values use VB's string conversion, which
            ' follows the current culture for dates and numbers.
            Dim strValue As String = If(IsDBNull(parValue), "", parValue & "")
            If TypeOf parCtrl Is ICheckBoxControl Then
                ' StringToBoolean checks the box only for "1", "true" or "Y", so "" clears it.
                CType(parCtrl, ICheckBoxControl).Checked = MyTools.BooleanTool.StringToBoolean(strValue)
            ElseIf TypeOf parCtrl Is ListControl Then
                Dim ddl As ListControl = CType(parCtrl, ListControl)
                ' A value not among the items is ignored, and the current selection is kept.
                If ddl.Items.FindByValue(strValue) IsNot Nothing Then ddl.SelectedValue = strValue
            ElseIf TypeOf parCtrl Is ITextControl Then
                CType(parCtrl, ITextControl).Text = strValue
            ElseIf TypeOf parCtrl Is HiddenField Then
                CType(parCtrl, HiddenField).Value = strValue
            ElseIf TypeOf parCtrl Is HtmlInputControl Then
                CType(parCtrl, HtmlInputControl).Value = strValue
            End If
        End Sub

        Public Shared Sub SetCtrlEnabled(parParent As Control, parID As String, parEnabled As Boolean)
            ' This throws when no control has the ID, or when the control is not a WebControl,
            ' such as an HtmlInputControl.
            CType(FindCtrl(parParent, parID), WebControl).Enabled = parEnabled
        End Sub

        Public Shared Sub SetCtrlToolTip(parParent As Control, parID As String, parToolTip As String)
            CType(FindCtrl(parParent, parID), WebControl).ToolTip = parToolTip
        End Sub
    End Class

    ''' <summary>頁面載入後以 alert 顯示訊息。</summary>
    Public Class WebMsgBox
        Public Shared Sub Show(parMsg As String)
            ' JavaScriptStringEncode escapes quotes and line breaks so the message stays inside
            ' one script string literal.
            MyWebScriptTools.ScriptTool.RegisterScript("alert('" & HttpUtility.JavaScriptStringEncode(parMsg) & "');")
        End Sub
    End Class

    Public Class GridViewTool
        ''' <summary>沒有資料時仍顯示表頭。</summary>
        Public Shared Sub EmptyGridShowHeader(parGrid As GridView)
            ' Call this after binding; the second DataBind redraws the empty grid with its header.
            If parGrid.Rows.Count = 0 AndAlso Not parGrid.ShowHeaderWhenEmpty Then
                parGrid.ShowHeaderWhenEmpty = True
                parGrid.DataBind()
            End If
        End Sub
    End Class

    Public Class DDLTools
        ''' <summary>第一欄為值、第二欄為顯示文字；最前面加一個空白（全部）項目。</summary>
        Public Shared Sub BindData(parDDL As ListControl, parDT As DataTable)
            parDDL.Items.Clear()
            ' The blank item comes first, so SetCtrlVal with "" selects it.
            parDDL.Items.Add(New ListItem("", ""))
            For Each dr As DataRow In parDT.Rows
                ' Columns are read by position: column 0 gives the value and column 1 the text.
                parDDL.Items.Add(New ListItem(dr(1) & "", dr(0) & ""))
            Next
        End Sub
    End Class

    Public Class srvVariables
        Public Shared Function GetClientIP() As String
            ' This is the address of the direct peer, which is the proxy's address when a proxy
            ' sits in between; it throws outside a request.
            Return HttpContext.Current.Request.UserHostAddress
        End Function
    End Class

End Namespace

Namespace MyWebScriptTools

    Public Class ScriptTool
        ''' <summary>顯示訊息後關閉視窗。</summary>
        Public Shared Sub CloseWebPageShowMsg(parMsg As String)
            RegisterScript("alert('" & HttpUtility.JavaScriptStringEncode(parMsg) & "');window.close();")
        End Sub

        ''' <summary>把指令碼加到目前頁面；背景執行緒沒有頁面可顯示，略過。</summary>
        Friend Shared Sub RegisterScript(parScript As String)
            ' A Page exists only while a page request is handled; from other handlers, or without
            ' an HttpContext, nothing is registered.
            Dim page As Page = If(HttpContext.Current Is Nothing, Nothing, TryCast(HttpContext.Current.Handler, Page))
            If page Is Nothing Then Exit Sub
            ' Keys include the script's hash, so different messages in one request all run; the
            ' same script sent twice shares a key and is registered only once.
            page.ClientScript.RegisterStartupScript(GetType(ScriptTool), "msg" & parScript.GetHashCode, parScript, True)
        End Sub
    End Class

End Namespace

Namespace MyAutoDataCollection.CollectByAttributes

    ''' <summary>資料列的每一欄對應到頁面上 ID 為 ctl_欄位名稱 的控制項。</summary>
    Public Class SingleData
        Private Const CtrlPrefix As String = "ctl_"

        Public Shared Sub SetDataToCtrl(parPage As Control, parRow As DataRow)
            For Each col As DataColumn In parRow.Table.Columns
                Dim ctrl As Control = MyWebTools.ObjCtrlTool.FindCtrl(parPage, CtrlPrefix & col.ColumnName)
                If ctrl IsNot Nothing Then MyWebTools.ObjCtrlTool.SetCtrlVal(ctrl, parRow(col))
            Next
        End Sub

        Public Shared Sub ClearCtrlData(parPage As Control, parDT As DataTable)
            For Each col As DataColumn In parDT.Columns
                Dim ctrl As Control = MyWebTools.ObjCtrlTool.FindCtrl(parPage, CtrlPrefix & col.ColumnName)
                ' A list keeps its selection unless it has a "" item, as DDLTools.BindData adds;
                ' checkboxes are cleared.
                If ctrl IsNot Nothing Then MyWebTools.ObjCtrlTool.SetCtrlVal(ctrl, "")
            Next
        End Sub

        ''' <summary>由控制項收集一筆資料加入資料表；勾選框存為 1/0，空白的非文字欄存為 NULL。</summary>
        Public Shared Sub CollectData(parPage As Control, parDT As DataTable)
            ' Columns with no control keep the NewRow default, which is the column's DefaultValue
            ' or DBNull.
            Dim dr As DataRow = parDT.NewRow
            For Each col As DataColumn In parDT.Columns
                Dim ctrl As Control = MyWebTools.ObjCtrlTool.FindCtrl(parPage, CtrlPrefix & col.ColumnName)
                If ctrl Is Nothing Then Continue For
                Dim objValue As Object = MyWebTools.ObjCtrlTool.GetCtrlVal(ctrl)
                ' For example, a checked box gives "1", which ChangeType turns into 1 for an
                ' Integer column.
                If TypeOf objValue Is Boolean Then objValue = If(objValue, "1", "0")
                If col.DataType Is GetType(String) Then
                    ' String columns take the text as it is, so an empty box stores "" and not
                    ' NULL.
                    dr(col) = objValue
                ElseIf objValue & "" = "" Then
                    dr(col) = DBNull.Value
                Else
                    ' ChangeType parses with the current culture. Text that does not parse throws
                    ' before Rows.Add, so no row is added.
                    dr(col) = Convert.ChangeType(objValue, col.DataType)
                End If
            Next
            parDT.Rows.Add(dr)
        End Sub
    End Class

End Namespace

Namespace MyDownloadTools

    Public Class DownloadTool
        ''' <summary>把檔案內容以下載方式送出，檔名為 名稱.副檔名。</summary>
        Public Shared Sub DownloadFile(parHandler As IHttpHandler, parContent As Byte(), parFileName As String, parExtension As String)
            Dim res As HttpResponse = HttpContext.Current.Response
            res.Clear()
            res.ContentType = "application/octet-stream"
            ' UrlPathEncode percent-encodes spaces and non-ASCII characters in the name.
            res.AddHeader("Content-Disposition", "attachment; filename=" & HttpUtility.UrlPathEncode(parFileName & "." & parExtension))
            res.BinaryWrite(parContent)
            ' Response.End ends the request by throwing ThreadAbortException, so the caller's code
            ' after this call does not run.
            res.End()
        End Sub
    End Class

End Namespace

Namespace InformationSecurityDefense

    Public Class Defense_XSS
        ''' <summary>HTML 編碼；parMode 0 為一般內容。</summary>
        Public Shared Function XSSHtmlEncodeV1(parValue As String, parMode As Integer) As String
            Return HttpUtility.HtmlEncode(parValue)
        End Function
    End Class

End Namespace

Namespace MyExtensionsTools

    Public Module ExtenNum
        ''' <summary>轉成整數；空白或非數字為 0。</summary>
        <Extension()>
        Public Function ToMyInteger(parValue As String) As Integer
            Dim intValue As Integer
            ' TryParse allows surrounding spaces and a sign; Nothing, decimals and values beyond
            ' the Integer range all give 0.
            If Integer.TryParse(parValue, intValue) Then Return intValue
            Return 0
        End Function
    End Module

End Namespace

Namespace MyTools

    Public Class BooleanTool
        ''' <summary>"1"、"true"、"Y" 為 True。</summary>
        Public Shared Function StringToBoolean(parValue As String) As Boolean
            ' The value is trimmed and upper-cased first, so " y " and "True" give True, while
            ' "yes" and Nothing give False.
            Select Case (parValue & "").Trim.ToUpper
                Case "1", "TRUE", "Y"
                    Return True
            End Select
            Return False
        End Function
    End Class

End Namespace

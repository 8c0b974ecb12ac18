Imports System.Configuration

Namespace MyDBTools

    ''' <summary>
    ''' Only a holder for ParameterCollection, a plain List of SqlParameter whose items RunCommand
    ''' copies into each command.
    ''' </summary>
    Public Class DBBaseTool
        ''' <summary>SQL 參數集合。</summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class
    End Class

    ''' <summary>SQL Server 連線、交易與指令。連線字串取自 Web.config 的 EMailDB。</summary>
    Public Class DBSQLTool

        ''' <summary>
        ''' Each call returns a new connection that is not yet opened; whoever opens it must also
        ''' close it.
        ''' </summary>
        Public Shared Function NewCn() As SqlConnection
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("EMailDB").ConnectionString)
        End Function

        ''' <summary>
        ''' Disposing an uncommitted transaction rolls it back, so callers commit before this call
        ''' to keep their work.
        ''' </summary>
        Public Shared Sub CloseCn(parCn As SqlConnection, Optional parCmd As SqlCommand = Nothing, Optional parTran As SqlTransaction = Nothing)
            If parTran IsNot Nothing Then parTran.Dispose()
            If parCmd IsNot Nothing Then parCmd.Dispose()
            If parCn IsNot Nothing Then parCn.Close()
        End Sub

        ''' <summary>
        ''' 未傳入交易時開啟連線並開始交易，回傳 True；已有交易時沿用並回傳 False。
        ''' </summary>
        Public Shared Function CheckConnection(ByRef parCmd As SqlCommand, ByRef parTran As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            ' Ownership follows the transaction, not the connection: passing an open connection
            ' without a transaction still returns True, and the caller must then commit the new
            ' transaction and close it through CloseCn.
            Dim IsNewTrans As Boolean = parTran Is Nothing
            If parCn Is Nothing Then parCn = NewCn()
            If parCn.State = ConnectionState.Closed Then parCn.Open()
            If IsNewTrans Then parTran = parCn.BeginTransaction()
            If parCmd Is Nothing Then parCmd = parCn.CreateCommand()
            ' This is also set on a command that was passed in, since SqlClient refuses a command
            ' whose Transaction differs from the connection's pending one.
            parCmd.Transaction = parTran
            Return IsNewTrans
        End Function

        Public Shared Function GetSqlParameter(parName As String, parValue As Object, parType As SqlDbType) As SqlParameter
            Dim p As New SqlParameter(parName, parType)
            ' SqlClient treats a Value of Nothing as a missing parameter and fails the command, so
            ' Nothing is sent as DBNull, which reaches the server as NULL.
            p.Value = If(parValue, DBNull.Value)
            Return p
        End Function

        ''' <summary>建立指令並交給 parRun 執行；未傳入連線時自行開關連線。</summary>
        Private Shared Function RunCommand(Of T)(parSql As String, parParams As DBBaseTool.ParameterCollection, parCn As SqlConnection, parTran As SqlTransaction, parRun As Func(Of SqlCommand, T)) As T
            ' Only a connection made here is closed in the Finally. A passed connection stays open
            ' with its transaction, so several calls can share it.
            Dim IsNewCn As Boolean = parCn Is Nothing
            If IsNewCn Then parCn = NewCn()
            If parCn.State = ConnectionState.Closed Then parCn.Open()
            Try
                Using cmd As New SqlCommand(parSql, parCn, parTran)
                    If parParams IsNot Nothing Then cmd.Parameters.AddRange(parParams.ToArray)
                    RunCommand = parRun(cmd)
                    ' A SqlParameter can sit in only one command's collection at a time, so
                    ' clearing lets the same ParameterCollection be passed to a later call.
                    cmd.Parameters.Clear()
                End Using
            Finally
                If IsNewCn Then CloseCn(parCn)
            End Try
        End Function

        ''' <summary>以指令取得資料表。</summary>
        Public Shared Function GetDBTable(parSql As String, parParams As DBBaseTool.ParameterCollection, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As DataTable
            Return RunCommand(parSql, parParams, parCn, parTran,
                Function(cmd)
                    Dim dt As New DataTable
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    Return dt
                End Function)
        End Function

        ''' <summary>執行指令並回傳異動筆數。</summary>
        Public Shared Function GetDBExec(parSql As String, parParams As DBBaseTool.ParameterCollection, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As Integer
            ' Returns the rows changed by INSERT, UPDATE or DELETE, and -1 for other statements.
            Return RunCommand(parSql, parParams, parCn, parTran, Function(cmd) cmd.ExecuteNonQuery())
        End Function

    End Class

End Namespace

Namespace ToolsFun

    Public Module MsDbFun
        ''' <summary>
        ''' 取得資料表某年度的下一個序號（該年度最大號 + parInc）。傳入連線與交易時在其中查詢。
        ''' parLock 由呼叫端傳入，不另加鎖定提示。
        ''' </summary>
        Public Function GetDbTableYearInc(parTable As String, parYearCol As String, parYear As Integer, parNoCol As String, parInc As Integer, Optional parLock As Boolean = False, Optional parCn As SqlConnection = Nothing, Optional parTran As SqlTransaction = Nothing) As Integer
            Dim pc As New MyDBTools.DBBaseTool.ParameterCollection
            pc.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.SmallInt))
            pc.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parInc", parInc, SqlDbType.Int))
            ' Identifiers are joined into the text because they cannot be parameters. With parInc
            ' 1, a year with no rows gives 0 + 1 = 1, and a year whose largest number is 37 gives
            ' 38.
            Dim dt As DataTable = MyDBTools.DBSQLTool.GetDBTable("SELECT IsNull(MAX(" & parNoCol & "), 0) + @parInc FROM " & parTable & " WHERE " & parYearCol & "=@parYear", pc, parCn, parTran)
            ' An aggregate without GROUP BY returns exactly one row, so row 0 exists even for an
            ' empty year.
            Return CInt(dt.Rows(0)(0))
        End Function
    End Module

End Namespace

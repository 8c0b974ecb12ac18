Imports MyDBTools

Namespace DB.EMail.DAT.DataModule

    ''' <summary>
    ''' Holds the outbox column layout, and the DAL class of the same name inherits it. MoveData
    ''' uses ColumnList both as the INSERT column list and as the SELECT list when copying mail into
    ''' the sent and trash tables, so those tables need columns with these same names.
    ''' </summary>
    Public Class mmsOutBox
        ''' <summary>資料表的欄位，依 INSERT 的順序。</summary>
        Friend Const ColumnList As String = "mailYear,mailNo,mailFrom,mailTo,mailCC,mailBCC,mailSubject,mailContent,mailAddrReply,mailContentFormat,mailContentEncoding,mailSubjectEncoding,mailReadNotification,mailPriority,mailAttachmentCode,mailAppointmentDTime,mailDeliveryNotification,mailGroupCode,mailDataSourCode,mailSentIP,mailSentUser,mailSentDTime,mailCreateUser,mailCreateDTime,mailModifyUser,mailModifyDTime"

        ''' <summary>
        ''' CreateMail reads an outbox row through these constants rather than literal strings.
        ''' Thirteen of them are the fields it turns into a mail message.
        ''' </summary>
        Public Class TableColName
            Public Const mailAddrReply As String = "mailAddrReply"
            Public Const mailFrom As String = "mailFrom"
            ''' <summary>
            ''' mailTo, mailCC and mailBCC go through GetEMailAddrs, the plural helper, in
            ''' CreateMail. mailFrom and mailAddrReply go through GetEMailAddr, which takes a single
            ''' address.
            ''' </summary>
            Public Const mailTo As String = "mailTo"
            Public Const mailCC As String = "mailCC"
            Public Const mailBCC As String = "mailBCC"
            Public Const mailSubject As String = "mailSubject"
            Public Const mailContent As String = "mailContent"
            Public Const mailContentFormat As String = "mailContentFormat"
            Public Const mailContentEncoding As String = "mailContentEncoding"
            Public Const mailSubjectEncoding As String = "mailSubjectEncoding"
            Public Const mailReadNotification As String = "mailReadNotification"
            Public Const mailDeliveryNotification As String = "mailDeliveryNotification"
            Public Const mailPriority As String = "mailPriority"
            ''' <summary>
            ''' mailModifyDTime is also the column MoveData stamps with the current time when mail
            ''' is moved to the trash table.
            ''' </summary>
            Public Const mailModifyDTime As String = "mailModifyDTime"
            Public Const mailModifyUser As String = "mailModifyUser"
        End Class

        ''' <summary>各欄位的 SQL 參數，參數名稱為 @欄位名稱。</summary>
        Public Class TableDBParameter
            ''' <summary>
            ''' Every factory here builds its parameter through GetSqlParameter, named "@" plus the
            ''' column. The set therefore matches the placeholders that GetInsertSql derives from
            ''' ColumnList. The year is SmallInt, like the year parameter in MoveData.
            ''' </summary>
            Public Shared Function mailYear(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailYear", parValue, SqlDbType.SmallInt)
            End Function
            Public Shared Function mailNo(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailNo", parValue, SqlDbType.Int)
            End Function
            ''' <summary>
            ''' Address, subject, content and user fields use NVarChar, the Unicode type, so Chinese
            ''' names and text are kept. Code-like and time fields use VarChar.
            ''' </summary>
            Public Shared Function mailFrom(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailFrom", parValue, SqlDbType.NVarChar)
            End Function
            Public Shared Function mailTo(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailTo", parValue, SqlDbType.NVarChar)
            End Function
            Public Shared Function mailCC(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailCC", parValue, SqlDbType.NVarChar)
            End Function
            Public Shared Function mailBCC(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailBCC", parValue, SqlDbType.NVarChar)
            End Function
            Public Shared Function mailSubject(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailSubject", parValue, SqlDbType.NVarChar)
            End Function
            Public Shared Function mailContent(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailContent", parValue, SqlDbType.NVarChar)
            End Function
            Public Shared Function mailAddrReply(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailAddrReply", parValue, SqlDbType.NVarChar)
            End Function
            ''' <summary>
            ''' Format, encodings, notification flags and priority are stored as text. CreateMail
            ''' later converts that text through MailFun and StringToBoolean.
            ''' </summary>
            Public Shared Function mailContentFormat(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailContentFormat", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailContentEncoding(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailContentEncoding", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailSubjectEncoding(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailSubjectEncoding", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailReadNotification(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailReadNotification", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailPriority(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailPriority", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailAttachmentCode(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailAttachmentCode", parValue, SqlDbType.VarChar)
            End Function
            ''' <summary>
            ''' Times are passed as VarChar text rather than a date type. MoveData, for instance,
            ''' writes its time formatted as yyyy/MM/dd HH:mm:ss.
            ''' </summary>
            Public Shared Function mailAppointmentDTime(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailAppointmentDTime", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailDeliveryNotification(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailDeliveryNotification", parValue, SqlDbType.VarChar)
            End Function
            ''' <summary>
            ''' mailGroupCode is the field SendMail can filter on so that only one group of mail is
            ''' sent.
            ''' </summary>
            Public Shared Function mailGroupCode(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailGroupCode", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailDataSourCode(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailDataSourCode", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailSentIP(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailSentIP", parValue, SqlDbType.VarChar)
            End Function
            ''' <summary>
            ''' The user columns are NVarChar, while the matching time columns are VarChar.
            ''' </summary>
            Public Shared Function mailSentUser(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailSentUser", parValue, SqlDbType.NVarChar)
            End Function
            Public Shared Function mailSentDTime(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailSentDTime", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailCreateUser(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailCreateUser", parValue, SqlDbType.NVarChar)
            End Function
            Public Shared Function mailCreateDTime(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailCreateDTime", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function mailModifyUser(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailModifyUser", parValue, SqlDbType.NVarChar)
            End Function
            ''' <summary>
            ''' There are twenty-six factories in all, one for each entry in ColumnList.
            ''' </summary>
            Public Shared Function mailModifyDTime(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailModifyDTime", parValue, SqlDbType.VarChar)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Attachments follow the same pattern. This ColumnList starts with mailYear,mailNo, which
    ''' MoveData strips off so the remaining columns can be copied under a new owning number.
    ''' </summary>
    Public Class mmsOutBoxAttachment
        ''' <summary>資料表的欄位，依 INSERT 的順序。</summary>
        Friend Const ColumnList As String = "mailYear,mailNo,attNo,attFileName,attExtension,attContent,attContentType,attLength,attMemo,attDesc"

        ''' <summary>各欄位的 SQL 參數，參數名稱為 @欄位名稱。</summary>
        Public Class TableDBParameter
            ''' <summary>
            ''' These two parameters match the owning outbox row's key, so an attachment belongs to
            ''' the mail with the same year and number.
            ''' </summary>
            Public Shared Function mailYear(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailYear", parValue, SqlDbType.SmallInt)
            End Function
            Public Shared Function mailNo(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@mailNo", parValue, SqlDbType.Int)
            End Function
            ''' <summary>
            ''' attNo is the third key column. DAL lookups that pass 0 for it return every
            ''' attachment of the mail.
            ''' </summary>
            Public Shared Function attNo(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@attNo", parValue, SqlDbType.Int)
            End Function
            Public Shared Function attFileName(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@attFileName", parValue, SqlDbType.NVarChar)
            End Function
            Public Shared Function attExtension(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@attExtension", parValue, SqlDbType.VarChar)
            End Function
            ''' <summary>
            ''' The content is binary. AutoUpdate likewise sends Byte() values as VarBinary.
            ''' </summary>
            Public Shared Function attContent(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@attContent", parValue, SqlDbType.VarBinary)
            End Function
            Public Shared Function attContentType(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@attContentType", parValue, SqlDbType.VarChar)
            End Function
            Public Shared Function attLength(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@attLength", parValue, SqlDbType.Int)
            End Function
            Public Shared Function attMemo(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@attMemo", parValue, SqlDbType.NVarChar)
            End Function
            ''' <summary>
            ''' There are ten factories here, one per ColumnList entry.
            ''' </summary>
            Public Shared Function attDesc(parValue As Object) As SqlParameter
                Return DBSQLTool.GetSqlParameter("@attDesc", parValue, SqlDbType.NVarChar)
            End Function
        End Class
    End Class

End Namespace

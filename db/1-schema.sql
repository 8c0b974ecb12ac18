-- Mail boxes and the payables tables that the e-mail pages read (T-SQL, SQL Server).
-- The drafts, sent and trash boxes have the columns of the outbox.
CREATE TABLE dbo.mmsOutBox (
    mailYear smallint NOT NULL, mailNo int NOT NULL,
    mailFrom nvarchar(200) NULL, mailTo nvarchar(max) NULL, mailCC nvarchar(max) NULL, mailBCC nvarchar(max) NULL,
    mailSubject nvarchar(500) NULL, mailContent nvarchar(max) NULL, mailAddrReply nvarchar(200) NULL,
    mailContentFormat varchar(1) NULL, mailContentEncoding varchar(1) NULL, mailSubjectEncoding varchar(1) NULL,
    mailReadNotification varchar(1) NULL, mailPriority varchar(1) NULL, mailAttachmentCode varchar(50) NULL,
    mailAppointmentDTime varchar(20) NULL, mailDeliveryNotification varchar(1) NULL,
    mailGroupCode varchar(20) NULL, mailDataSourCode varchar(50) NULL, mailSentIP varchar(50) NULL,
    mailSentUser nvarchar(50) NULL, mailSentDTime varchar(20) NULL, mailCreateUser nvarchar(50) NULL,
    mailCreateDTime varchar(20) NULL, mailModifyUser nvarchar(50) NULL, mailModifyDTime varchar(20) NULL,
    CONSTRAINT PK_mmsOutBox PRIMARY KEY (mailYear, mailNo)
)
GO
CREATE TABLE dbo.mmsOutBoxAttachment (
    mailYear smallint NOT NULL, mailNo int NOT NULL, attNo int NOT NULL,
    attFileName nvarchar(200) NULL, attExtension varchar(20) NULL, attContent varbinary(max) NULL,
    attContentType varchar(100) NULL, attLength int NULL, attMemo nvarchar(500) NULL, attDesc nvarchar(500) NULL,
    CONSTRAINT PK_mmsOutBoxAttachment PRIMARY KEY (mailYear, mailNo, attNo)
)
GO
SELECT * INTO dbo.mmsDraftsBox FROM dbo.mmsOutBox WHERE 1=0
GO
ALTER TABLE dbo.mmsDraftsBox ADD CONSTRAINT PK_mmsDraftsBox PRIMARY KEY (mailNo)
GO
SELECT * INTO dbo.mmsDraftsBoxAttachment FROM dbo.mmsOutBoxAttachment WHERE 1=0
GO
ALTER TABLE dbo.mmsDraftsBoxAttachment ADD CONSTRAINT PK_mmsDraftsBoxAttachment PRIMARY KEY (mailNo, attNo)
GO
SELECT * INTO dbo.mmsSentBox FROM dbo.mmsOutBox WHERE 1=0
GO
ALTER TABLE dbo.mmsSentBox ADD mailSentNo int IDENTITY(1,1) NOT NULL CONSTRAINT PK_mmsSentBox PRIMARY KEY
GO
CREATE TABLE dbo.mmsSentBoxAttachment (
    mailSentNo int NOT NULL, attNo int NOT NULL,
    attFileName nvarchar(200) NULL, attExtension varchar(20) NULL, attContent varbinary(max) NULL,
    attContentType varchar(100) NULL, attLength int NULL, attMemo nvarchar(500) NULL, attDesc nvarchar(500) NULL,
    CONSTRAINT PK_mmsSentBoxAttachment PRIMARY KEY (mailSentNo, attNo)
)
GO
SELECT * INTO dbo.mmsTrashBox FROM dbo.mmsOutBox WHERE 1=0
GO
ALTER TABLE dbo.mmsTrashBox ADD trashNo int IDENTITY(1,1) NOT NULL CONSTRAINT PK_mmsTrashBox PRIMARY KEY
GO
CREATE TABLE dbo.mmsTrashBoxAttachment (
    trashNo int NOT NULL, attNo int NOT NULL,
    attFileName nvarchar(200) NULL, attExtension varchar(20) NULL, attContent varbinary(max) NULL,
    attContentType varchar(100) NULL, attLength int NULL, attMemo nvarchar(500) NULL, attDesc nvarchar(500) NULL,
    CONSTRAINT PK_mmsTrashBoxAttachment PRIMARY KEY (trashNo, attNo)
)
GO
CREATE TABLE dbo.sysBaseUser (
    userSysNo int NOT NULL PRIMARY KEY, userID varchar(20) NOT NULL, userName nvarchar(50) NOT NULL, userEMail varchar(200) NULL
)
GO
CREATE TABLE dbo.CodActPayeeKind (
    pekCode varchar(10) NOT NULL PRIMARY KEY, pekName nvarchar(50) NOT NULL, pekLevel smallint NOT NULL, pekParentCode varchar(10) NULL
)
GO
CREATE TABLE dbo.actPayeeEmp (
    empCode varchar(10) NOT NULL PRIMARY KEY, empName nvarchar(50) NOT NULL, deptName nvarchar(50) NULL, empEMail varchar(200) NULL
)
GO
CREATE TABLE dbo.actPayee (
    aceYear smallint NOT NULL, aceNo int NOT NULL, aceMonth smallint NOT NULL, aceStartDate varchar(10) NULL,
    aceWordNum varchar(20) NOT NULL, aceMemo nvarchar(200) NULL, aceVoucherNo int NULL,
    aceCheckFlag varchar(1) NULL, acePassFlag varchar(1) NULL, aceRemitFlag varchar(1) NULL, aceRemitDate varchar(10) NULL,
    pekCode varchar(10) NULL,
    CONSTRAINT PK_actPayee PRIMARY KEY (aceYear, aceNo)
)
GO
CREATE TABLE dbo.actPayeeDetail (
    aceYear smallint NOT NULL, aceNo int NOT NULL, acdNo int NOT NULL, empCode varchar(10) NOT NULL,
    acdAmount decimal(18,2) NOT NULL, acdMemo nvarchar(200) NULL,
    CONSTRAINT PK_actPayeeDetail PRIMARY KEY (aceYear, aceNo, acdNo)
)
GO
-- The payment batches of a year; the kind code is the level-1 kind of the batch's kind.
CREATE FUNCTION dbo.fn_GetActPayeeDataDT(@parAceYear smallint)
RETURNS TABLE AS RETURN (
    SELECT a.aceYear AS [年度], a.aceNo AS [系統號], a.aceMonth AS [月份], a.aceStartDate AS [開始日期]
         , a.aceWordNum AS [批號], a.aceMemo AS [備註]
         , (SELECT COUNT(*) FROM dbo.actPayeeDetail d WHERE d.aceYear=a.aceYear And d.aceNo=a.aceNo) AS [資料數量]
         , (SELECT CAST(IsNull(SUM(d.acdAmount), 0) AS decimal(18,2)) FROM dbo.actPayeeDetail d WHERE d.aceYear=a.aceYear And d.aceNo=a.aceNo) AS [應付總金額]
         , a.aceVoucherNo AS [傳票號碼], a.aceCheckFlag AS [檢核旗標], a.acePassFlag AS [是否審核]
         , a.aceRemitFlag AS [是否匯款], a.aceRemitDate AS [匯款日期]
         , IsNull(k.pekParentCode, a.pekCode) AS [費用種類代碼], k.pekName AS [費用種類名稱]
      FROM dbo.actPayee a LEFT JOIN dbo.CodActPayeeKind k ON k.pekCode=a.pekCode
     WHERE a.aceYear=@parAceYear
)
GO
CREATE FUNCTION dbo.fn_GetMMSOutBoxDT(@parMailYear smallint, @parMailGroupCode varchar(20))
RETURNS TABLE AS RETURN (
    SELECT mailYear, mailNo, mailGroupCode AS [批號], mailTo AS [收件人], mailSubject AS [郵件主旨]
         , mailContent AS [郵件內容], mailCreateDTime AS [建立時間]
      FROM dbo.mmsOutBox
     WHERE mailYear=@parMailYear And (@parMailGroupCode IS NULL Or mailGroupCode=@parMailGroupCode)
)
GO
CREATE FUNCTION dbo.fn_GetMMSSentBoxDT(@parMailYear smallint, @parMailGroupCode varchar(20))
RETURNS TABLE AS RETURN (
    SELECT mailSentNo AS [寄件備份流水號], mailYear, mailNo, mailGroupCode AS [批號], mailTo AS [收件人]
         , mailSubject AS [郵件主旨], mailContent AS [郵件內容], mailSentDTime AS [寄件時間]
      FROM dbo.mmsSentBox
     WHERE mailYear=@parMailYear And (@parMailGroupCode IS NULL Or mailGroupCode=@parMailGroupCode)
)
GO
CREATE FUNCTION dbo.fn_GetmmsTrashBoxDT(@parMailYear smallint, @parMailGroupCode varchar(20))
RETURNS TABLE AS RETURN (
    SELECT trashNo AS [垃圾桶流水號], mailYear, mailNo, mailGroupCode AS [批號], mailTo AS [收件人]
         , mailSubject AS [郵件主旨], mailContent AS [郵件內容], mailModifyDTime AS [刪除時間]
      FROM dbo.mmsTrashBox
     WHERE mailYear=@parMailYear And (@parMailGroupCode IS NULL Or mailGroupCode=@parMailGroupCode)
)
GO

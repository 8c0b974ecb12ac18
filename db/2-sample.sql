-- Sample data to try the pages with: year 115, three batches (102100, 102200, 102300 without payees).
INSERT INTO dbo.sysBaseUser (userSysNo, userID, userName, userEMail) VALUES
 (1, 'admin', N'王小明', 'admin@example.com'), (2, 'clerk', N'李美華', 'clerk@example.com');
INSERT INTO dbo.CodActPayeeKind (pekCode, pekName, pekLevel, pekParentCode) VALUES
 ('10', N'薪資', 1, NULL), ('1001', N'加班費', 2, '10'), ('20', N'獎金', 1, NULL), ('2001', N'績效獎金', 2, '20');
INSERT INTO dbo.actPayeeEmp (empCode, empName, deptName, empEMail) VALUES
 ('E001', N'陳大文', N'會計室', 'chen@example.com'), ('E002', N'林小芳', N'人事室', 'lin@example.com'), ('E003', N'張志明', NULL, 'zhang@example.com');
INSERT INTO dbo.actPayee (aceYear, aceNo, aceMonth, aceStartDate, aceWordNum, aceMemo, aceVoucherNo, aceCheckFlag, acePassFlag, aceRemitFlag, aceRemitDate, pekCode) VALUES
 (115, 1, 11, '115/11/01', '102100', N'十一月加班費', 5001, '1', '1', '1', '115/11/25', '1001'),
 (115, 2, 12, '115/12/01', '102200', N'十二月績效獎金', NULL, '0', '0', NULL, NULL, '2001'),
 (115, 3, 12, '115/12/05', '102300', N'十二月薪資', NULL, '0', '1', NULL, NULL, '10');
INSERT INTO dbo.actPayeeDetail (aceYear, aceNo, acdNo, empCode, acdAmount, acdMemo) VALUES
 (115, 1, 1, 'E001', 1200.00, N'平日加班'), (115, 1, 2, 'E001', 800.50, N'假日加班'),
 (115, 1, 3, 'E002', 1500.00, N'平日加班'), (115, 1, 4, 'E003', 600.00, N'平日加班'),
 (115, 2, 1, 'E001', 5000.00, N'績效獎金'), (115, 2, 2, 'E002', 4000.00, N'績效獎金');
INSERT INTO dbo.mmsOutBox (mailYear, mailNo, mailFrom, mailTo, mailCC, mailBCC, mailSubject, mailContent, mailAddrReply, mailContentFormat, mailContentEncoding, mailSubjectEncoding, mailReadNotification, mailPriority, mailAttachmentCode, mailAppointmentDTime, mailDeliveryNotification, mailGroupCode, mailDataSourCode, mailSentIP, mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime, mailModifyUser, mailModifyDTime) VALUES
 (115, 1, N'王小明<admin@example.com>', N'陳大文<chen@example.com>', '', '', N'陳大文 11月份加班費', N'11月份加班費', '', '1', '0', '0', '0', '0', '', '', '0', '102100', '115:1:1', '127.0.0.1', N'王小明', '2026/11/26 09:00:00', N'王小明', '2026/11/26 09:00:00', N'王小明', '2026/11/26 09:00:00'),
 (115, 2, N'王小明<admin@example.com>', N'林小芳<lin@example.com>', '', '', N'林小芳 12月份績效獎金', N'12月份績效獎金', '', '1', '0', '0', '0', '0', '', '', '0', '102200', '115:2:2', '127.0.0.1', N'王小明', '2026/12/10 09:00:00', N'王小明', '2026/12/10 09:00:00', N'王小明', '2026/12/10 09:00:00');
INSERT INTO dbo.mmsOutBoxAttachment (mailYear, mailNo, attNo, attFileName, attExtension, attContent, attContentType, attLength, attMemo, attDesc) VALUES
 (115, 1, 1, N'陳大文_11_Salary', 'xls', CAST('E001	1200.00' AS varbinary(max)), '', 12, N'陳大文_11月份加班費', ''),
 (115, 2, 1, N'林小芳_12_Salary', 'xls', CAST('E002	4000.00' AS varbinary(max)), '', 12, N'林小芳_12月份績效獎金', '');
INSERT INTO dbo.mmsSentBox (mailYear, mailNo, mailFrom, mailTo, mailCC, mailBCC, mailSubject, mailContent, mailAddrReply, mailContentFormat, mailContentEncoding, mailSubjectEncoding, mailReadNotification, mailPriority, mailAttachmentCode, mailAppointmentDTime, mailDeliveryNotification, mailGroupCode, mailDataSourCode, mailSentIP, mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime, mailModifyUser, mailModifyDTime) VALUES
 (115, 90, N'王小明<admin@example.com>', N'林小芳<lin@example.com>', '', '', N'林小芳 11月份加班費', N'11月份加班費', '', '1', '0', '0', '0', '0', '', '', '0', '102100', '115:1:3', '127.0.0.1', N'王小明', '2026/11/27 10:00:00', N'王小明', '2026/11/26 09:00:00', N'王小明', '2026/11/27 10:00:00');
INSERT INTO dbo.mmsSentBoxAttachment (mailSentNo, attNo, attFileName, attExtension, attContent, attContentType, attLength, attMemo, attDesc) VALUES
 (1, 1, N'林小芳_11_Salary', 'xls', CAST('E002	1500.00' AS varbinary(max)), '', 12, N'林小芳_11月份加班費', '');
INSERT INTO dbo.mmsTrashBox (mailYear, mailNo, mailFrom, mailTo, mailCC, mailBCC, mailSubject, mailContent, mailAddrReply, mailContentFormat, mailContentEncoding, mailSubjectEncoding, mailReadNotification, mailPriority, mailAttachmentCode, mailAppointmentDTime, mailDeliveryNotification, mailGroupCode, mailDataSourCode, mailSentIP, mailSentUser, mailSentDTime, mailCreateUser, mailCreateDTime, mailModifyUser, mailModifyDTime) VALUES
 (115, 91, N'王小明<admin@example.com>', N'張志明<zhang@example.com>', '', '', N'張志明 11月份加班費', N'11月份加班費', '', '1', '0', '0', '0', '0', '', '', '0', '102100', '115:1:4', '127.0.0.1', N'王小明', '', N'王小明', '2026/11/26 09:00:00', N'王小明', '2026/11/28 10:00:00');
INSERT INTO dbo.mmsTrashBoxAttachment (trashNo, attNo, attFileName, attExtension, attContent, attContentType, attLength, attMemo, attDesc) VALUES
 (1, 1, N'張志明_11_Salary', 'xls', CAST('E003	600.00' AS varbinary(max)), '', 11, N'張志明_11月份加班費', '');
INSERT INTO dbo.mmsDraftsBox (mailYear, mailNo, mailFrom, mailTo, mailSubject, mailContent, mailContentFormat, mailContentEncoding, mailSubjectEncoding, mailReadNotification, mailPriority, mailDeliveryNotification, mailGroupCode, mailCreateUser, mailCreateDTime) VALUES
 (115, 92, N'王小明<admin@example.com>', N'陳大文<chen@example.com>', N'草稿：補發通知', N'補發通知', '1', '0', '0', '0', '0', '0', '102100', N'王小明', '2026/12/01 09:00:00');
INSERT INTO dbo.mmsDraftsBoxAttachment (mailYear, mailNo, attNo, attFileName, attExtension, attContent, attContentType, attLength, attMemo, attDesc) VALUES
 (115, 92, 1, N'補發通知', 'txt', CAST('draft' AS varbinary(max)), '', 5, N'補發通知', '');
GO

-- The report back end's database on MariaDB: every table and procedure in database dbo.
CREATE DATABASE dbo;
USE dbo;
CREATE USER IF NOT EXISTS 'welnono'@'localhost' IDENTIFIED BY 'welnono';
GRANT ALL PRIVILEGES ON dbo.* TO 'welnono'@'localhost';

-- Counters of the framework's sequence numbers, one a purpose.
CREATE TABLE SeqCounter (Purpose VARCHAR(50) PRIMARY KEY, Value BIGINT NOT NULL);

CREATE TABLE SAM_tReportMaster (
    ReportCode VARCHAR(30) NOT NULL, RptOption VARCHAR(30) NULL, ReportTitle VARCHAR(100) NOT NULL,
    ReportFile VARCHAR(200) NULL, RptFormat VARCHAR(10) NOT NULL DEFAULT 'PDF', isDSreq CHAR(1) NULL);

CREATE TABLE SAM_tPdcChequeDetls (
    PK_ID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(10) NOT NULL, PrdID VARCHAR(10) NOT NULL,
    AcctID VARCHAR(20) NOT NULL, BankID VARCHAR(10) NOT NULL, ChqNo VARCHAR(20) NOT NULL, ChqDate DATE NULL,
    Amount DECIMAL(18,2) NULL, Printed CHAR(1) NOT NULL DEFAULT 'N');

-- The product kept for a menu.
CREATE TABLE SAM_tMenuProduct (MnuID VARCHAR(30) PRIMARY KEY, PrdID VARCHAR(10) NULL, DPrdID VARCHAR(10) NULL);

-- List items (value and text) kept for a purpose.
CREATE TABLE SAM_tListItem (
    Purpose VARCHAR(50) NOT NULL, ItemValue VARCHAR(50) NOT NULL, ItemText VARCHAR(200) NOT NULL,
    Filter1 VARCHAR(50) NULL, Filter2 VARCHAR(50) NULL);

CREATE TABLE SAM_tReportMenu (
    MnuID VARCHAR(30) PRIMARY KEY, ParentID VARCHAR(30) NULL, MnuName VARCHAR(100) NOT NULL,
    ReportCode VARCHAR(30) NULL, SortOrder INT NOT NULL DEFAULT 0);

-- Ids saved by OM_Report.FnDBSet under a mode and a type.
CREATE TABLE SAM_tRptDBSet (
    PK_ID INT AUTO_INCREMENT PRIMARY KEY, CVMId VARCHAR(50) NULL, FrmMode CHAR(1) NOT NULL,
    SetType VARCHAR(10) NOT NULL, SavedOn DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP);

DELIMITER //
CREATE PROCEDURE SeqNextValue(IN p_Purpose VARCHAR(50))
BEGIN
    INSERT INTO SeqCounter (Purpose, Value) VALUES (p_Purpose, 1) ON DUPLICATE KEY UPDATE Value = Value + 1;
    SELECT Value FROM SeqCounter WHERE Purpose = p_Purpose;
END //
CREATE PROCEDURE SAM_SSelectReportMenu()
BEGIN
    SELECT MnuID, ParentID, MnuName, ReportCode FROM SAM_tReportMenu ORDER BY SortOrder, MnuID;
END //
CREATE PROCEDURE SAM_SRtnListItem(IN p_Purpose VARCHAR(50), IN p_Filter1 VARCHAR(50), IN p_Filter2 VARCHAR(50))
BEGIN
    SELECT ItemValue, ItemText FROM SAM_tListItem
    WHERE Purpose = p_Purpose AND (p_Filter1 IS NULL OR Filter1 = p_Filter1) AND (p_Filter2 IS NULL OR Filter2 = p_Filter2);
END //
CREATE PROCEDURE SAM_SGetMnuPrdID(IN p_MnuID VARCHAR(30))
BEGIN
    SELECT (SELECT PrdID FROM SAM_tMenuProduct WHERE MnuID = p_MnuID) AS PrdID,
           (SELECT DPrdID FROM SAM_tMenuProduct WHERE MnuID = p_MnuID) AS DPrdID;
END //
CREATE PROCEDURE SAM_SGetNonPrintedChq(IN p_BrID VARCHAR(10), IN p_PrdID VARCHAR(10), IN p_AcctID VARCHAR(20), IN p_BankID VARCHAR(10))
BEGIN
    SELECT PK_ID, BrID, PrdID, AcctID, BankID, ChqNo, ChqDate, Amount FROM SAM_tPdcChequeDetls
    WHERE BrID = p_BrID AND PrdID = p_PrdID AND AcctID = p_AcctID AND BankID = p_BankID AND Printed = 'N'
    ORDER BY PK_ID;
END //
CREATE PROCEDURE SAM_SUpdChqPrinted(IN p_PK_ID INT)
BEGIN
    UPDATE SAM_tPdcChequeDetls SET Printed = 'Y' WHERE PK_ID = p_PK_ID;
    SELECT PK_ID FROM SAM_tPdcChequeDetls WHERE PK_ID = p_PK_ID AND Printed = 'Y';
END //
CREATE PROCEDURE SAM_SGetRptFrmt(IN p_ReportCode VARCHAR(30))
BEGIN
    SELECT RptFormat FROM SAM_tReportMaster WHERE ReportCode = p_ReportCode LIMIT 1;
END //
CREATE PROCEDURE SAM_SGetRptIsDSReq(IN p_ReportCode VARCHAR(30), IN p_Option VARCHAR(30))
BEGIN
    SELECT isDSreq FROM SAM_tReportMaster
    WHERE ReportCode = p_ReportCode AND (p_Option IS NULL OR RptOption = p_Option) LIMIT 1;
END //
CREATE PROCEDURE SAM_SGetRptData(IN p_ReportCode VARCHAR(30), IN p_Option VARCHAR(30))
BEGIN
    SELECT ReportTitle, ReportFile FROM SAM_tReportMaster
    WHERE ReportCode = p_ReportCode AND (p_Option IS NULL OR RptOption = p_Option) LIMIT 1;
END //
CREATE PROCEDURE SAM_SGetRptDataByCode(IN p_ReportCode VARCHAR(30))
BEGIN
    SELECT ReportTitle, ReportFile FROM SAM_tReportMaster WHERE ReportCode = p_ReportCode LIMIT 1;
END //
CREATE PROCEDURE SAM_SInsRptDBSet(IN p_CVMId VARCHAR(50), IN p_Mode CHAR(1), IN p_Type VARCHAR(10))
BEGIN
    INSERT INTO SAM_tRptDBSet (CVMId, FrmMode, SetType) VALUES (p_CVMId, p_Mode, p_Type);
    SELECT LAST_INSERT_ID() AS PK_ID;
END //
DELIMITER ;

-- ACCDAL schema for MariaDB (database ACC, utf8mb4, case-insensitive collation), the engine
-- behind the SQL Server stand-in. Load with: mysql ACC < db/ACCDAL.sql (re-runnable).
SET NAMES utf8mb4;
SET FOREIGN_KEY_CHECKS = 0;

-- ==== Tables ====
DROP TABLE IF EXISTS AccFirstClass, AccSecondClass, AccThirdClass, AccFourthClass, Department,
  AccItem, AccItemDetail, AccRecord, AccRecordDetail, Customer, Supplier, Bank, BankAccount,
  Users, Modules, Programs, UserAuthority, SetParameter;

CREATE TABLE AccFirstClass (
  FirstClassID varchar(4) NOT NULL PRIMARY KEY,
  FirstClassChineseName varchar(50),
  FirstClassEnglishName varchar(100));

CREATE TABLE AccSecondClass (
  SecondClassID varchar(4) NOT NULL PRIMARY KEY,
  SecondClassChineseName varchar(50),
  SecondClassEnglishName varchar(100),
  FirstClassID varchar(4) NOT NULL,
  CONSTRAINT FK_AccSecondClass_AccFirstClass FOREIGN KEY (FirstClassID) REFERENCES AccFirstClass (FirstClassID));

CREATE TABLE AccThirdClass (
  ThirdClassID varchar(4) NOT NULL PRIMARY KEY,
  ThirdClassChineseName varchar(50),
  ThirdClassEnglishName varchar(100),
  SecondClassID varchar(4) NOT NULL,
  CONSTRAINT FK_AccThirdClass_AccSecondClass FOREIGN KEY (SecondClassID) REFERENCES AccSecondClass (SecondClassID));

CREATE TABLE AccFourthClass (
  FourthClassID varchar(4) NOT NULL PRIMARY KEY,
  FourthClassChineseName varchar(50),
  FourthClassEnglishName varchar(100),
  ThirdClassID varchar(4) NOT NULL,
  CONSTRAINT FK_AccFourthClass_AccThirdClass FOREIGN KEY (ThirdClassID) REFERENCES AccThirdClass (ThirdClassID));

CREATE TABLE Department (
  DepNo varchar(10) NOT NULL PRIMARY KEY,
  DepName varchar(30));

CREATE TABLE AccItem (
  ItemID varchar(12) NOT NULL PRIMARY KEY,
  ItemChineseName varchar(100),
  ItemEnglishName varchar(100),
  Notes varchar(200),
  AccTorF tinyint(1) DEFAULT 0,
  FourthClassID varchar(4),
  DBalance decimal(18,2) DEFAULT 0,
  CBalance decimal(18,2) DEFAULT 0,
  KEY IX_AccItem_FourthClassID (FourthClassID),
  CONSTRAINT FK_AccItem_AccFourthClass FOREIGN KEY (FourthClassID) REFERENCES AccFourthClass (FourthClassID));

CREATE TABLE AccItemDetail (
  ItemID varchar(12) NOT NULL,
  DepNo varchar(10) NOT NULL,
  DBalance decimal(18,2) DEFAULT 0,
  CBalance decimal(18,2) DEFAULT 0,
  Notes varchar(200),
  PRIMARY KEY (ItemID, DepNo),
  CONSTRAINT FK_AccItemDetail_AccItem FOREIGN KEY (ItemID) REFERENCES AccItem (ItemID),
  CONSTRAINT FK_AccItemDetail_Department FOREIGN KEY (DepNo) REFERENCES Department (DepNo));

CREATE TABLE AccRecord (
  RecordID varchar(4) NOT NULL PRIMARY KEY,
  RecordName varchar(50),
  VoucherType varchar(1));

CREATE TABLE AccRecordDetail (
  RecordID varchar(4) NOT NULL,
  SEQ int NOT NULL,
  ItemID varchar(12),
  DepNo varchar(10),
  Notes varchar(200),
  DAmount decimal(18,2) DEFAULT 0,
  CAmount decimal(18,2) DEFAULT 0,
  PRIMARY KEY (RecordID, SEQ),
  CONSTRAINT FK_AccRecordDetail_AccRecord FOREIGN KEY (RecordID) REFERENCES AccRecord (RecordID));

CREATE TABLE Customer (
  CustomerID varchar(8) NOT NULL PRIMARY KEY,
  CustomerAttribName varchar(10),
  CustomerName varchar(60),
  InvoiceNo varchar(8),
  Owner varchar(8),
  RocID varchar(10),
  ContactMan1 varchar(10),
  ContactMan2 varchar(10),
  ContactPhone1 varchar(20),
  ContactPhone2 varchar(20),
  Fax varchar(20),
  SalesManID varchar(4),
  CustomerAddress varchar(50),
  DeliveryAddress varchar(50),
  InvoiceAddress varchar(50),
  PayDays decimal(3,0) DEFAULT 0,
  CreditLine decimal(12,0) DEFAULT 0,
  CreditBalance decimal(12,0) DEFAULT 0,
  LastDeliveryDate datetime,
  Advance decimal(12,0) DEFAULT 0,
  Notes varchar(100),
  ARItemID varchar(12),
  BLItemID varchar(12),
  PRItemID varchar(12),
  KEY IX_Customer_InvoiceNo (InvoiceNo));

CREATE TABLE Supplier (
  SupplierID varchar(8) NOT NULL PRIMARY KEY,
  SupplierAttribName varchar(10),
  SupplierName varchar(60),
  InvoiceNo varchar(8),
  Owner varchar(8),
  RocID varchar(10),
  Phone1 varchar(20),
  Phone2 varchar(20),
  Fax varchar(20),
  ContactName1 varchar(8),
  ContactName2 varchar(8),
  CompanyAddress varchar(50),
  DeliveryAddress varchar(50),
  InvoiceAddress varchar(50),
  LastPurchaseDate datetime,
  PayDays decimal(3,0) DEFAULT 0,
  Prepaid decimal(12,0) DEFAULT 0,
  Notes varchar(100),
  ARItemID varchar(12),
  BLItemID varchar(12),
  PRItemID varchar(12),
  KEY IX_Supplier_InvoiceNo (InvoiceNo));

CREATE TABLE Bank (
  BankID varchar(8) NOT NULL PRIMARY KEY,
  BankAttribName varchar(100),
  BankName varchar(100));

CREATE TABLE BankAccount (
  AccountID varchar(10) NOT NULL PRIMARY KEY,
  BankID varchar(8),
  AccountNo varchar(30),
  ItemID varchar(12),
  BankAddress varchar(100),
  BankTEL varchar(20),
  BankMan varchar(10),
  Notes varchar(200),
  StartBalance decimal(18,2) DEFAULT 0,
  EndBalance decimal(18,2) DEFAULT 0,
  SafeBalance decimal(18,2) DEFAULT 0,
  CONSTRAINT FK_BankAccount_Bank FOREIGN KEY (BankID) REFERENCES Bank (BankID));

CREATE TABLE Users (
  UserID varchar(10) NOT NULL PRIMARY KEY,
  UserName varchar(20),
  PasswordCode varchar(20),
  IsAdmin tinyint(1) NOT NULL DEFAULT 0);

CREATE TABLE Modules (
  ModuleID varchar(10) NOT NULL PRIMARY KEY,
  ModuleName varchar(30),
  SequenceNo varchar(2));

-- RunAt: where the program runs (sp_GetAuthorizationData's @runat); the library is the data
-- layer of a Windows program, so every program here runs at 'WIN'.
CREATE TABLE Programs (
  ProgramID varchar(10) NOT NULL PRIMARY KEY,
  ProgramName varchar(50),
  RunAt varchar(20) NOT NULL DEFAULT 'WIN');

-- A user's rights go with the user (SY110 deletes or renumbers users).
CREATE TABLE UserAuthority (
  UserID varchar(10) NOT NULL,
  ProgramID varchar(10) NOT NULL,
  Running tinyint(1) DEFAULT 1,
  PRIMARY KEY (UserID, ProgramID),
  CONSTRAINT FK_UserAuthority_Users FOREIGN KEY (UserID) REFERENCES Users (UserID)
    ON DELETE CASCADE ON UPDATE CASCADE,
  CONSTRAINT FK_UserAuthority_Programs FOREIGN KEY (ProgramID) REFERENCES Programs (ProgramID));

CREATE TABLE SetParameter (
  ParName varchar(20) NOT NULL PRIMARY KEY,
  ParValue varchar(200));

-- ==== Start rows ====
INSERT INTO SetParameter (ParName, ParValue) VALUES
  ('accYear', CAST(YEAR(CURDATE()) AS char)), ('accMon', '01'), ('accDays', '7'),
  ('accStart', CAST(YEAR(CURDATE()) AS char)), ('accCloseDate', ''),
  ('accDateStyle', 'C'), ('accVouEncode', 'YYYYMMDD0000'), ('accCur', 'NTD'),
  ('acc1111', '1111'), ('acc3351', '3351'), ('acc3352', '3352'), ('acc3353', '3353'),
  ('comCompanyName', ''), ('comUnifyNo', ''), ('comAttribName', ''), ('comAddress', ''),
  ('comTaxNo', ''), ('comTel', ''), ('comFax', ''), ('comIndustryID', ''), ('comBoss', ''),
  ('comEmail', ''), ('comSite', ''), ('comUseHyperWeb', '0'), ('comHyperWebString', ''),
  ('comRegisterCode', '');

INSERT INTO Modules (ModuleID, ModuleName, SequenceNo) VALUES
  ('BA', '基本資料', '1'), ('VO', '傳票作業', '2'), ('BI', '票據作業', '3'),
  ('PR', '帳務報表', '4'), ('TL', '資料檢查', '5'), ('SY', '系統管理', '6');

INSERT INTO Programs (ProgramID, ProgramName) VALUES
  ('BAS100', '會計科目分類'), ('BAS110', '部門資料'), ('BAS120', '會計科目'),
  ('BAS130', '記帳群組'), ('BAS140', '客戶資料'), ('BAS150', '廠商資料'),
  ('BAS160', '銀行資料'), ('BAS170', '銀行帳戶'),
  ('VOU100', '傳票輸入'), ('BIL100', '應收應付票據'),
  ('PRT100', '傳票明細表'), ('PRT110', '現金日記帳'), ('PRT120', '分類帳'),
  ('PRT130', '科目餘額表'), ('PRT140', '試算表'), ('PRT150', '損益表'),
  ('PRT160', '月損益表'), ('PRT161', '資產負債表'), ('PRT170', '科目彙總表'),
  ('PRT180', '部門科目彙總表'), ('PRT190', '月份科目彙總表'),
  ('TL200', '進銷單據檢查'),
  ('SY110', '使用者資料'), ('SY118', '模組資料'), ('SY130', '使用者權限'),
  ('SY140', '變更密碼'), ('SY150', '註冊資料');

-- The chart's upper levels (BAS100 writes only the fourth level): the eight first-level classes,
-- one second- and one third-level class under each, and the class path and items of the cash
-- and equity items that the settings acc1111 and acc3351-acc3353 name.
INSERT INTO AccFirstClass (FirstClassID, FirstClassChineseName, FirstClassEnglishName) VALUES
  ('1', '資產', 'Assets'), ('2', '負債', 'Liabilities'), ('3', '權益', 'Equity'),
  ('4', '營業收入', 'Operating revenue'), ('5', '營業成本', 'Operating costs'),
  ('6', '營業費用', 'Operating expenses'), ('7', '營業外收益及費損', 'Non-operating income and expenses'),
  ('8', '所得稅費用', 'Income tax expense');

INSERT INTO AccSecondClass (SecondClassID, SecondClassChineseName, SecondClassEnglishName, FirstClassID) VALUES
  ('11', '流動資產', 'Current assets', '1'), ('21', '流動負債', 'Current liabilities', '2'),
  ('33', '保留盈餘', 'Retained earnings', '3'), ('41', '銷貨收入', 'Sales revenue', '4'),
  ('51', '銷貨成本', 'Cost of goods sold', '5'), ('61', '推銷費用', 'Selling expenses', '6'),
  ('71', '營業外收益', 'Non-operating income', '7'), ('81', '所得稅費用', 'Income tax expense', '8');

INSERT INTO AccThirdClass (ThirdClassID, ThirdClassChineseName, ThirdClassEnglishName, SecondClassID) VALUES
  ('111', '現金及約當現金', 'Cash and cash equivalents', '11'), ('211', '短期借款', 'Short-term borrowings', '21'),
  ('335', '未分配盈餘', 'Unappropriated retained earnings', '33'), ('411', '銷貨收入', 'Sales revenue', '41'),
  ('511', '銷貨成本', 'Cost of goods sold', '51'), ('615', '推銷費用', 'Selling expenses', '61'),
  ('711', '利息收入', 'Interest income', '71'), ('811', '所得稅費用', 'Income tax expense', '81');

INSERT INTO AccFourthClass (FourthClassID, FourthClassChineseName, FourthClassEnglishName, ThirdClassID) VALUES
  ('1111', '現金', 'Cash', '111'), ('3351', '累積盈虧', 'Accumulated profit or loss', '335'),
  ('3352', '前期損益調整', 'Prior-period adjustments', '335'), ('3353', '本期損益', 'Profit or loss of the period', '335');

INSERT INTO AccItem (ItemID, ItemChineseName, ItemEnglishName, FourthClassID) VALUES
  ('1111', '現金', 'Cash', '1111'), ('3351', '累積盈虧', 'Accumulated profit or loss', '3351'),
  ('3352', '前期損益調整', 'Prior-period adjustments', '3352'), ('3353', '本期損益', 'Profit or loss of the period', '3353');

-- ==== Procedures: system, users, settings ====
-- Column names that equal a parameter name are always qualified: MariaDB reads an unqualified
-- name as the routine's parameter.
DELIMITER //

CREATE OR REPLACE PROCEDURE sp_GetAuthorizationData(userNo varchar(20), runat varchar(20))
BEGIN
  SELECT m.ModuleID, m.ModuleName, m.SequenceNo, p.ProgramID, p.ProgramName, p.RunAt
  FROM UserAuthority a
  JOIN Programs p ON p.ProgramID = a.ProgramID
  LEFT JOIN Modules m ON m.ModuleID = LEFT(p.ProgramID, 2)
  WHERE a.UserID = userNo AND a.Running = 1 AND (IFNULL(runat, '') = '' OR p.RunAt = runat)
  ORDER BY CAST(m.SequenceNo AS SIGNED), m.ModuleID, p.ProgramID;
END//

CREATE OR REPLACE PROCEDURE sp_GetParValue(ParName varchar(50))
BEGIN
  SELECT s.ParName, s.ParValue FROM SetParameter s WHERE s.ParName = ParName;
END//

-- Sets one parameter, adding it when missing; one statement runs, so the caller sees 1 row
-- changed (with the client's found-rows flag, as SQL Server counts an unchanged UPDATE).
CREATE OR REPLACE PROCEDURE acc_SetParameter(pName varchar(50), pValue varchar(255))
BEGIN
  IF EXISTS (SELECT 1 FROM SetParameter WHERE ParName = pName) THEN
    UPDATE SetParameter SET ParValue = pValue WHERE ParName = pName;
  ELSE
    INSERT INTO SetParameter (ParName, ParValue) VALUES (pName, pValue);
  END IF;
END//

CREATE OR REPLACE PROCEDURE sp_ParamUpdate(ParName varchar(50), ParValue varchar(255))
BEGIN
  CALL acc_SetParameter(ParName, ParValue);
END//

CREATE OR REPLACE PROCEDURE sp_ParamSelect(ParName varchar(50), OUT ParValue varchar(255))
BEGIN
  SET ParValue = (SELECT s.ParValue FROM SetParameter s WHERE s.ParName = ParName);
END//

CREATE OR REPLACE PROCEDURE sp_SelectAccData()
BEGIN
  SELECT MAX(CASE ParName WHEN 'accDateStyle' THEN ParValue END) AS DateStyle,
         MAX(CASE ParName WHEN 'accVouEncode' THEN ParValue END) AS VouEncode,
         MAX(CASE ParName WHEN 'accYear' THEN ParValue END) AS Year,
         MAX(CASE ParName WHEN 'accMon' THEN ParValue END) AS Mon,
         MAX(CASE ParName WHEN 'accCur' THEN ParValue END) AS Cur,
         MAX(CASE ParName WHEN 'acc1111' THEN ParValue END) AS a1111,
         MAX(CASE ParName WHEN 'acc3351' THEN ParValue END) AS a3351,
         MAX(CASE ParName WHEN 'acc3352' THEN ParValue END) AS a3352,
         MAX(CASE ParName WHEN 'acc3353' THEN ParValue END) AS a3353,
         MAX(CASE ParName WHEN 'accStart' THEN ParValue END) AS Start,
         MAX(CASE ParName WHEN 'accCloseDate' THEN ParValue END) AS CloseDate
  FROM SetParameter;
END//

CREATE OR REPLACE PROCEDURE sp_UpdateAccData(DateStyle varchar(10), VouEncode varchar(20),
  Year varchar(10), Mon varchar(10), Cur varchar(10), a1111 varchar(20), a3351 varchar(20),
  a3352 varchar(20), a3353 varchar(20), Start varchar(10))
BEGIN
  CALL acc_SetParameter('accDateStyle', DateStyle); CALL acc_SetParameter('accVouEncode', VouEncode);
  CALL acc_SetParameter('accYear', Year); CALL acc_SetParameter('accMon', Mon);
  CALL acc_SetParameter('accCur', Cur); CALL acc_SetParameter('acc1111', a1111);
  CALL acc_SetParameter('acc3351', a3351); CALL acc_SetParameter('acc3352', a3352);
  CALL acc_SetParameter('acc3353', a3353); CALL acc_SetParameter('accStart', Start);
END//

CREATE OR REPLACE PROCEDURE sp_SelectCompanyData()
BEGIN
  SELECT MAX(CASE ParName WHEN 'comCompanyName' THEN ParValue END) AS CompanyName,
         MAX(CASE ParName WHEN 'comUnifyNo' THEN ParValue END) AS UnifyNo,
         MAX(CASE ParName WHEN 'comAttribName' THEN ParValue END) AS AttribName,
         MAX(CASE ParName WHEN 'comAddress' THEN ParValue END) AS Address,
         MAX(CASE ParName WHEN 'comTaxNo' THEN ParValue END) AS TaxNo,
         MAX(CASE ParName WHEN 'comTel' THEN ParValue END) AS Tel,
         MAX(CASE ParName WHEN 'comFax' THEN ParValue END) AS Fax,
         MAX(CASE ParName WHEN 'comIndustryID' THEN ParValue END) AS IndustryID,
         MAX(CASE ParName WHEN 'comBoss' THEN ParValue END) AS Boss,
         MAX(CASE ParName WHEN 'comEmail' THEN ParValue END) AS Email,
         MAX(CASE ParName WHEN 'comSite' THEN ParValue END) AS Site,
         MAX(CASE ParName WHEN 'comUseHyperWeb' THEN ParValue END) AS UseHyperWeb,
         MAX(CASE ParName WHEN 'comHyperWebString' THEN ParValue END) AS HyperWebString,
         MAX(CASE ParName WHEN 'comRegisterCode' THEN ParValue END) AS RegisterCode
  FROM SetParameter;
END//

CREATE OR REPLACE PROCEDURE sp_UpdateCompanyData(UnifyNo varchar(20), AttribName varchar(200),
  Address varchar(200), TaxNo varchar(200), Tel varchar(200), Fax varchar(200),
  IndustryID varchar(200), Boss varchar(200), Email varchar(200), Site varchar(200),
  UseHyperWeb varchar(10))
BEGIN
  CALL acc_SetParameter('comUnifyNo', UnifyNo); CALL acc_SetParameter('comAttribName', AttribName);
  CALL acc_SetParameter('comAddress', Address); CALL acc_SetParameter('comTaxNo', TaxNo);
  CALL acc_SetParameter('comTel', Tel); CALL acc_SetParameter('comFax', Fax);
  CALL acc_SetParameter('comIndustryID', IndustryID); CALL acc_SetParameter('comBoss', Boss);
  CALL acc_SetParameter('comEmail', Email); CALL acc_SetParameter('comSite', Site);
  CALL acc_SetParameter('comUseHyperWeb', UseHyperWeb);
END//

CREATE OR REPLACE PROCEDURE sp_UpdateCompanyData2(CompanyName varchar(200), RegisterCode varchar(200))
BEGIN
  CALL acc_SetParameter('comCompanyName', CompanyName);
  CALL acc_SetParameter('comRegisterCode', RegisterCode);
END//

CREATE OR REPLACE PROCEDURE sp_DataCount()
BEGIN
  SELECT COUNT(*) AS DataCount FROM AccVoucher;
END//

CREATE OR REPLACE PROCEDURE sp_CheckItemDetail()
BEGIN
  SELECT COUNT(*) AS DataCount FROM AccItemDetail;
END//

CREATE OR REPLACE PROCEDURE sp_CheckVouDetail()
BEGIN
  SELECT COUNT(*) AS DataCount FROM AccVoucherDetail;
END//

-- TableName arrives cut to 10 characters ('BankAccount' as 'BankAccoun'); BAS100 stands for the
-- fourth-level classes. An unknown name counts 0.
CREATE OR REPLACE PROCEDURE sp_CheckDuplicate(TableName varchar(50), Value varchar(50))
BEGIN
  DECLARE t varchar(10) DEFAULT LEFT(IFNULL(TableName, ''), 10);
  IF t = 'BAS100' THEN SELECT COUNT(*) AS DataCount FROM AccFourthClass x WHERE x.FourthClassID = Value;
  ELSEIF t = 'Department' THEN SELECT COUNT(*) AS DataCount FROM Department x WHERE x.DepNo = Value;
  ELSEIF t = 'AccItem' THEN SELECT COUNT(*) AS DataCount FROM AccItem x WHERE x.ItemID = Value;
  ELSEIF t = 'AccRecord' THEN SELECT COUNT(*) AS DataCount FROM AccRecord x WHERE x.RecordID = Value;
  ELSEIF t = 'Customer' THEN SELECT COUNT(*) AS DataCount FROM Customer x WHERE x.CustomerID = Value;
  ELSEIF t = 'Supplier' THEN SELECT COUNT(*) AS DataCount FROM Supplier x WHERE x.SupplierID = Value;
  ELSEIF t = 'Bank' THEN SELECT COUNT(*) AS DataCount FROM Bank x WHERE x.BankID = Value;
  ELSEIF t = 'BankAccoun' THEN SELECT COUNT(*) AS DataCount FROM BankAccount x WHERE x.AccountID = Value;
  ELSEIF t = 'AccVoucher' THEN SELECT COUNT(*) AS DataCount FROM AccVoucher x WHERE x.VoucherID = Value;
  ELSE SELECT 0 AS DataCount;
  END IF;
END//

CREATE OR REPLACE PROCEDURE sp_INVCheckUserID(UserID varchar(20))
BEGIN
  SELECT COUNT(*) AS DataCount FROM Users u WHERE u.UserID = UserID;
END//

-- Gives the user every program of the module he lacks (Running 1); ends with the INSERT, whose
-- row count is the number of rights added.
CREATE OR REPLACE PROCEDURE sp_INVInsertUserAuthority(UserID varchar(20), ModuleID varchar(20))
BEGIN
  INSERT INTO UserAuthority (UserID, ProgramID, Running)
  SELECT UserID, p.ProgramID, 1 FROM Programs p
  WHERE LEFT(p.ProgramID, 2) = ModuleID
    AND NOT EXISTS (SELECT 1 FROM UserAuthority a WHERE a.UserID = UserID AND a.ProgramID = p.ProgramID);
END//

CREATE OR REPLACE PROCEDURE sp_INVCheckUserPassword(UserID varchar(20), Password varchar(50))
BEGIN
  SELECT CASE WHEN EXISTS (SELECT 1 FROM Users u WHERE u.UserID = UserID
    AND IFNULL(u.PasswordCode, '') = IFNULL(Password, '')) THEN 1 ELSE 0 END AS Result;
END//

CREATE OR REPLACE PROCEDURE sp_INVUpdatePassword(UserID varchar(20), NewPassword varchar(50))
BEGIN
  UPDATE Users u SET u.PasswordCode = NewPassword WHERE u.UserID = UserID;
END//

-- ==== Procedures: lookups and master-data checks ====
CREATE OR REPLACE PROCEDURE sp_GetItemData(ItemID varchar(20))
BEGIN
  SELECT i.ItemID, i.ItemChineseName, i.ItemEnglishName, i.AccTorF
  FROM AccItem i WHERE i.ItemID = TRIM(ItemID);
END//

CREATE OR REPLACE PROCEDURE sp_GetBankData(BankID varchar(20))
BEGIN
  SELECT b.BankID, b.BankAttribName, b.BankName FROM Bank b WHERE b.BankID = TRIM(BankID);
END//

CREATE OR REPLACE PROCEDURE sp_GetClassData(ClassID varchar(20))
BEGIN
  SELECT f.FourthClassID, f.FourthClassChineseName, f.FourthClassEnglishName, f.ThirdClassID,
         t.ThirdClassChineseName
  FROM AccFourthClass f LEFT JOIN AccThirdClass t ON t.ThirdClassID = f.ThirdClassID
  WHERE f.FourthClassID = TRIM(ClassID);
END//

CREATE OR REPLACE PROCEDURE sp_GetDepData(DepNo varchar(20))
BEGIN
  SELECT d.DepNo, d.DepName FROM Department d WHERE d.DepNo = TRIM(DepNo);
END//

CREATE OR REPLACE PROCEDURE sp_GetDepID(DepName varchar(50))
BEGIN
  SELECT d.DepNo, d.DepName FROM Department d WHERE d.DepName = TRIM(DepName) ORDER BY d.DepNo;
END//

CREATE OR REPLACE PROCEDURE sp_INVGetCustomerData(CustomerID varchar(20))
BEGIN
  SELECT * FROM Customer c WHERE c.CustomerID = TRIM(CustomerID);
END//

CREATE OR REPLACE PROCEDURE sp_INVGetSupplierData(SupplierID varchar(20))
BEGIN
  SELECT * FROM Supplier s WHERE s.SupplierID = TRIM(SupplierID);
END//

CREATE OR REPLACE PROCEDURE sp_INVGetCustomerData_2(UnifyNo varchar(20))
BEGIN
  SELECT * FROM Customer c WHERE c.InvoiceNo = TRIM(UnifyNo) ORDER BY c.CustomerID;
END//

CREATE OR REPLACE PROCEDURE sp_INVGetSupplierData_2(UnifyNo varchar(20))
BEGIN
  SELECT * FROM Supplier s WHERE s.InvoiceNo = TRIM(UnifyNo) ORDER BY s.SupplierID;
END//

CREATE OR REPLACE PROCEDURE sp_GetStartAccountAMT()
BEGIN
  SELECT CAST(IFNULL(SUM(DBalance), 0) AS decimal(18,2)) AS DAMT,
         CAST(IFNULL(SUM(CBalance), 0) AS decimal(18,2)) AS CAMT,
         CAST(IFNULL(SUM(DBalance), 0) - IFNULL(SUM(CBalance), 0) AS decimal(18,2)) AS Bal
  FROM AccItem;
END//

CREATE OR REPLACE PROCEDURE sp_GetAccountValue(AccountID varchar(20))
BEGIN
  SELECT a.BankID, b.BankAttribName, a.AccountNo, a.ItemID, a.EndBalance
  FROM BankAccount a LEFT JOIN Bank b ON b.BankID = a.BankID
  WHERE a.AccountID = TRIM(AccountID);
END//

CREATE OR REPLACE PROCEDURE sp_GetAccountItemValue(AccountID varchar(20))
BEGIN
  SELECT a.ItemID, i.ItemChineseName, a.AccountNo, b.BankAttribName
  FROM BankAccount a LEFT JOIN AccItem i ON i.ItemID = a.ItemID LEFT JOIN Bank b ON b.BankID = a.BankID
  WHERE a.AccountID = TRIM(AccountID);
END//

CREATE OR REPLACE PROCEDURE sp_GetCustomerItemValue(CustomerID varchar(20))
BEGIN
  SELECT c.ARItemID, c.BLItemID, c.PRItemID, c.CustomerAttribName
  FROM Customer c WHERE c.CustomerID = TRIM(CustomerID);
END//

CREATE OR REPLACE PROCEDURE sp_GetSupplierItemValue(SupplierID varchar(20))
BEGIN
  SELECT s.ARItemID, s.BLItemID, s.PRItemID, s.SupplierAttribName
  FROM Supplier s WHERE s.SupplierID = TRIM(SupplierID);
END//

CREATE OR REPLACE PROCEDURE sp_INVCheckCustomerID(CustomerID varchar(20))
BEGIN
  SELECT COUNT(*) AS DataCount FROM Customer c WHERE c.CustomerID = CustomerID;
END//

CREATE OR REPLACE PROCEDURE sp_INVCheckCustomerUnifyNo(UnifyNo varchar(20))
BEGIN
  SELECT COUNT(*) AS DataCount FROM Customer c WHERE c.InvoiceNo = UnifyNo;
END//

CREATE OR REPLACE PROCEDURE sp_INVCheckSupplierID(SupplierID varchar(20))
BEGIN
  SELECT COUNT(*) AS DataCount FROM Supplier s WHERE s.SupplierID = SupplierID;
END//

CREATE OR REPLACE PROCEDURE sp_INVCheckSupplierUnifyNo(UnifyNo varchar(20))
BEGIN
  SELECT COUNT(*) AS DataCount FROM Supplier s WHERE s.InvoiceNo = UnifyNo;
END//

CREATE OR REPLACE PROCEDURE sp_INVCheckBankID(BankID varchar(20))
BEGIN
  SELECT COUNT(*) AS DataCount FROM Bank b WHERE b.BankID = BankID;
END//

CREATE OR REPLACE PROCEDURE sp_CheckBillingID(BillingType varchar(10), BillingID varchar(20))
BEGIN
  SELECT COUNT(*) AS DataCount FROM AccBilling b WHERE b.Type = BillingType AND b.BillingID = BillingID;
END//

DELIMITER ;

-- ==== Vouchers, bills, bank, year end, reports (second part) ====
-- Balance sign rule (AccDataHelper.VouPost): items starting "1"-"3" D-C, others C-D.
-- AccBalance: Year = Western yyyy, Mon "01".."12" = the month's postings, "00" = the opening the
-- year-end close carried in. AccItemDetail holds the openings of every year before the first
-- carried one.
SET NAMES utf8mb4 COLLATE utf8mb4_unicode_ci;

CREATE OR REPLACE TABLE AccVoucher (
  VoucherID varchar(12) NOT NULL PRIMARY KEY, VoucherType varchar(1), VoucherDate datetime,
  Status varchar(1), SysUser varchar(10), SysDate datetime, AppUser varchar(10), AppDate datetime,
  Amount decimal(15,2) DEFAULT 0, Notes varchar(200), Source varchar(50), VouCount int,
  KEY (VoucherDate));
CREATE OR REPLACE TABLE AccVoucherDetail (
  VoucherID varchar(12) NOT NULL, SEQ int NOT NULL, ItemID varchar(12), DepNo varchar(10),
  Notes varchar(200), DAmount decimal(15,2) DEFAULT 0, CAmount decimal(15,2) DEFAULT 0,
  Number varchar(12), PRIMARY KEY (VoucherID, SEQ), KEY (ItemID));
CREATE OR REPLACE TABLE AccBilling (
  Type varchar(1) NOT NULL, BillingID varchar(12) NOT NULL, BillingDate datetime,
  CustomerID varchar(8), SupplierID varchar(8), AccountID varchar(10), BankID varchar(8),
  AccountNo varchar(30), DueDate datetime, Amount decimal(15,2) DEFAULT 0, DepNo varchar(10),
  BillingKind varchar(1), PreCashDay datetime, Status varchar(1), Notes varchar(200),
  SysUser varchar(10), SysDate datetime, TrunVou tinyint(1) DEFAULT 0,
  PRIMARY KEY (Type, BillingID));
CREATE OR REPLACE TABLE AccBillingDetail (
  Type varchar(1) NOT NULL, BillingID varchar(12) NOT NULL, Kind varchar(1) NOT NULL,
  MoveDate datetime, VoucherID varchar(12), Notes varchar(200), SysUser varchar(10),
  SysDate datetime DEFAULT CURRENT_TIMESTAMP, PRIMARY KEY (Type, BillingID, Kind));
CREATE OR REPLACE TABLE VoucMasterTemp (
  VoucID varchar(10) NOT NULL PRIMARY KEY, VoucDate varchar(10), VoucDRAmount int DEFAULT 0,
  VoucCRAmount int DEFAULT 0, VoucType varchar(10), Status varchar(1), TranVoucID varchar(10),
  UserNo varchar(10));
CREATE OR REPLACE TABLE VoucDetailTemp (
  VoucID varchar(10) NOT NULL, VoucItem varchar(10) NOT NULL, AccItemID varchar(12),
  DRAmount int DEFAULT 0, CRAmount int DEFAULT 0, Description varchar(100), ModUser varchar(10),
  TranVoucID varchar(10), PRIMARY KEY (VoucID, VoucItem));
CREATE OR REPLACE TABLE VoucMaster (
  VoucID varchar(10) NOT NULL PRIMARY KEY, VoucDate varchar(10), VoucDRAmount int DEFAULT 0,
  VoucCRAmount int DEFAULT 0, VoucType varchar(10), VoucTempID varchar(10), UserNo varchar(10));
CREATE OR REPLACE TABLE VoucDetail (
  VoucID varchar(10) NOT NULL, VoucItem varchar(3) NOT NULL, AccItemID varchar(12),
  DRAmount int DEFAULT 0, CRAmount int DEFAULT 0, Description varchar(40), UserNo varchar(10),
  PRIMARY KEY (VoucID, VoucItem));
-- Bank slip: Type I = deposit, O = withdrawal; ItemID is the slip's other item.
CREATE OR REPLACE TABLE BankFund (
  Type varchar(1) NOT NULL, FundID varchar(12) NOT NULL, FundDate datetime,
  AccountID varchar(10), ItemID varchar(12), DepNo varchar(10), Amount decimal(15,2) DEFAULT 0,
  Notes varchar(200), SysUser varchar(10), SysDate datetime, VoucherID varchar(12),
  PRIMARY KEY (Type, FundID));
CREATE OR REPLACE TABLE AccBalance (
  Year varchar(4) NOT NULL, Mon varchar(2) NOT NULL, ItemID varchar(12) NOT NULL,
  DepNo varchar(10) NOT NULL DEFAULT '', DAMT decimal(15,2) DEFAULT 0,
  CAMT decimal(15,2) DEFAULT 0, Bal decimal(15,2) DEFAULT 0,
  PRIMARY KEY (Year, Mon, ItemID, DepNo));
CREATE OR REPLACE TABLE Purchase (
  PurchaseID varchar(12) NOT NULL PRIMARY KEY, PurchaseDate datetime, PurchaseProperty varchar(1),
  SupplierID varchar(8), InvoiceNo varchar(10), TaxType varchar(1),
  SubTotal decimal(15,2) DEFAULT 0, ValueAddTax decimal(15,2) DEFAULT 0,
  Amount decimal(15,2) DEFAULT 0);
CREATE OR REPLACE TABLE PurchaseDetail (
  PurchaseID varchar(12) NOT NULL, SEQ int NOT NULL, Amount decimal(15,2) DEFAULT 0,
  PRIMARY KEY (PurchaseID, SEQ));
CREATE OR REPLACE TABLE Delivery (
  DeliveryID varchar(12) NOT NULL PRIMARY KEY, DeliveryDate datetime, CustomerID varchar(8),
  InvoiceNo varchar(10), TaxType varchar(1), SubTotal decimal(15,2) DEFAULT 0,
  ValueAddTax decimal(15,2) DEFAULT 0, Amount decimal(15,2) DEFAULT 0);
CREATE OR REPLACE TABLE DeliveryDetail (
  DeliveryID varchar(12) NOT NULL, SEQ int NOT NULL, Amount decimal(15,2) DEFAULT 0,
  PRIMARY KEY (DeliveryID, SEQ));

DELIMITER //

-- ---------- helpers ----------
CREATE OR REPLACE FUNCTION fnPar(n varchar(50)) RETURNS varchar(200) READS SQL DATA
RETURN IFNULL((SELECT MAX(s.ParValue) FROM SetParameter s WHERE s.ParName = n), '')//

CREATE OR REPLACE FUNCTION fnBal(i varchar(12), d decimal(18,2), c decimal(18,2))
RETURNS decimal(18,2) DETERMINISTIC
RETURN IF(LEFT(i,1) BETWEEN '1' AND '3', IFNULL(d,0) - IFNULL(c,0), IFNULL(c,0) - IFNULL(d,0))//

-- Date text as the code sends it (culture short date, ISO, with or without time) to DATE.
CREATE OR REPLACE FUNCTION fnDate(s varchar(40)) RETURNS date DETERMINISTIC
BEGIN
  DECLARE y, m, d int; DECLARE us int DEFAULT LOCATE('/', s) > 0;
  SET s = REPLACE(REPLACE(TRIM(SUBSTRING_INDEX(TRIM(s), ' ', 1)), '/', '-'), '.', '-');
  IF s REGEXP '^[0-9]{4}-[0-9]{1,2}-[0-9]{1,2}$' THEN
    SET y = SUBSTRING_INDEX(s,'-',1), m = SUBSTRING_INDEX(SUBSTRING_INDEX(s,'-',2),'-',-1),
        d = SUBSTRING_INDEX(s,'-',-1);
  ELSEIF s REGEXP '^[0-9]{1,2}-[0-9]{1,2}-[0-9]{4}$' THEN
    SET y = SUBSTRING_INDEX(s,'-',-1), m = SUBSTRING_INDEX(s,'-',1),
        d = SUBSTRING_INDEX(SUBSTRING_INDEX(s,'-',2),'-',-1);
    IF NOT us THEN SET y = m, m = d, d = y, y = SUBSTRING_INDEX(s,'-',-1); END IF;
  ELSEIF s REGEXP '^[0-9]{8}$' THEN SET y = LEFT(s,4), m = SUBSTR(s,5,2), d = RIGHT(s,2);
  ELSE RETURN NULL;
  END IF;
  IF y < 1000 OR m NOT BETWEEN 1 AND 12 OR d < 1
     OR d > DAY(LAST_DAY(MAKEDATE(y,1) + INTERVAL m - 1 MONTH)) THEN RETURN NULL; END IF;
  RETURN MAKEDATE(y,1) + INTERVAL m - 1 MONTH + INTERVAL d - 1 DAY;
END//

-- ROC date text ("113-03-05", "113/3/5", "1130305"; a Western year is shifted) to "yyymmdd".
CREATE OR REPLACE FUNCTION fnRocDate(s varchar(40)) RETURNS varchar(7) DETERMINISTIC
BEGIN
  DECLARE y int; DECLARE m, d varchar(10);
  SET s = REPLACE(REPLACE(TRIM(SUBSTRING_INDEX(TRIM(s), ' ', 1)), '/', '-'), '.', '-');
  IF s REGEXP '^[0-9]{1,4}-[0-9]{1,2}-[0-9]{1,2}$' THEN
    SET y = SUBSTRING_INDEX(s,'-',1), m = SUBSTRING_INDEX(SUBSTRING_INDEX(s,'-',2),'-',-1),
        d = SUBSTRING_INDEX(s,'-',-1);
  ELSEIF s REGEXP '^[0-9]{6,8}$' THEN
    SET y = LEFT(s, LENGTH(s) - 4), m = SUBSTR(s, -4, 2), d = RIGHT(s, 2);
  ELSE RETURN NULL;
  END IF;
  IF y > 1911 THEN SET y = y - 1911; END IF;
  IF y < 1 OR m NOT BETWEEN 1 AND 12 OR d NOT BETWEEN 1 AND 31 THEN RETURN NULL; END IF;
  RETURN CONCAT(LPAD(y,3,'0'), LPAD(m,2,'0'), LPAD(d,2,'0'));
END//

-- Next formal (tmp = 0: VoucMaster) or draft (tmp = 1: VoucMasterTemp) number: yyymmdd + 001..999.
CREATE OR REPLACE FUNCTION fnNextVouc(s varchar(40), tmp int) RETURNS varchar(10) READS SQL DATA
BEGIN
  DECLARE p varchar(7) DEFAULT fnRocDate(s);
  DECLARE n int;
  IF tmp = 1 THEN
    SELECT IFNULL(MAX(CAST(RIGHT(t.VoucID,3) AS unsigned)),0) + 1 INTO n
      FROM VoucMasterTemp t WHERE t.VoucID LIKE CONCAT(p,'___');
  ELSE
    SELECT IFNULL(MAX(CAST(RIGHT(t.VoucID,3) AS unsigned)),0) + 1 INTO n
      FROM VoucMaster t WHERE t.VoucID LIKE CONCAT(p,'___');
  END IF;
  IF n > 999 THEN SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'no voucher number left for that day'; END IF;
  RETURN CONCAT(p, LPAD(n,3,'0'));
END//

-- Voucher lines plus, for cash vouchers (type <> 3), each line mirrored onto the cash item
-- (acc1111) with debit and credit swapped, as PRT100 shows them "with cash".
CREATE OR REPLACE VIEW vVouLine AS
  SELECT v.VoucherID, v.VoucherDate, v.VoucherType, d.SEQ, 0 AS Cash, d.ItemID,
         IFNULL(d.DepNo,'') AS DepNo, d.Notes, IFNULL(d.DAmount,0) AS DAmount,
         IFNULL(d.CAmount,0) AS CAmount, d.Number
    FROM AccVoucher v JOIN AccVoucherDetail d ON d.VoucherID = v.VoucherID
  UNION ALL
  SELECT v.VoucherID, v.VoucherDate, v.VoucherType, d.SEQ, 1, fnPar('acc1111'),
         IFNULL(d.DepNo,''), d.Notes, IFNULL(d.CAmount,0), IFNULL(d.DAmount,0), d.Number
    FROM AccVoucher v JOIN AccVoucherDetail d ON d.VoucherID = v.VoucherID
   WHERE IFNULL(v.VoucherType,'') <> '3'//

-- tOpen(ItemID, DepNo, D, C): the opening of year pY (Mon "00", or AccItemDetail before the first
-- carried year) plus AccBalance months up to pM, plus the voucher lines from 1 January of pY
-- to the day before pBeg (when pBeg is given).
CREATE OR REPLACE PROCEDURE p2Open(pY varchar(4), pM varchar(2), pBeg date)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS tOpen;
  CREATE TEMPORARY TABLE tOpen AS
    SELECT b.ItemID, b.DepNo, b.DAMT AS D, b.CAMT AS C FROM AccBalance b
     WHERE b.Year = pY AND b.Mon <= pM
    UNION ALL
    SELECT i.ItemID, IFNULL(i.DepNo,''), IFNULL(i.DBalance,0), IFNULL(i.CBalance,0)
      FROM AccItemDetail i
     WHERE pM >= '00' AND NOT EXISTS (SELECT 1 FROM AccBalance z WHERE z.Mon = '00' AND z.Year <= pY)
    UNION ALL
    SELECT l.ItemID, l.DepNo, l.DAmount, l.CAmount FROM vVouLine l
     WHERE pBeg IS NOT NULL AND l.VoucherDate >= CONCAT(pY,'-01-01') AND DATE(l.VoucherDate) < pBeg;
END//

-- ---------- vouchers, bills, bank, year end ----------
CREATE OR REPLACE PROCEDURE sp_GetNewAccVoucIDNew(VoucDate varchar(20))
  SELECT fnNextVouc(VoucDate, 0) AS VoucID//

CREATE OR REPLACE PROCEDURE sp_GetNewAccVoucIDforTemp(VoucDate varchar(20))
  SELECT fnNextVouc(VoucDate, 1) AS VoucID//

-- Lines of a voucher still to post: none once posted (Status 2) or dated on or before the last
-- close (accCloseDate), whose balances the close already wrote.
CREATE OR REPLACE PROCEDURE sp_GetVouNoPostData(VouID varchar(12))
  SELECT v.VoucherDate, d.ItemID, IFNULL(d.DepNo,'') AS DepNo, IFNULL(d.DAmount,0) AS DAmount,
         IFNULL(d.CAmount,0) AS CAmount, v.VoucherType
    FROM AccVoucher v JOIN AccVoucherDetail d ON d.VoucherID = v.VoucherID
   WHERE v.VoucherID = VouID AND IFNULL(v.Status,'') <> '2'
     AND (fnDate(fnPar('accCloseDate')) IS NULL OR DATE(v.VoucherDate) > fnDate(fnPar('accCloseDate')))
   ORDER BY d.SEQ//

-- Adds the amounts to the month's row (made when missing). REPLACE always reports a changed row.
CREATE OR REPLACE PROCEDURE sp_UpdateBalance(Year varchar(4), Mon varchar(2), ItemID varchar(12),
  DepNo varchar(10), DAMT decimal(18,2), CAMT decimal(18,2), Bal decimal(18,2))
BEGIN
  DECLARE d, c, b decimal(18,2);
  SET DepNo = IFNULL(DepNo,''), Mon = LPAD(Mon,2,'0');
  SELECT IFNULL(SUM(a.DAMT),0), IFNULL(SUM(a.CAMT),0), IFNULL(SUM(a.Bal),0) INTO d, c, b
    FROM AccBalance a WHERE a.Year = Year AND a.Mon = Mon AND a.ItemID = ItemID AND a.DepNo = DepNo;
  REPLACE INTO AccBalance (Year, Mon, ItemID, DepNo, DAMT, CAMT, Bal)
    VALUES (Year, Mon, ItemID, DepNo, d + IFNULL(DAMT,0), c + IFNULL(CAMT,0), b + IFNULL(Bal,0));
END//

-- Writes (sets) the row: the close recomputes whole rows, so nothing is added twice.
CREATE OR REPLACE PROCEDURE sp_AccBalanceAddNew(Year varchar(4), Mon varchar(2), ItemID varchar(12),
  DepNo varchar(10), DebitAMT decimal(18,2), CreditAMT decimal(18,2), Balance decimal(18,2))
  REPLACE INTO AccBalance (Year, Mon, ItemID, DepNo, DAMT, CAMT, Bal)
    VALUES (Year, LPAD(Mon,2,'0'), ItemID, IFNULL(DepNo,''), IFNULL(DebitAMT,0),
            IFNULL(CreditAMT,0), IFNULL(Balance,0))//

-- Unconverted bank slip with its account's item; a slip already made into a voucher gives none.
CREATE OR REPLACE PROCEDURE sp_GetFundData(FundType varchar(1), FundID varchar(12))
  SELECT f.FundDate, IFNULL(f.SysUser,'') AS SysUser, IFNULL(f.SysDate, NOW()) AS SysDate,
         IFNULL(f.Amount,0) AS Amount, f.Type, f.FundID, a.ItemID AS ACItemID, f.ItemID,
         IFNULL(f.DepNo,'') AS DepNo, IFNULL(f.Notes,'') AS Notes
    FROM BankFund f LEFT JOIN BankAccount a ON a.AccountID = f.AccountID
   WHERE f.Type = FundType AND f.FundID = FundID AND IFNULL(f.VoucherID,'') = ''//

CREATE OR REPLACE PROCEDURE sp_BankAccountBal(Kind varchar(1), AccountID varchar(10), Amount decimal(18,2))
  UPDATE BankAccount b
     SET b.EndBalance = IFNULL(b.EndBalance,0) + IF(Kind = 'R', 1, -1) * IFNULL(Amount,0)
   WHERE b.AccountID = AccountID AND Kind IN ('R','P')//

CREATE OR REPLACE PROCEDURE sp_SelectVoucherDetail(VoucherID varchar(12))
  SELECT d.VoucherID, d.SEQ, d.ItemID, i.ItemChineseName, d.DepNo, p.DepName, d.Notes,
         d.DAmount, d.CAmount, d.Number
    FROM AccVoucherDetail d LEFT JOIN AccItem i ON i.ItemID = d.ItemID
         LEFT JOIN Department p ON p.DepNo = d.DepNo
   WHERE d.VoucherID = VoucherID ORDER BY d.SEQ//

CREATE OR REPLACE PROCEDURE sp_SelectRecordDetail(RecordID varchar(12))
  SELECT r.RecordID, r.SEQ, r.ItemID, i.ItemChineseName, r.DepNo, p.DepName, r.Notes,
         r.DAmount, r.CAmount
    FROM AccRecordDetail r LEFT JOIN AccItem i ON i.ItemID = r.ItemID
         LEFT JOIN Department p ON p.DepNo = r.DepNo
   WHERE r.RecordID = RecordID ORDER BY r.SEQ//

-- Kind empty or NULL: every movement of the bill.
CREATE OR REPLACE PROCEDURE sp_SelectBillingDetail(BillingType varchar(1), BillingID varchar(12), Kind varchar(1))
  SELECT d.Type, d.BillingID, d.Kind,
         CASE d.Kind WHEN '1' THEN '未兌' WHEN '2' THEN '託收' WHEN '3' THEN '兌現'
                     WHEN '4' THEN '退票' WHEN '5' THEN '轉付' END AS MoveKind,
         d.MoveDate, d.VoucherID, d.Notes, d.SysUser, d.SysDate
    FROM AccBillingDetail d
   WHERE d.Type = BillingType AND d.BillingID = BillingID AND (IFNULL(Kind,'') = '' OR d.Kind = Kind)
   ORDER BY d.Kind//

-- Eight text/decimal columns (GetBillingValue reads them with GetString/GetDecimal).
CREATE OR REPLACE PROCEDURE sp_GetBillingValue(Type varchar(1), BillingID varchar(12))
BEGIN
  IF Type = 'R' THEN
    SELECT b.BillingID, b.CustomerID, c.CustomerAttribName, DATE_FORMAT(b.DueDate,'%Y/%m/%d') AS DueDate,
           b.Amount, b.AccountID, b.AccountNo, b.Status
      FROM AccBilling b LEFT JOIN Customer c ON c.CustomerID = b.CustomerID
     WHERE b.Type = Type AND b.BillingID = BillingID;
  ELSE
    SELECT b.BillingID, b.SupplierID, s.SupplierAttribName, DATE_FORMAT(b.DueDate,'%Y/%m/%d') AS DueDate,
           b.Amount, b.AccountID, b.AccountNo, b.Status
      FROM AccBilling b LEFT JOIN Supplier s ON s.SupplierID = b.SupplierID
     WHERE b.Type = Type AND b.BillingID = BillingID;
  END IF;
END//

-- Month rows as VouPost posts them, for the vouchers of the close date's year up to that date (and
-- the posted ones later in that month, already in the balances): the line on its item; lines of
-- items above "3" again on acc3353 (Bal C-D); the cash side of cash vouchers (type <> 3) on acc1111
-- (type 2: C = line's D, Bal -D; else D = line's C, Bal +C). sp_AccBalanceAddNew sets each row.
CREATE OR REPLACE PROCEDURE sp_SelectVoucherBal(CloseDate varchar(40))
BEGIN
  DECLARE cd date DEFAULT fnDate(CloseDate);
  SELECT DATE_FORMAT(x.VoucherDate,'%Y') AS YY, DATE_FORMAT(x.VoucherDate,'%m') AS MM,
         x.ItemID, x.DepNo, CAST(SUM(x.D) AS decimal(18,2)) AS DAMT,
         CAST(SUM(x.C) AS decimal(18,2)) AS CAMT, CAST(SUM(x.B) AS decimal(18,2)) AS Bal
    FROM (SELECT v.VoucherDate, IFNULL(d.DepNo,'') AS DepNo,
                 CASE n.k WHEN 1 THEN d.ItemID WHEN 2 THEN fnPar('acc3353') ELSE fnPar('acc1111') END AS ItemID,
                 CASE WHEN n.k < 3 THEN IFNULL(d.DAmount,0) WHEN v.VoucherType = '2' THEN 0
                      ELSE IFNULL(d.CAmount,0) END AS D,
                 CASE WHEN n.k < 3 THEN IFNULL(d.CAmount,0) WHEN v.VoucherType = '2' THEN IFNULL(d.DAmount,0)
                      ELSE 0 END AS C,
                 CASE n.k WHEN 1 THEN fnBal(d.ItemID, d.DAmount, d.CAmount)
                          WHEN 2 THEN IFNULL(d.CAmount,0) - IFNULL(d.DAmount,0)
                          ELSE IF(v.VoucherType = '2', -IFNULL(d.DAmount,0), IFNULL(d.CAmount,0)) END AS B
            FROM AccVoucher v JOIN AccVoucherDetail d ON d.VoucherID = v.VoucherID
            JOIN (SELECT 1 AS k UNION ALL SELECT 2 UNION ALL SELECT 3) n
              ON n.k = 1 OR (n.k = 2 AND LEFT(d.ItemID,1) > '3') OR (n.k = 3 AND IFNULL(v.VoucherType,'') <> '3')
           WHERE YEAR(v.VoucherDate) = YEAR(cd)
             AND (DATE(v.VoucherDate) <= cd OR (v.Status = '2' AND DATE(v.VoucherDate) <= LAST_DAY(cd)))) x
   GROUP BY 1, 2, 3, 4 ORDER BY 1, 2, 3, 4;
END//

-- Closing balances of the balance-sheet items (first digit 1-3) for the close year, to open the
-- next one; acc3351 and acc3353 are left to sp_GetAddUpBal. DAMT/CAMT hold the net side.
CREATE OR REPLACE PROCEDURE sp_GetYearBal(CloseDate varchar(40))
BEGIN
  DECLARE cd date DEFAULT fnDate(CloseDate);
  CALL p2Open(YEAR(cd), LPAD(MONTH(cd),2,'0'), NULL);
  SELECT t.ItemID, t.DepNo, GREATEST(t.b,0) AS DAMT, GREATEST(-t.b,0) AS CAMT, t.b AS Bal
    FROM (SELECT o.ItemID, o.DepNo, CAST(SUM(o.D - o.C) AS decimal(18,2)) AS b FROM tOpen o
           WHERE LEFT(o.ItemID,1) BETWEEN '1' AND '3'
             AND o.ItemID NOT IN (fnPar('acc3351'), fnPar('acc3353'))
           GROUP BY o.ItemID, o.DepNo) t
   ORDER BY 1, 2;
END//

-- Per department: acc3351's closing balance with the year's profit or loss (items above "3")
-- carried into it, i.e. the next year's opening of acc3351 (Bal D-C: a profit lowers it).
CREATE OR REPLACE PROCEDURE sp_GetAddUpBal(CloseDate varchar(40))
BEGIN
  DECLARE cd date DEFAULT fnDate(CloseDate);
  CALL p2Open(YEAR(cd), LPAD(MONTH(cd),2,'0'), NULL);
  SELECT t.DepNo, GREATEST(t.b,0) AS DAMT, GREATEST(-t.b,0) AS CAMT, t.b AS Bal
    FROM (SELECT o.DepNo, CAST(SUM(o.D - o.C) AS decimal(18,2)) AS b FROM tOpen o
           WHERE o.ItemID = fnPar('acc3351') OR LEFT(o.ItemID,1) > '3'
           GROUP BY o.DepNo) t
   ORDER BY 1;
END//

-- The closed vouchers: those of the close date's year up to that date.
CREATE OR REPLACE PROCEDURE sp_ClearData(CloseDate varchar(40))
BEGIN
  DECLARE cd date DEFAULT fnDate(CloseDate);
  DELETE d FROM AccVoucherDetail d JOIN AccVoucher v ON v.VoucherID = d.VoucherID
   WHERE DATE(v.VoucherDate) BETWEEN MAKEDATE(YEAR(cd),1) AND cd;
  DELETE FROM AccVoucher WHERE DATE(VoucherDate) BETWEEN MAKEDATE(YEAR(cd),1) AND cd;
END//

-- ---------- reports ----------
-- Cash journal: lines of receipt (1) and payment (2) vouchers.
CREATE OR REPLACE PROCEDURE sp_PRT110(BegDate datetime, EndDate datetime, BegDepNo varchar(20), EndDepNo varchar(20))
  SELECT v.VoucherDate, v.VoucherID, v.VoucherType, d.SEQ, d.ItemID, i.ItemChineseName, d.DepNo,
         p.DepName, d.Notes, d.DAmount, d.CAmount, d.Number
    FROM AccVoucher v JOIN AccVoucherDetail d ON d.VoucherID = v.VoucherID
         LEFT JOIN AccItem i ON i.ItemID = d.ItemID LEFT JOIN Department p ON p.DepNo = d.DepNo
   WHERE v.VoucherType IN ('1','2') AND DATE(v.VoucherDate) BETWEEN DATE(BegDate) AND DATE(EndDate)
     AND IFNULL(d.DepNo,'') BETWEEN IFNULL(BegDepNo,'') AND EndDepNo
   ORDER BY v.VoucherDate, v.VoucherID, d.SEQ//

-- Ledger: lines of the items in range (cash lines included), Bal runs on from the opening.
CREATE OR REPLACE PROCEDURE sp_PRT120(BegDate datetime, EndDate datetime, BegID varchar(20),
  EndID varchar(20), BegDepNo varchar(20), EndDepNo varchar(20))
BEGIN
  SET BegID = IFNULL(BegID,''), BegDepNo = IFNULL(BegDepNo,'');
  CALL p2Open(YEAR(BegDate), '00', DATE(BegDate));
  SELECT l.ItemID, i.ItemChineseName, l.VoucherDate, l.VoucherID, l.VoucherType, l.SEQ, l.DepNo,
         p.DepName, l.Notes, l.DAmount, l.CAmount, IFNULL(o.b,0) AS BegBal,
         CAST(IFNULL(o.b,0) + SUM(fnBal(l.ItemID, l.DAmount, l.CAmount)) OVER (PARTITION BY l.ItemID
              ORDER BY l.VoucherDate, l.VoucherID, l.SEQ, l.Cash ROWS UNBOUNDED PRECEDING) AS decimal(18,2)) AS Bal
    FROM vVouLine l
         LEFT JOIN (SELECT t.ItemID, fnBal(t.ItemID, SUM(t.D), SUM(t.C)) AS b FROM tOpen t
                     WHERE t.DepNo BETWEEN BegDepNo AND EndDepNo GROUP BY t.ItemID) o ON o.ItemID = l.ItemID
         LEFT JOIN AccItem i ON i.ItemID = l.ItemID LEFT JOIN Department p ON p.DepNo = l.DepNo
   WHERE DATE(l.VoucherDate) BETWEEN DATE(BegDate) AND DATE(EndDate)
     AND l.ItemID BETWEEN BegID AND EndID AND l.DepNo BETWEEN BegDepNo AND EndDepNo
   ORDER BY l.ItemID, l.VoucherDate, l.VoucherID, l.SEQ, l.Cash;
END//

-- Per item (ByDep = 1: per item and department): opening, period debit and credit, closing.
CREATE OR REPLACE PROCEDURE p2PRT130(BegDate datetime, EndDate datetime, BegID varchar(20),
  EndID varchar(20), BegDepNo varchar(20), EndDepNo varchar(20), ByDep int)
BEGIN
  SET BegID = IFNULL(BegID,''), BegDepNo = IFNULL(BegDepNo,'');
  CALL p2Open(YEAR(BegDate), '00', DATE(BegDate));
  SELECT x.ItemID, MAX(i.ItemChineseName) AS ItemChineseName, x.DepNo, MAX(p.DepName) AS DepName,
         fnBal(x.ItemID, SUM(x.D0), SUM(x.C0)) AS BegBal, CAST(SUM(x.D) AS decimal(18,2)) AS DAmount,
         CAST(SUM(x.C) AS decimal(18,2)) AS CAmount,
         fnBal(x.ItemID, SUM(x.D0 + x.D), SUM(x.C0 + x.C)) AS EndBal
    FROM (SELECT t.ItemID, IF(ByDep = 1, t.DepNo, '') AS DepNo, t.D AS D0, t.C AS C0, 0 AS D, 0 AS C
            FROM tOpen t WHERE t.DepNo BETWEEN BegDepNo AND EndDepNo
          UNION ALL
          SELECT l.ItemID, IF(ByDep = 1, l.DepNo, ''), 0, 0, l.DAmount, l.CAmount FROM vVouLine l
           WHERE DATE(l.VoucherDate) BETWEEN DATE(BegDate) AND DATE(EndDate)
             AND l.DepNo BETWEEN BegDepNo AND EndDepNo) x
         LEFT JOIN AccItem i ON i.ItemID = x.ItemID LEFT JOIN Department p ON p.DepNo = x.DepNo
   WHERE x.ItemID BETWEEN BegID AND EndID
   GROUP BY x.ItemID, x.DepNo ORDER BY x.ItemID, x.DepNo;
END//

CREATE OR REPLACE PROCEDURE sp_PRT130(BegDate datetime, EndDate datetime, BegID varchar(20),
  EndID varchar(20), BegDepNo varchar(20), EndDepNo varchar(20))
  CALL p2PRT130(BegDate, EndDate, BegID, EndID, BegDepNo, EndDepNo, 0)//

CREATE OR REPLACE PROCEDURE sp_PRT130_2(BegDate datetime, EndDate datetime, BegID varchar(20),
  EndID varchar(20), BegDepNo varchar(20), EndDepNo varchar(20))
  CALL p2PRT130(BegDate, EndDate, BegID, EndID, BegDepNo, EndDepNo, 1)//

-- Trial balance: period debit and credit per item, and the closing balance on its debit (DBal)
-- or credit (CBal) side.
CREATE OR REPLACE PROCEDURE sp_PRT140(BegDate datetime, EndDate datetime, BegDepNo varchar(20), EndDepNo varchar(20))
BEGIN
  SET BegDepNo = IFNULL(BegDepNo,'');
  CALL p2Open(YEAR(BegDate), '00', DATE(BegDate));
  SELECT y.ItemID, i.ItemChineseName, y.DAmount, y.CAmount, GREATEST(y.n,0) AS DBal,
         GREATEST(-y.n,0) AS CBal
    FROM (SELECT x.ItemID, CAST(SUM(x.D) AS decimal(18,2)) AS DAmount,
                 CAST(SUM(x.C) AS decimal(18,2)) AS CAmount, CAST(SUM(x.D0 + x.D - x.C0 - x.C) AS decimal(18,2)) AS n
            FROM (SELECT t.ItemID, t.D AS D0, t.C AS C0, 0 AS D, 0 AS C FROM tOpen t
                   WHERE t.DepNo BETWEEN BegDepNo AND EndDepNo
                  UNION ALL
                  SELECT l.ItemID, 0, 0, l.DAmount, l.CAmount FROM vVouLine l
                   WHERE DATE(l.VoucherDate) BETWEEN DATE(BegDate) AND DATE(EndDate)
                     AND l.DepNo BETWEEN BegDepNo AND EndDepNo) x
           GROUP BY x.ItemID) y
         LEFT JOIN AccItem i ON i.ItemID = y.ItemID
   ORDER BY y.ItemID;
END//

-- Income and expense items (first digit above 3) over the period; Bal = C-D.
CREATE OR REPLACE PROCEDURE sp_PRT150(BegDate datetime, EndDate datetime, BegDepNo varchar(20), EndDepNo varchar(20))
  SELECT l.ItemID, MAX(i.ItemChineseName) AS ItemChineseName, CAST(SUM(l.DAmount) AS decimal(18,2)) AS DAmount,
         CAST(SUM(l.CAmount) AS decimal(18,2)) AS CAmount, fnBal(l.ItemID, SUM(l.DAmount), SUM(l.CAmount)) AS Bal
    FROM vVouLine l LEFT JOIN AccItem i ON i.ItemID = l.ItemID
   WHERE LEFT(l.ItemID,1) > '3' AND DATE(l.VoucherDate) BETWEEN DATE(BegDate) AND DATE(EndDate)
     AND l.DepNo BETWEEN IFNULL(BegDepNo,'') AND EndDepNo
   GROUP BY l.ItemID ORDER BY l.ItemID//

-- Income and expense items: the month (DAMT, CAMT, Bal) and the year to that month (Y…).
CREATE OR REPLACE PROCEDURE sp_PRT160(Year varchar(4), Mon varchar(2), BegDepNo varchar(20), EndDepNo varchar(20))
BEGIN
  SET Mon = LPAD(Mon,2,'0'), BegDepNo = IFNULL(BegDepNo,'');
  CALL p2Open(Year, Mon, NULL);
  SELECT x.ItemID, MAX(i.ItemChineseName) AS ItemChineseName, CAST(SUM(x.D) AS decimal(18,2)) AS DAMT,
         CAST(SUM(x.C) AS decimal(18,2)) AS CAMT, fnBal(x.ItemID, SUM(x.D), SUM(x.C)) AS Bal,
         CAST(SUM(x.YD) AS decimal(18,2)) AS YDAMT, CAST(SUM(x.YC) AS decimal(18,2)) AS YCAMT,
         fnBal(x.ItemID, SUM(x.YD), SUM(x.YC)) AS YBal
    FROM (SELECT t.ItemID, t.DepNo, 0 AS D, 0 AS C, t.D AS YD, t.C AS YC FROM tOpen t
          UNION ALL
          SELECT b.ItemID, b.DepNo, b.DAMT, b.CAMT, 0, 0 FROM AccBalance b
           WHERE b.Year = Year AND b.Mon = Mon) x
         LEFT JOIN AccItem i ON i.ItemID = x.ItemID
   WHERE LEFT(x.ItemID,1) > '3' AND x.DepNo BETWEEN BegDepNo AND EndDepNo
   GROUP BY x.ItemID ORDER BY x.ItemID;
END//

-- Balances at the end of the month (opening and months so far) of items whose first digit is in
-- [lo, hi]: PRT161 assets (1), PRT162 liabilities and equity (2-3).
CREATE OR REPLACE PROCEDURE p2Sheet(Year varchar(4), Mon varchar(2), BegDepNo varchar(20),
  EndDepNo varchar(20), lo char(1), hi char(1))
BEGIN
  CALL p2Open(Year, LPAD(Mon,2,'0'), NULL);
  SELECT t.ItemID, MAX(i.ItemChineseName) AS ItemChineseName, CAST(SUM(t.D) AS decimal(18,2)) AS DAMT,
         CAST(SUM(t.C) AS decimal(18,2)) AS CAMT, fnBal(t.ItemID, SUM(t.D), SUM(t.C)) AS Bal
    FROM tOpen t LEFT JOIN AccItem i ON i.ItemID = t.ItemID
   WHERE LEFT(t.ItemID,1) BETWEEN lo AND hi AND t.DepNo BETWEEN IFNULL(BegDepNo,'') AND EndDepNo
   GROUP BY t.ItemID ORDER BY t.ItemID;
END//

CREATE OR REPLACE PROCEDURE sp_PRT161(Year varchar(4), Mon varchar(2), BegDepNo varchar(20), EndDepNo varchar(20))
  CALL p2Sheet(Year, Mon, BegDepNo, EndDepNo, '1', '1')//

CREATE OR REPLACE PROCEDURE sp_PRT162(Year varchar(4), Mon varchar(2), BegDepNo varchar(20), EndDepNo varchar(20))
  CALL p2Sheet(Year, Mon, BegDepNo, EndDepNo, '2', '3')//

-- Span (BegYear/BegMon .. EndYear/EndMon) over AccBalance. How = 0 per item, 1 per item and
-- department, 2 per item and month. PreBal = balance before the span (the start year's opening
-- and its earlier months); DAMT, CAMT, Bal = the span's months; EndBal = PreBal + Bal (for How 2
-- running month by month).
CREATE OR REPLACE PROCEDURE p2LogBal(BegYear varchar(4), EndYear varchar(4), BegMon varchar(2),
  EndMon varchar(2), BegDepNo varchar(20), EndDepNo varchar(20), How int)
BEGIN
  SET BegYear = IFNULL(NULLIF(BegYear,''), (SELECT IFNULL(MIN(z.Year),'0000') FROM AccBalance z)),
      EndYear = IFNULL(NULLIF(EndYear,''), '9999'), BegMon = LPAD(IFNULL(NULLIF(BegMon,''),'01'),2,'0'),
      EndMon = LPAD(IFNULL(NULLIF(EndMon,''),'12'),2,'0'), BegDepNo = IFNULL(BegDepNo,'');
  CALL p2Open(BegYear, LPAD(GREATEST(BegMon - 1, 0),2,'0'), NULL);
  DROP TEMPORARY TABLE IF EXISTS tLog;
  CREATE TEMPORARY TABLE tLog AS
    SELECT x.ItemID, x.DepNo, x.Year, x.Mon, SUM(x.D0) AS D0, SUM(x.C0) AS C0, SUM(x.D) AS D, SUM(x.C) AS C
      FROM (SELECT t.ItemID, IF(How = 1, t.DepNo, '') AS DepNo, '' AS Year, '' AS Mon,
                   t.D AS D0, t.C AS C0, 0 AS D, 0 AS C
              FROM tOpen t WHERE t.DepNo BETWEEN BegDepNo AND EndDepNo
            UNION ALL
            SELECT b.ItemID, IF(How = 1, b.DepNo, ''), IF(How = 2, b.Year, ''), IF(How = 2, b.Mon, ''),
                   0, 0, b.DAMT, b.CAMT
              FROM AccBalance b
             WHERE b.Mon <> '00' AND CONCAT(b.Year, b.Mon) BETWEEN CONCAT(BegYear, BegMon) AND CONCAT(EndYear, EndMon)
               AND b.DepNo BETWEEN BegDepNo AND EndDepNo) x
     GROUP BY x.ItemID, x.DepNo, x.Year, x.Mon;
  SELECT y.* FROM (
    SELECT g.ItemID, i.ItemChineseName, g.DepNo, p.DepName, g.Year, g.Mon,
           CAST(SUM(fnBal(g.ItemID, g.D0, g.C0)) OVER w0 AS decimal(18,2)) AS PreBal,
           CAST(g.D AS decimal(18,2)) AS DAMT, CAST(g.C AS decimal(18,2)) AS CAMT, fnBal(g.ItemID, g.D, g.C) AS Bal,
           CAST(SUM(fnBal(g.ItemID, g.D0 + g.D, g.C0 + g.C)) OVER (w0 ORDER BY g.Year, g.Mon
                ROWS UNBOUNDED PRECEDING) AS decimal(18,2)) AS EndBal
      FROM tLog g LEFT JOIN AccItem i ON i.ItemID = g.ItemID LEFT JOIN Department p ON p.DepNo = g.DepNo
    WINDOW w0 AS (PARTITION BY g.ItemID, g.DepNo)) y
   WHERE How <> 2 OR y.Year <> ''
   ORDER BY y.ItemID, y.DepNo, y.Year, y.Mon;
END//

CREATE OR REPLACE PROCEDURE sp_PRT170(BegYear varchar(4), EndYear varchar(4), BegMon varchar(2),
  EndMon varchar(2), BegDepNo varchar(20), EndDepNo varchar(20))
  CALL p2LogBal(BegYear, EndYear, BegMon, EndMon, BegDepNo, EndDepNo, 0)//

CREATE OR REPLACE PROCEDURE sp_PRT180(BegYear varchar(4), EndYear varchar(4), BegMon varchar(2),
  EndMon varchar(2), BegDepNo varchar(20), EndDepNo varchar(20))
  CALL p2LogBal(BegYear, EndYear, BegMon, EndMon, BegDepNo, EndDepNo, 1)//

CREATE OR REPLACE PROCEDURE sp_PRT190(BegYear varchar(4), EndYear varchar(4), BegMon varchar(2),
  EndMon varchar(2), BegDepNo varchar(20), EndDepNo varchar(20))
  CALL p2LogBal(BegYear, EndYear, BegMon, EndMon, BegDepNo, EndDepNo, 2)//

-- Purchases in range with their lines' total; ErrorReason: a supplier code not on file.
CREATE OR REPLACE PROCEDURE sp_CheckPurchase(BegDate datetime, EndDate datetime)
  SELECT h.PurchaseID, h.PurchaseDate, IFNULL(h.PurchaseProperty,'') AS PurchaseProperty, h.SupplierID,
         h.InvoiceNo, IFNULL(h.TaxType,'') AS TaxType, IFNULL(h.SubTotal,0) AS SubTotal,
         IFNULL(h.ValueAddTax,0) AS ValueAddTax, IFNULL(h.Amount,0) AS Amount,
         CAST(IFNULL((SELECT SUM(d.Amount) FROM PurchaseDetail d WHERE d.PurchaseID = h.PurchaseID),0)
              AS decimal(18,2)) AS DetailAmount,
         CASE WHEN h.PurchaseProperty = '1' AND IFNULL(h.SupplierID,'') <> ''
               AND NOT EXISTS (SELECT 1 FROM Supplier s WHERE s.SupplierID = h.SupplierID)
              THEN '廠商代號不存在。' END AS ErrorReason
    FROM Purchase h
   WHERE DATE(h.PurchaseDate) BETWEEN DATE(BegDate) AND DATE(EndDate) ORDER BY h.PurchaseID//

CREATE OR REPLACE PROCEDURE sp_CheckDelivery(BegDate datetime, EndDate datetime)
  SELECT h.DeliveryID, h.DeliveryDate, h.CustomerID, h.InvoiceNo, IFNULL(h.TaxType,'') AS TaxType,
         IFNULL(h.SubTotal,0) AS SubTotal, IFNULL(h.ValueAddTax,0) AS ValueAddTax, IFNULL(h.Amount,0) AS Amount,
         CAST(IFNULL((SELECT SUM(d.Amount) FROM DeliveryDetail d WHERE d.DeliveryID = h.DeliveryID),0)
              AS decimal(18,2)) AS DetailAmount,
         CASE WHEN IFNULL(h.CustomerID,'') <> ''
               AND NOT EXISTS (SELECT 1 FROM Customer c WHERE c.CustomerID = h.CustomerID)
              THEN '客戶代號不存在。' END AS ErrorReason
    FROM Delivery h
   WHERE DATE(h.DeliveryDate) BETWEEN DATE(BegDate) AND DATE(EndDate) ORDER BY h.DeliveryID//

DELIMITER ;

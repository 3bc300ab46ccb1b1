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
  KEY IX_AccItem_FourthClassID (FourthClassID));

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

-- Tables of the deposits business tier (MariaDB, InnoDB, utf8mb4).

-- Framework: message texts, approval setting per menu, maker-checker queue, drafts, sequences,
-- list queries and business rules.
CREATE TABLE FRW_tResource (
  ResID VARCHAR(20) NOT NULL, LangID VARCHAR(10) NOT NULL, ResType VARCHAR(10) NOT NULL DEFAULT 'MSG',
  ResText VARCHAR(500) NOT NULL, PRIMARY KEY (ResID, LangID, ResType));
CREATE TABLE FRW_tMenuAuth (MnuID VARCHAR(30) NOT NULL PRIMARY KEY, AuthReq CHAR(1) NOT NULL);
CREATE TABLE FRW_tUnAuth (
  UnAuthID INT AUTO_INCREMENT PRIMARY KEY, MnuID VARCHAR(30) NOT NULL, ScrMVal VARCHAR(250) NOT NULL,
  BrID VARCHAR(20), DispVal VARCHAR(500), ScrXML LONGTEXT, Status CHAR(1) NOT NULL DEFAULT 'P',
  CrtdBy VARCHAR(30), CrtdDt VARCHAR(40), LstModBy VARCHAR(30), LstModDt VARCHAR(40),
  UNIQUE KEY UK_UnAuth (MnuID, ScrMVal));
CREATE TABLE FRW_tUnAuthTxn (
  UnAuthTxnID INT AUTO_INCREMENT PRIMARY KEY, ScrID VARCHAR(30) NOT NULL, OprtnID VARCHAR(30), SetlmntID VARCHAR(30),
  BrID VARCHAR(20) NOT NULL, UIMapID VARCHAR(30), InsGrpID INT NOT NULL, BusnDt DATE NOT NULL, TxnSrc VARCHAR(20),
  CrtdBy VARCHAR(30), CrtdDt VARCHAR(40), Status CHAR(1) NOT NULL DEFAULT 'P',
  UNIQUE KEY UK_UnAuthTxn (ScrID, BrID, BusnDt, InsGrpID));
CREATE TABLE FRW_tDraft (
  DraftID INT AUTO_INCREMENT PRIMARY KEY, MnuID VARCHAR(30) NOT NULL, ScrMVal VARCHAR(250), BrID VARCHAR(20),
  DispVal VARCHAR(500), ScrXML LONGTEXT, CrtdBy VARCHAR(30), CrtdDt VARCHAR(40), LstModBy VARCHAR(30), LstModDt VARCHAR(40));
CREATE TABLE FRW_tSequence (
  Purpose VARCHAR(30) NOT NULL, BrID VARCHAR(20) NOT NULL DEFAULT '', CurrVal BIGINT NOT NULL, StartVal BIGINT NOT NULL,
  IncrBy BIGINT NOT NULL DEFAULT 1, MaxVal BIGINT NOT NULL, Prefix VARCHAR(20) NOT NULL DEFAULT '',
  Suffix VARCHAR(20) NOT NULL DEFAULT '', PadLen INT NOT NULL DEFAULT 0, PRIMARY KEY (Purpose, BrID));
CREATE TABLE FRW_tListItem (Purpose VARCHAR(50) NOT NULL PRIMARY KEY, SqlText TEXT NOT NULL);
CREATE TABLE FRW_tBRRule (
  MnuID VARCHAR(30) NOT NULL, Oprtn VARCHAR(10) NOT NULL, RuleNo INT NOT NULL, SqlText TEXT NOT NULL,
  CtrlTable VARCHAR(60), CtrlField VARCHAR(60), MsgID VARCHAR(20) NOT NULL, Severity CHAR(1) NOT NULL DEFAULT 'E',
  Active CHAR(1) NOT NULL DEFAULT 'Y', PRIMARY KEY (MnuID, Oprtn, RuleNo));

-- Slabs: ranges of duration, amount or percentage, and their earlier versions.
CREATE TABLE SAM_tSlabInfo (
  SlabID INT NOT NULL PRIMARY KEY, SlabType VARCHAR(20) NOT NULL,
  LowerLmtYrs INT, LowerLmtMns INT, LowerLmtDays INT, UpperLmtYrs INT, UpperLmtMns INT, UpperLmtDays INT,
  LowerLimitAmt DECIMAL(18,2), UpperLimitAmt DECIMAL(18,2), LowerLimitPerc DECIMAL(7,2), UpperLimitPerc DECIMAL(7,2),
  SlabDetail VARCHAR(200), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME);
CREATE TABLE SAM_tSlabInfo_H LIKE SAM_tSlabInfo;
ALTER TABLE SAM_tSlabInfo_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;

-- Product master (OM_ProductEntity): deposit products, their parameters, and the interest
-- parameters of a level ("P" product, "A" account) and id (PrdID or AcctID). A change first copies
-- the rows as they stood into the _H tables; LnkID numbers those earlier versions per key, so the
-- product, parameter and interest-parameter rows of one version share it.
CREATE TABLE SAM_tProductMst (
  PrdID VARCHAR(20) NOT NULL PRIMARY KEY, PrdDesc VARCHAR(100), InterPrdId VARCHAR(20), PrdTopLvl VARCHAR(20),
  PrdGLHeadID VARCHAR(20), IsReqMinIntDue CHAR(1) NOT NULL DEFAULT 'N', MinIntDueDay INT,
  IsReqMonthBaln CHAR(1) NOT NULL DEFAULT 'N', MonthBalnDays INT,
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  ChqLeafAmt DECIMAL(18,2), PDCAllowed CHAR(1));
CREATE TABLE SAM_tPrdParams (
  PrdID VARCHAR(20) NOT NULL PRIMARY KEY, IsMinBaln CHAR(1) NOT NULL DEFAULT 'N', MinBalnAmt DECIMAL(18,2),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME);
CREATE TABLE SAM_tIntParam (
  IntLvl CHAR(1) NOT NULL, LvlID VARCHAR(20) NOT NULL, IntRateType VARCHAR(20), IntCalcType VARCHAR(20), IntRepayFreq VARCHAR(20),
  IRTAllowOverride BOOLEAN NOT NULL DEFAULT 0, ICTAllowOverride BOOLEAN NOT NULL DEFAULT 0, ICmpFAllowOverride BOOLEAN NOT NULL DEFAULT 0,
  ICmpFTAllowOverride BOOLEAN NOT NULL DEFAULT 0, ICFAllowOverride BOOLEAN NOT NULL DEFAULT 0, ICFTAllowOverride BOOLEAN NOT NULL DEFAULT 0,
  PDCTAllowOverride BOOLEAN NOT NULL DEFAULT 0, IRFAllowOverride BOOLEAN NOT NULL DEFAULT 0, IRFTAllowOverride BOOLEAN NOT NULL DEFAULT 0,
  IRepTAllowOverride BOOLEAN NOT NULL DEFAULT 0, ICapFAllowOverride BOOLEAN NOT NULL DEFAULT 0, ICapFTAllowOverride BOOLEAN NOT NULL DEFAULT 0,
  IAFAllowOverride BOOLEAN NOT NULL DEFAULT 0, IAFTAllowOverride BOOLEAN NOT NULL DEFAULT 0, IDFAllowOverride BOOLEAN NOT NULL DEFAULT 0,
  IDFTAllowOverride BOOLEAN NOT NULL DEFAULT 0,
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (IntLvl, LvlID));
CREATE TABLE SAM_tProductMst_H LIKE SAM_tProductMst;
ALTER TABLE SAM_tProductMst_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST, ADD LnkID INT NOT NULL AFTER HistID;
CREATE TABLE SAM_tPrdParams_H LIKE SAM_tPrdParams;
ALTER TABLE SAM_tPrdParams_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST, ADD LnkID INT NOT NULL AFTER HistID;
CREATE TABLE SAM_tIntParam_H LIKE SAM_tIntParam;
ALTER TABLE SAM_tIntParam_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST, ADD LnkID INT NOT NULL AFTER HistID,
  ADD UNIQUE KEY UK_IntParam_H (IntLvl, LvlID, LnkID);

-- Cheques (OM_PDC_IssueScreen, OM_IssuePaymentChqDetls, OM_StopPaymentChqDetls). A PDC receipt
-- (SAM_tPDC, numbered per branch by sequence PDCIssue) holds one row a post-dated cheque in
-- SAM_tPDCDetl; a change first copies the receipt as it stood into SAM_tPDC_H. The MICR master
-- comes from the loans module. Issued cheques and stop-payment requests share
-- SAM_tIssueChqDetls and its leaf rows, kept apart by InstrKind: I issue, S stop payment.
CREATE TABLE SAM_tPDC (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, PDCReceiptRefNo INT NOT NULL,
  PDCReceiptDt DATE, ChequeStatus VARCHAR(20), ChequeDt DATE, Amount DECIMAL(18,2), FromChequeNo VARCHAR(20), ToChequeNo VARCHAR(20),
  BankName VARCHAR(100), DraweeBranch VARCHAR(100), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, ApprvdBy VARCHAR(30), ApprvdDt DATETIME,
  PRIMARY KEY (BrID, PrdID, AcctID, PDCReceiptRefNo));
CREATE TABLE SAM_tPDC_H LIKE SAM_tPDC;
ALTER TABLE SAM_tPDC_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
CREATE TABLE SAM_tPDCDetl (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, PDCReceiptRefNo INT NOT NULL,
  ChequeNo VARCHAR(20) NOT NULL, ChequeDt DATE, Amount DECIMAL(18,2), MICRNO VARCHAR(20), BankName VARCHAR(100), DraweeBranch VARCHAR(100),
  ChequeStatus VARCHAR(20), PRIMARY KEY (BrID, PrdID, AcctID, PDCReceiptRefNo, ChequeNo));
CREATE TABLE SAM_tMICRMst (MICRNO VARCHAR(20) NOT NULL PRIMARY KEY, DraweeBankName VARCHAR(100), BranchName VARCHAR(100));
CREATE TABLE SAM_tIssueChqDetls (
  BrId VARCHAR(20) NOT NULL, PrId VARCHAR(20) NOT NULL, AcctId VARCHAR(30) NOT NULL, ChqType VARCHAR(20) NOT NULL, InstruId INT NOT NULL,
  InstrKind CHAR(1) NOT NULL, InstrcDt DATE, Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  PRIMARY KEY (BrId, PrId, AcctId, InstruId, InstrKind));
CREATE TABLE SAM_tIssueChqLeafDetl (
  BrId VARCHAR(20) NOT NULL, PrId VARCHAR(20) NOT NULL, AcctId VARCHAR(30) NOT NULL, InstruId INT NOT NULL, InstrKind CHAR(1) NOT NULL,
  ChqNo VARCHAR(20) NOT NULL, PRIMARY KEY (BrId, PrId, AcctId, InstruId, InstrKind, ChqNo));

-- Stand-in until account opening's table lands
CREATE TABLE DEP_tDepAcctMst (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, Approve CHAR(1), Closed CHAR(1),
  PRIMARY KEY (BrID, PrdID, AcctID));

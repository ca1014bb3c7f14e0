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
  IsMaturityReq CHAR(1) NOT NULL DEFAULT 'N', IsDDCReq CHAR(1) NOT NULL DEFAULT 'N', IsODAllowed CHAR(1) NOT NULL DEFAULT 'N',
  IsIntDevAllowed CHAR(1) NOT NULL DEFAULT 'N', IsDecimalReq CHAR(1) NOT NULL DEFAULT 'Y', PerdAllowOverride CHAR(1) NOT NULL DEFAULT 'Y',
  LnPeriodMns INT, LnPeriodDays INT, CusType VARCHAR(10),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  ChqLeafAmt DECIMAL(18,2), PDCAllowed CHAR(1), ODIntAllowPerd INT);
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

-- Product interest rates, rates per reference/borrower/claim, product charges and special rates
-- (OM_PrdIRDetl, OM_FRWprdIRDetl, OM_ProdCharges, OM_SplRateDetl). A header holds the slab kinds used
-- (DurSlabType, AmtSlabType, PerSlabType/PercSlabType, not empty when used); its slab rows (DurSlab,
-- AmtSlab, PerSlab: SlabIDs of SAM_tSlabInfo) carry the rate or charge. Before a change, a header is
-- copied into its _H table under a new HistID and its slab rows into theirs under that HistID.
CREATE TABLE SAM_tPrdIRHdr (
  PrdID VARCHAR(20) NOT NULL, CyID VARCHAR(5) NOT NULL, IRType VARCHAR(10) NOT NULL, EffDate DATE NOT NULL,
  IRID VARCHAR(20) NOT NULL, DurSlabType VARCHAR(20), AmtSlabType VARCHAR(20), PerSlabType VARCHAR(20), IsRevActLvl CHAR(1),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  PRIMARY KEY (PrdID, CyID, IRType, EffDate), KEY (IRID));
CREATE TABLE SAM_tPrdIRDetl (
  PKID INT AUTO_INCREMENT PRIMARY KEY, IRID VARCHAR(20) NOT NULL, DurSlab INT, AmtSlab INT, PerSlab INT,
  ROI DECIMAL(7,2) NOT NULL, KEY (IRID));
CREATE TABLE Ref_tFRWPrdIRHdr (
  RefID VARCHAR(20) NOT NULL, BorrwID VARCHAR(20) NOT NULL, ClaimNo VARCHAR(20) NOT NULL, CyID VARCHAR(5) NOT NULL,
  IRType VARCHAR(10) NOT NULL, EffDate DATE NOT NULL,
  IRID VARCHAR(20) NOT NULL, DurSlabType VARCHAR(20), AmtSlabType VARCHAR(20), PerSlabType VARCHAR(20), IsRevActLvl CHAR(1),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  PRIMARY KEY (RefID, BorrwID, ClaimNo, CyID, IRType, EffDate), KEY (IRID));
CREATE TABLE Ref_tFRWPrdIRDetl LIKE SAM_tPrdIRDetl;
CREATE TABLE SAM_tPrdChrgHdr (
  PrdID VARCHAR(20) NOT NULL, CyID VARCHAR(5) NOT NULL, ChrgID VARCHAR(20) NOT NULL,
  PrdChrgID VARCHAR(20) NOT NULL, DurSlabType VARCHAR(20), AmtSlabType VARCHAR(20), PercSlabType VARCHAR(20), Allowoverride CHAR(1),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  PRIMARY KEY (PrdID, CyID, ChrgID), KEY (PrdChrgID));
CREATE TABLE SAM_tPrdChrgDETL (
  PKID INT AUTO_INCREMENT PRIMARY KEY, PrdChrgID VARCHAR(20) NOT NULL, DurSlab INT, AmtSlab INT, PerSlab INT,
  ChrgAmt DECIMAL(18,2) NOT NULL, KEY (PrdChrgID));
CREATE TABLE SAM_tPrdSPLRates (
  PrdID VARCHAR(20) NOT NULL, SplRateID VARCHAR(20) NOT NULL, EffDate DATE NOT NULL, SRID VARCHAR(20),
  SplRate DECIMAL(7,2), IsParent CHAR(1),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  PRIMARY KEY (PrdID, SplRateID, EffDate));
CREATE TABLE SAM_tPrdIRHdr_H LIKE SAM_tPrdIRHdr;
CREATE TABLE Ref_tFRWPrdIRHdr_H LIKE Ref_tFRWPrdIRHdr;
CREATE TABLE SAM_tPrdChrgHdr_H LIKE SAM_tPrdChrgHdr;
CREATE TABLE SAM_tPrdSPLRates_H LIKE SAM_tPrdSPLRates;
ALTER TABLE SAM_tPrdIRHdr_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
ALTER TABLE Ref_tFRWPrdIRHdr_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
ALTER TABLE SAM_tPrdChrgHdr_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
ALTER TABLE SAM_tPrdSPLRates_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
CREATE TABLE SAM_tPrdIRDetl_H LIKE SAM_tPrdIRDetl;
CREATE TABLE Ref_tFRWPrdIRDetl_H LIKE Ref_tFRWPrdIRDetl;
CREATE TABLE SAM_tPrdChrgDETL_H LIKE SAM_tPrdChrgDETL;
ALTER TABLE SAM_tPrdIRDetl_H MODIFY PKID INT NOT NULL, DROP PRIMARY KEY, ADD HistID INT NOT NULL FIRST, ADD KEY (HistID);
ALTER TABLE Ref_tFRWPrdIRDetl_H MODIFY PKID INT NOT NULL, DROP PRIMARY KEY, ADD HistID INT NOT NULL FIRST, ADD KEY (HistID);
ALTER TABLE SAM_tPrdChrgDETL_H MODIFY PKID INT NOT NULL, DROP PRIMARY KEY, ADD HistID INT NOT NULL FIRST, ADD KEY (HistID);
-- Masters of modules outside this project, with only the columns these screens read.
CREATE TABLE SAM_tChargeMst (ChrgID VARCHAR(20) NOT NULL PRIMARY KEY, ChargeName VARCHAR(100));
CREATE TABLE SAM_tSplRateMst (SplRateID VARCHAR(20) NOT NULL PRIMARY KEY, SplRateName VARCHAR(100));
CREATE TABLE Ref_tFRWClaim (
  RefID VARCHAR(20) NOT NULL, BorrwID VARCHAR(20) NOT NULL, ClaimNo VARCHAR(20) NOT NULL, RefDesc VARCHAR(100),
  PRIMARY KEY (RefID, BorrwID, ClaimNo));

-- Deposit account opening (OM_DepAcctCreation). Menus name the product (SAM_tMenuPrd), screens the
-- group SB/NOSB/FD/RD (SAM_tScrGroup). Branches and customers come from other modules and hold only
-- the columns the jobs read (CusType: a product with CusType takes only customers of that type).
-- Addresses of every kind live in SAM_tAddDetl by PURPOSE (Cus, NOM, DepCus, ...) and ID, earlier
-- versions in SAM_tAddDetl_H. An account's key is BrID, PrdID, AcctID; its interest parameters are
-- SAM_tIntParam level "A" with LvlID 'BrID|PrdID|AcctID'; DEP_tPrdIntRateDetl keeps the rate frozen
-- at approval. A change copies the account row into DEP_tDepAcctMst_H under the key's next LnkID.
CREATE TABLE SAM_tMenuPrd (MnuID VARCHAR(30) NOT NULL PRIMARY KEY, PrdID VARCHAR(20) NOT NULL);
CREATE TABLE SAM_tScrGroup (ScrID VARCHAR(30) NOT NULL PRIMARY KEY, GroupID VARCHAR(10) NOT NULL);
CREATE TABLE SAM_tBranchMst (BrID VARCHAR(20) NOT NULL PRIMARY KEY, BrName VARCHAR(100) NOT NULL, CyID VARCHAR(10));
CREATE TABLE CUS_tCusMst (
  CusID VARCHAR(20) NOT NULL PRIMARY KEY, BrID VARCHAR(20) NOT NULL, ApplntLName VARCHAR(100) NOT NULL, DOB DATE,
  PANNo VARCHAR(20), CusType VARCHAR(10), Status CHAR(1) NOT NULL DEFAULT 'A');
CREATE TABLE SAM_tAddDetl (
  PURPOSE VARCHAR(20) NOT NULL, ID VARCHAR(100) NOT NULL, SUBID INT NOT NULL DEFAULT 1, AddType VARCHAR(10) NOT NULL DEFAULT 'PER',
  Address1 VARCHAR(100), Address2 VARCHAR(100), City VARCHAR(50), PinCode VARCHAR(10), Phone VARCHAR(20), Active CHAR(1) NOT NULL DEFAULT 'Y',
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (PURPOSE, ID, SUBID, AddType));
CREATE TABLE SAM_tAddDetl_H LIKE SAM_tAddDetl;
ALTER TABLE SAM_tAddDetl_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
CREATE TABLE DEP_tDepAcctMst (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, AltID VARCHAR(30), AcctBrID VARCHAR(20),
  AcctCyID VARCHAR(10), CusID VARCHAR(20), ApplntLName VARCHAR(100), AccType VARCHAR(10), AcctLvlAddr CHAR(1) NOT NULL DEFAULT 'N',
  SplAcctType VARCHAR(20), CBOINTTYPE VARCHAR(20), IntrodNo VARCHAR(30), DepDt DATE, DepEffDt DATE, DepAmt DECIMAL(18,2),
  InstallAmt DECIMAL(18,2), PerdMnth INT, PerdDays INT, MatDt DATE, MatAmt DECIMAL(18,2), IntDev VARCHAR(10), IntDevPerc DECIMAL(7,2),
  PrdSplRateID VARCHAR(20), PayModeID VARCHAR(20), AutoRenwl CHAR(1) NOT NULL DEFAULT 'N', onMaturity VARCHAR(20), DDCNo VARCHAR(20),
  AreaCd VARCHAR(20), NoofAllowPersn INT, SettlemntPur VARCHAR(20), DeliveryMode VARCHAR(20), Remarks VARCHAR(200),
  Freezed CHAR(1) NOT NULL DEFAULT 'N', FreezedDt DATE,
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  PrinBaln DECIMAL(18,2) NOT NULL DEFAULT 0, IntBaln DECIMAL(18,2) NOT NULL DEFAULT 0, IntPaid DECIMAL(18,2) NOT NULL DEFAULT 0,
  PnlColl DECIMAL(18,2) NOT NULL DEFAULT 0, AcctStatus CHAR(1) NOT NULL DEFAULT 'O', ClsDt DATE, LstTxnDt DATE,
  IFSC VARCHAR(20), BankName VARCHAR(100), BranchName VARCHAR(100),
  OldPrdID VARCHAR(20), OldAcctID VARCHAR(30), IsODReq CHAR(1), ODInterest DECIMAL(18,2), RenwlPenalAmt DECIMAL(18,2),
  PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE DEP_tDepAcctMst_H LIKE DEP_tDepAcctMst;
ALTER TABLE DEP_tDepAcctMst_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST, ADD LnkID INT NOT NULL AFTER HistID;
CREATE TABLE DEP_tAcctGuardLnk (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, GuardBrID VARCHAR(20), GuardID VARCHAR(20),
  GuardnReln VARCHAR(20), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE DEP_tApplntNomneeDetl (
  NominID VARCHAR(20) NOT NULL PRIMARY KEY, Nomin_BrID VARCHAR(20), Title VARCHAR(10), Initial VARCHAR(10), ApplnLName VARCHAR(100),
  DOB DATE, IsMinor CHAR(1) NOT NULL DEFAULT 'N', Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME);
CREATE TABLE DEP_tAcctNominLnk (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, NominID VARCHAR(20) NOT NULL, NominReln VARCHAR(20),
  IfExists CHAR(1), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, PrdID, AcctID, NominID));
CREATE TABLE DEP_tNominGuardnLnk (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, NominID VARCHAR(20) NOT NULL, GuardBr_ID VARCHAR(20),
  GuardID VARCHAR(20), RelnID VARCHAR(20), Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, PrdID, AcctID, NominID));
CREATE TABLE Dep_tAcctCharges (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, ChargeID VARCHAR(20) NOT NULL,
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, PrdID, AcctID, ChargeID));
CREATE TABLE DEP_tPrdIntRateDetl (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, CyID VARCHAR(10), IRType VARCHAR(10), EffDate DATE,
  IntRateType VARCHAR(20), PerdMnth INT, PerdDays INT, DepAmt DECIMAL(18,2), ROI DECIMAL(7,3), IntDev VARCHAR(10), IntDevPerc DECIMAL(7,3),
  PrdSplRateID VARCHAR(20), SPLROI DECIMAL(7,3), GROSSROI DECIMAL(7,3), NETROI DECIMAL(7,3), LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  PRIMARY KEY (BrID, PrdID, AcctID));
-- Receipts (print job P): the last number per branch and document type, and each receipt issued.
CREATE TABLE DEP_tRcptCounter (
  BrID VARCHAR(20) NOT NULL, DocType VARCHAR(20) NOT NULL, LastNo BIGINT NOT NULL DEFAULT 0, DupPrints INT NOT NULL DEFAULT 0,
  PRIMARY KEY (BrID, DocType));
CREATE TABLE DEP_tRcptRegister (
  BrID VARCHAR(20) NOT NULL, DocType VARCHAR(20) NOT NULL, RcptNo BIGINT NOT NULL, PrdID VARCHAR(20), AcctID VARCHAR(30),
  IssuedBy VARCHAR(30), IssuedDt DATE, OrgPrinted CHAR(1) NOT NULL DEFAULT 'N', Cancelled CHAR(1) NOT NULL DEFAULT 'N',
  PRIMARY KEY (BrID, DocType, RcptNo));
-- Report parameters in order: ParamSection D a screen field (ParamTblName.ParameterField), H an
-- entity variable, X the transaction reference, V the literal ParamValue.
CREATE TABLE SAM_tRptParam (
  RptID VARCHAR(30) NOT NULL, ParamOrder INT NOT NULL, ParameterName VARCHAR(50) NOT NULL, ParamTblName VARCHAR(60),
  ParameterField VARCHAR(60), ParamSection CHAR(1) NOT NULL, ParamValue VARCHAR(200), PRIMARY KEY (RptID, ParamOrder));

-- Cheques (OM_PDC_IssueScreen, OM_IssuePaymentChqDetls, OM_StopPaymentChqDetls). A PDC receipt
-- (SAM_tPDC, numbered by sequence PDCIssue, one for all branches) holds one row a post-dated cheque in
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

-- Certificates (OM_CertCancel, OM_DupCertissue, OM_PREmeturetitycalcualtion). A cancellation of an issued
-- receipt is keyed BrID, InvType (the register's DocType) and ReceiptNo; once approved, the receipt's
-- Cancelled flag is set in DEP_tRcptRegister. Duplicate certificates (and the premature screen's own
-- certificates, DEP_tPreMatCertDetl) are keyed BrID, PrdID, AcctID, ReceiptID (sequence ReceiptID);
-- ReceiptNo is the original receipt. A change copies the row as it stood into the _H table (HistID).
CREATE TABLE DEP_tInstrCancDetl (
  BrID VARCHAR(20) NOT NULL, InvType VARCHAR(20) NOT NULL, ReceiptNo BIGINT NOT NULL, PrdID VARCHAR(20), AcctID VARCHAR(30),
  CancelChkNo VARCHAR(20), Reason VARCHAR(100), Remarks VARCHAR(200),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, InvType, ReceiptNo));
CREATE TABLE DEP_tInstrCancDetl_H LIKE DEP_tInstrCancDetl;
ALTER TABLE DEP_tInstrCancDetl_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
CREATE TABLE DEP_tDupCertDetl (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, ReceiptID VARCHAR(20) NOT NULL, ReceiptNo BIGINT,
  CertType VARCHAR(20), CertIssDt DATE, TXTCorearName VARCHAR(100), TXTReson VARCHAR(200), TTDUndeliverdt DATE,
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, PrdID, AcctID, ReceiptID));
CREATE TABLE DEP_tPreMatCertDetl LIKE DEP_tDupCertDetl;
CREATE TABLE DEP_tDupCertDetl_H LIKE DEP_tDupCertDetl;
ALTER TABLE DEP_tDupCertDetl_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
CREATE TABLE DEP_tPreMatCertDetl_H LIKE DEP_tDupCertDetl_H;

-- Account status, rate change and liens (OM_ChgAcctStat, OM_ChangeROI, OM_LienMarking). An account's
-- status is its freeze flag and date (DEP_tDepAcctMst.Freezed, FreezedDt). A product's group (FD, RD,
-- SB, NOSB) picks how its rate and maturity amount are worked out; SAM_tScrHistReq says per screen and
-- menu ('*' any) whether a rate change keeps the earlier version in history, where the account's rate
-- goes into DEP_tPrdIntRateDetl_H under the LnkID of its DEP_tDepAcctMst_H row. Liens: rows of an
-- account (BrID, PrdID, AcctID) each marked with an amount against a lien account, released by a
-- cancel date; earlier versions of an account's rows share one HistID in SAM_tLienRefDet_H.
-- SAM_tScrGroup maps a lien screen to its module (DEP, SHR, LON, INT). Loan and share accounts come
-- from modules outside this project and hold only the columns read.
CREATE TABLE SAM_tPrdGroup (PrdID VARCHAR(20) NOT NULL PRIMARY KEY, GroupID VARCHAR(10) NOT NULL);
CREATE TABLE SAM_tScrHistReq (ScrID VARCHAR(30) NOT NULL, MnuID VARCHAR(30) NOT NULL, HistReq CHAR(1) NOT NULL, PRIMARY KEY (ScrID, MnuID));
CREATE TABLE DEP_tPrdIntRateDetl_H LIKE DEP_tPrdIntRateDetl;
ALTER TABLE DEP_tPrdIntRateDetl_H DROP PRIMARY KEY, ADD LnkID INT NOT NULL FIRST, ADD PRIMARY KEY (BrID, PrdID, AcctID, LnkID);
CREATE TABLE SAM_tLienRefDet (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, LienID VARCHAR(20) NOT NULL,
  LienBrID VARCHAR(20), LienPrdID VARCHAR(20), LienAcctID VARCHAR(30), LienAmt DECIMAL(18,2), LienMrkDt DATE, LienCancDt DATE,
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, PrdID, AcctID, LienID));
CREATE TABLE SAM_tLienRefDet_H LIKE SAM_tLienRefDet;
ALTER TABLE SAM_tLienRefDet_H DROP PRIMARY KEY, ADD HistID INT NOT NULL FIRST, ADD KEY (HistID);
CREATE TABLE LON_tInstEnt (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, CusID VARCHAR(20), LnAmt DECIMAL(18,2), ExpiryDt DATE,
  PRIMARY KEY (BrID, PrdID, AcctID));
CREATE TABLE CUS_tShrAcctMst (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, CusID VARCHAR(20), ShrAmt DECIMAL(18,2),
  PRIMARY KEY (BrID, PrdID, AcctID));

-- Account parties (OM_JointDetails, OM_AuthoriseDetails): the joint holders of a deposit account
-- (existing customers, never the account's own) and the persons authorised to operate it (ids from
-- sequence AUTH, addresses in SAM_tAddDetl with PURPOSE 'AUTH' and ID the AuthID). Before a change the
-- account's links are copied into the _H table under the next HistID (one version of one account).
CREATE TABLE DEP_tAcctJntHldrLnk (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, JntHldrID VARCHAR(20) NOT NULL, JntHldrBrID VARCHAR(20),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, PrdID, AcctID, JntHldrID));
CREATE TABLE DEP_tAuthoriseDetl (
  AuthID VARCHAR(20) NOT NULL PRIMARY KEY, AuthBrID VARCHAR(20), Title VARCHAR(10), initial VARCHAR(10), ApplntLName VARCHAR(100),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME);
CREATE TABLE DEP_tAcctAuthLnk (
  BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, AuthID VARCHAR(20) NOT NULL,
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, PrdID, AcctID, AuthID));
CREATE TABLE DEP_tAcctJntHldrLnk_H LIKE DEP_tAcctJntHldrLnk;
ALTER TABLE DEP_tAcctJntHldrLnk_H DROP PRIMARY KEY, ADD HistID INT NOT NULL FIRST, ADD KEY (HistID);
CREATE TABLE DEP_tAcctAuthLnk_H LIKE DEP_tAcctAuthLnk;
ALTER TABLE DEP_tAcctAuthLnk_H DROP PRIMARY KEY, ADD HistID INT NOT NULL FIRST, ADD KEY (HistID);

-- Instalment ledger (OM_DepInstLdgr): receipts and payments of deposit accounts, the balance and dues they change.
-- Operations (SAM_tOprtnMst): OprtnType OPENING, RECEIPTS, CLOSURE, PRECLOSURE, PRECLOSUREWD (others, such as
-- REVERSAL and PENALTY, name the contra operation AOprtnID of automatic lines); PrdID the product it posts to;
-- ShowApprop shows the appropriation panel; RDPnlRate > 0 makes it an RD instalment operation that carries a penalty:
-- per month late, on each 100 of an instalment not paid when due. SAM_tOprtnMnu: the operations a menu offers at a
-- branch ('*' every branch). SAM_tOprtnOptn: the options of an operation, one grid column (GLHeadName) each, with the
-- option type OptnTypeID (1 principal, 2 interest, 8 penalty and charges), the deposit-side GL head and MainHead 'Y' on
-- the head that takes automatic reversals. SAM_tSetlmnt: settlements; TxnType 'C' brings money into the account (BCSH
-- cash, BTFR transfer, BCHK cheque, BDFT draft), 'D' pays it out (TCSH, TTFR, TCHK, TDFT, and the automatic ones);
-- GLHead the contra GL head. SAM_tAutoSetlmnt: the settlement of an automatic grid line by menu ('*' any), operation,
-- option type, product and purpose (Reversal: excess interest recovered on closure; Penalty_Colln: RD penalty taken on
-- closure). SAM_tChildMnu: menus that post the deposit of an account being opened (their approval approves it too).
CREATE TABLE SAM_tOprtnMst (
  OprtnID VARCHAR(20) NOT NULL PRIMARY KEY, OprtnName VARCHAR(100) NOT NULL, OprtnType VARCHAR(20) NOT NULL, PrdID VARCHAR(20),
  ShowApprop CHAR(1) NOT NULL DEFAULT 'Y', RDPnlRate DECIMAL(7,2) NOT NULL DEFAULT 0);
CREATE TABLE SAM_tOprtnMnu (MnuID VARCHAR(30) NOT NULL, BrID VARCHAR(20) NOT NULL DEFAULT '*', OprtnID VARCHAR(20) NOT NULL, PRIMARY KEY (MnuID, BrID, OprtnID));
CREATE TABLE SAM_tOprtnOptn (
  OprtnID VARCHAR(20) NOT NULL, GLHeadName VARCHAR(30) NOT NULL, OptnTypeID INT NOT NULL, OptnName VARCHAR(60) NOT NULL,
  GLHeadID VARCHAR(20) NOT NULL, MainHead CHAR(1) NOT NULL DEFAULT 'N', SeqNo INT NOT NULL DEFAULT 1, PRIMARY KEY (OprtnID, GLHeadName));
CREATE TABLE SAM_tSetlmnt (
  SetlmntID VARCHAR(20) NOT NULL PRIMARY KEY, SetlmntName VARCHAR(60) NOT NULL, TxnType CHAR(1) NOT NULL, GLHeadIdCD VARCHAR(10),
  GLHead VARCHAR(20) NOT NULL, GLHeadGrp VARCHAR(20), VchType VARCHAR(10), AutoCr CHAR(1) NOT NULL DEFAULT 'N', IDHID VARCHAR(20));
CREATE TABLE SAM_tAutoSetlmnt (
  MnuID VARCHAR(30) NOT NULL DEFAULT '*', OprtnID VARCHAR(20) NOT NULL, OptnTypeID INT NOT NULL, PrdID VARCHAR(20) NOT NULL,
  Purpose VARCHAR(20) NOT NULL, SetlmntID VARCHAR(20) NOT NULL, AOprtnID VARCHAR(20) NOT NULL, TxnProduct VARCHAR(20), TxnACNo VARCHAR(30),
  PRIMARY KEY (MnuID, OprtnID, OptnTypeID, PrdID, Purpose));
CREATE TABLE SAM_tChildMnu (MnuID VARCHAR(30) NOT NULL PRIMARY KEY);
-- A group (InsGrpID, numbered per operating branch OprBrID and business date BusnDt by sequence InsGrpID, one row per
-- 'OprBrID|yyyy-mm-dd') has a header row per account (DEP_tInstLdgrHdr) and its ledger lines (DEP_tInstLdgr): one per
-- grid row (InsGrpSlNo) and option with an amount (GLHeadName, OptnTypeID, TxnAmt), TxnID numbering the group's
-- balanced transactions (grid HdrUnqID); SetGLHeadID the settlement. Approve 'N' pending, 'Y' posted: posting sets
-- FASTxnID (per TxnID) and TxnJVNo (per group, sequences FASTXN and DEPJV by branch), writes both legs of every line to
-- the day book FAS_tDayBook and changes the account's balance (DEP_tDepAcctMst): a line of option type 1 adds TxnAmt
-- to PrinBaln (settlement TxnType C) or takes it off (D); type 2 D adds to IntPaid and takes from IntBaln, C the
-- reverse; type 8 C adds to PnlColl, D takes it off. A posted CLOSURE, PRECLOSURE or PRECLOSUREWD group sets
-- AcctStatus 'C' (else 'O') and ClsDt. DEP_IDH holds copies of a group's lines (CopyNo numbering them per group).
-- Dues are not stored: clsDALAppropriation.FnGetODAmt works out, as of a date and per option of the operation, the
-- account's dues (ApprRec): type 1 the instalments (RD: InstallAmt each month from DepEffDt, at most PerdMnth) or the
-- deposit (DepAmt) due and not yet in PrinBaln, for closures PrinBaln; type 2 for closures the interest earned
-- (matured: MatAmt less the principal; before: simple interest on PrinBaln at the account's rate, for an RD on its
-- instalments) less IntPaid; type 8 the RD penalty on instalments late.
CREATE TABLE DEP_tInstLdgrHdr (
  OprBrID VARCHAR(20) NOT NULL, BusnDt DATE NOT NULL, InsGrpID INT NOT NULL, BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL,
  AcctID VARCHAR(30) NOT NULL, OprID VARCHAR(20) NOT NULL, CyID VARCHAR(10), DDCID VARCHAR(20),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  PRIMARY KEY (OprBrID, BusnDt, InsGrpID, BrID, PrdID, AcctID));
CREATE TABLE DEP_tInstLdgr (
  PK_ID INT AUTO_INCREMENT PRIMARY KEY, OprBrID VARCHAR(20) NOT NULL, BusnDt DATE NOT NULL, InsGrpID INT NOT NULL, InsGrpSlNo INT NOT NULL,
  GLHeadName VARCHAR(30) NOT NULL, OptnTypeID INT NOT NULL, TxnAmt DECIMAL(18,2) NOT NULL, TxnID INT NOT NULL DEFAULT 1,
  FASTxnID VARCHAR(20), TxnJVNo VARCHAR(20), BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL,
  CyID VARCHAR(10), OprID VARCHAR(20) NOT NULL, AOprtnID VARCHAR(20), DTXTAOprtnID VARCHAR(100), SetGLHeadID VARCHAR(20),
  SetlmntName VARCHAR(60), GLHeadIdCD VARCHAR(10), GLHead VARCHAR(20), GLHeadGrp VARCHAR(20), VchType VARCHAR(10),
  TxnBrID VARCHAR(20), TxnPrdID VARCHAR(20), TxnAcctNo VARCHAR(30), DLTXTTrnProduct VARCHAR(100), DLTXTTrnACNo VARCHAR(100),
  DLTXTTrnBranchName VARCHAR(100), InstrNo VARCHAR(20), InstrDt DATE, Chequetype VARCHAR(10), MICRno VARCHAR(20),
  DrawnBnk VARCHAR(100), DrawnBr VARCHAR(100), InFavourof VARCHAR(100), ValueDt DATE, AvailDt DATE, Narration VARCHAR(200),
  IDHID VARCHAR(20), IsIDH CHAR(1), AutoCr CHAR(1), BRDID VARCHAR(20), GrdRecStatus VARCHAR(5), TokenNo INT NOT NULL DEFAULT 0,
  Purpose VARCHAR(20), ChargeID VARCHAR(20), DDCID VARCHAR(20), TmpVch VARCHAR(20),
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  KEY (OprBrID, BusnDt, InsGrpID), KEY (BrID, PrdID, AcctID));
CREATE TABLE DEP_IDH LIKE DEP_tInstLdgr;
ALTER TABLE DEP_IDH MODIFY PK_ID INT NOT NULL, DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST, ADD CopyNo INT NOT NULL AFTER HistID;
CREATE TABLE FAS_tDayBook (
  DBID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20) NOT NULL, VchDt DATE NOT NULL, JVNo VARCHAR(20) NOT NULL, FASTxnID VARCHAR(20),
  GLHead VARCHAR(20) NOT NULL, DrCr CHAR(1) NOT NULL, Amt DECIMAL(18,2) NOT NULL, AcctBrID VARCHAR(20), PrdID VARCHAR(20),
  AcctID VARCHAR(30), Narration VARCHAR(200), SrcRef VARCHAR(60), CrtdBy VARCHAR(30), CrtdDt DATETIME, KEY (BrID, VchDt));

-- Deposit renewal (OM_RenewalDetails): a renewal is the new account (DEP_tDepAcctMst, product the renewal product)
-- whose OldPrdID and OldAcctID name the matured account it renews, with IsODReq (overdue interest wanted),
-- ODInterest (overdue interest worked out) and RenwlPenalAmt. SAM_tProductMst.ODIntAllowPerd: the days after
-- maturity within which a renewal still runs from the old maturity date.

-- Daily deposit collectors (OM_DDCEnty, OM_ChangeDDCID, OM_DDCTxtFleGen, OM_DDCUpload, OM_DDCPosting). A collector
-- (DEP_tDDCEntity, DDCNo from sequence DDC) is a customer of the branch; accounts name theirs in DEP_tDepAcctMst.DDCNo,
-- ledger headers the one that took an instalment in DEP_tInstLdgrHdr.DDCID. A change first copies the collector into
-- DEP_tDDCEntity_H (history row = HistID); a deleted one is kept with Deleted 'Y'. DEP_tDDCDownload registers each
-- download file made for a collector (the accounts it lists). Dep_tDDCUpLoad registers each collection file taken back
-- (key BrID, DDCID, BusnsDt, SLNo), every approved version of it also in Dep_tDDCUpLoad_H; its rows (account and amount
-- collected) are loaded into DEP_tDDCUpLoadData, failed loads are logged in DEP_tDDCUpLoadLog. Posting turns the rows of
-- approved files into instalment-ledger groups (InsGrpID, JVNo on the row) and sets the file's Posted 'Y'.
CREATE TABLE DEP_tDDCEntity (
  BrID VARCHAR(20) NOT NULL, DDCNo VARCHAR(20) NOT NULL, CusID VARCHAR(20) NOT NULL, Deleted CHAR(1) NOT NULL DEFAULT 'N',
  Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1), CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME, PRIMARY KEY (BrID, DDCNo));
CREATE TABLE DEP_tDDCEntity_H LIKE DEP_tDDCEntity;
ALTER TABLE DEP_tDDCEntity_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
CREATE TABLE DEP_tDDCDownload (
  DwnID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20) NOT NULL, DDCNo VARCHAR(20) NOT NULL, BusnsDt DATE, AcctCnt INT NOT NULL,
  CrtdBy VARCHAR(30), CrtdDt DATETIME);
CREATE TABLE Dep_tDDCUpLoad (
  BrID VARCHAR(20) NOT NULL, DDCID VARCHAR(20) NOT NULL, BusnsDt DATE NOT NULL, SLNo INT NOT NULL, FileName VARCHAR(260),
  DispFileName VARCHAR(260), Posted CHAR(1) NOT NULL DEFAULT 'N', Approve CHAR(1), Reject CHAR(1), SendToEdit CHAR(1),
  CrtdBy VARCHAR(30), CrtdDt DATETIME, LstModBy VARCHAR(30), LstModDt DATETIME, LstApprvdBy VARCHAR(30), LstApprvdDt DATETIME,
  PRIMARY KEY (BrID, DDCID, BusnsDt, SLNo));
CREATE TABLE Dep_tDDCUpLoad_H LIKE Dep_tDDCUpLoad;
ALTER TABLE Dep_tDDCUpLoad_H DROP PRIMARY KEY, ADD HistID INT AUTO_INCREMENT PRIMARY KEY FIRST;
CREATE TABLE DEP_tDDCUpLoadData (
  BrID VARCHAR(20) NOT NULL, DDCID VARCHAR(20) NOT NULL, BusnsDt DATE NOT NULL, SLNo INT NOT NULL, RowNo INT NOT NULL,
  PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL, CollAmt DECIMAL(18,2) NOT NULL, InsGrpID INT, JVNo VARCHAR(20),
  PRIMARY KEY (BrID, DDCID, BusnsDt, SLNo, RowNo));
CREATE TABLE DEP_tDDCUpLoadLog (
  LogID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20), DDCID VARCHAR(20), BusnsDt DATE, SLNo INT, FilePath VARCHAR(500),
  Oprtn VARCHAR(10), CrtdBy VARCHAR(30), CrtdDt DATETIME);

-- Interest routines (OM_IntRoutine) and data integrity (OM_DataIntegrity). DEP_tIntCalc holds what the batch
-- routines work out per account and period (FromDt, ToDt]: CalcCd INT interest calculated on PrinBaln at the account's
-- rate (Status C calculated, P credited by a capitalisation of CapzDt, V its credit reversed, R a report only), ACR an
-- interest accrual and ODI overdue interest on a matured deposit (P proposed and posted, V reversed), or a charge's
-- calculation code (27: DDC collection charge; Baln the collections it is on, Days the days of collection). InsGrpID
-- and RevGrpID name the instalment-ledger groups (OprBrID = the account's branch, BusnDt) that posted it and reversed
-- it. Interest is credited by operation 120 (option type 3: IntBaln), paid out by 122, charges debited by 121 and
-- accruals provided by 123/124 (option type 9: GL only). DEP_tSIDetl: standing instructions that post Amt to an
-- account every FreqMnths months from NextDt up to EndDt (Status A active, C done), from the account TxnBrID,
-- TxnPrdID, TxnAcctNo of another module.
CREATE TABLE DEP_tIntCalc (
  CalcID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL,
  CalcCd VARCHAR(10) NOT NULL, CalcType VARCHAR(20) NOT NULL, FromDt DATE NOT NULL, ToDt DATE NOT NULL, ValueDt DATE,
  Baln DECIMAL(18,2) NOT NULL, ROI DECIMAL(7,3), Days INT NOT NULL, Amt DECIMAL(18,2) NOT NULL, Status CHAR(1) NOT NULL,
  CapzDt DATE, OprBrID VARCHAR(20), BusnDt DATE, InsGrpID INT, RevGrpID INT, CrtdBy VARCHAR(30), CrtdDt DATETIME,
  LstModBy VARCHAR(30), LstModDt DATETIME, KEY (BrID, PrdID, AcctID, CalcCd));
CREATE TABLE DEP_tSIDetl (
  SIID INT AUTO_INCREMENT PRIMARY KEY, BrID VARCHAR(20) NOT NULL, PrdID VARCHAR(20) NOT NULL, AcctID VARCHAR(30) NOT NULL,
  OprID VARCHAR(20) NOT NULL, GLHeadName VARCHAR(30) NOT NULL, SetlmntID VARCHAR(20) NOT NULL, Amt DECIMAL(18,2) NOT NULL,
  CyID VARCHAR(10) NOT NULL DEFAULT 'INR', TxnBrID VARCHAR(20), TxnPrdID VARCHAR(20), TxnAcctNo VARCHAR(30),
  FreqMnths INT NOT NULL DEFAULT 1, NextDt DATE NOT NULL, EndDt DATE, Status CHAR(1) NOT NULL DEFAULT 'A', LstExecDt DATE, InsGrpID INT,
  CrtdBy VARCHAR(30), CrtdDt DATETIME, LstModBy VARCHAR(30), LstModDt DATETIME);
-- DDC collection charge (calculation code 27): the open accounts of a collector (DDCNo) of a branch and product; the
-- collections of an account in (FromDt, ToDt] (posted principal paid in with a DDCID); the VRD amount, the principal
-- the account holds from its posted lines up to ToDt; the days with a collection in (FromDt, ToDt].
DELIMITER //
CREATE PROCEDURE CHRG_SGetDDCAccts(IN p_BrID VARCHAR(20), IN p_PrdID VARCHAR(20), IN p_CalcToDt DATE)
  SELECT BrID, PrdID, AcctID, DDCNo, DepEffDt FROM DEP_tDepAcctMst
  WHERE BrID = p_BrID AND PrdID = p_PrdID AND COALESCE(DDCNo, '') <> '' AND Approve = 'Y' AND AcctStatus = 'O' AND DepEffDt <= p_CalcToDt
  ORDER BY AcctID //
CREATE PROCEDURE CHRG_sGetDDCColnAmt(IN p_BrID VARCHAR(20), IN p_PrdID VARCHAR(20), IN p_AcctID VARCHAR(30), IN p_FromDt DATE, IN p_ToDt DATE)
  SELECT COALESCE(SUM(l.TxnAmt), 0) AS Amt FROM DEP_tInstLdgr l LEFT JOIN SAM_tSetlmnt s ON s.SetlmntID = l.SetGLHeadID
  WHERE l.BrID = p_BrID AND l.PrdID = p_PrdID AND l.AcctID = p_AcctID AND COALESCE(l.DDCID, '') <> '' AND l.Approve = 'Y' AND l.OptnTypeID = 1
    AND COALESCE(s.TxnType, IF(l.SetGLHeadID LIKE 'T%', 'D', 'C')) = 'C' AND l.BusnDt > p_FromDt AND l.BusnDt <= p_ToDt //
CREATE PROCEDURE CHRG_sGetDDCVRDAmt(IN p_BrID VARCHAR(20), IN p_PrdID VARCHAR(20), IN p_AcctID VARCHAR(30), IN p_FromDt DATE, IN p_ToDt DATE)
  SELECT COALESCE(SUM(IF(COALESCE(s.TxnType, IF(l.SetGLHeadID LIKE 'T%', 'D', 'C')) = 'C', l.TxnAmt, -l.TxnAmt)), 0) AS Amt
  FROM DEP_tInstLdgr l LEFT JOIN SAM_tSetlmnt s ON s.SetlmntID = l.SetGLHeadID
  WHERE l.BrID = p_BrID AND l.PrdID = p_PrdID AND l.AcctID = p_AcctID AND l.Approve = 'Y' AND l.OptnTypeID = 1 AND l.BusnDt <= p_ToDt //
CREATE PROCEDURE CHRG_sGetDDCDays(IN p_BrID VARCHAR(20), IN p_PrdID VARCHAR(20), IN p_AcctID VARCHAR(30), IN p_FromDt DATE, IN p_ToDt DATE)
  SELECT COUNT(DISTINCT l.BusnDt) AS Days FROM DEP_tInstLdgr l
  WHERE l.BrID = p_BrID AND l.PrdID = p_PrdID AND l.AcctID = p_AcctID AND COALESCE(l.DDCID, '') <> '' AND l.Approve = 'Y' AND l.OptnTypeID = 1
    AND l.BusnDt > p_FromDt AND l.BusnDt <= p_ToDt //
DELIMITER ;

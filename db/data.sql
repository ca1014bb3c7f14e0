-- Reference and configuration rows that the screens need.

-- Message texts; "|" marks where a parameter (usually a field's caption) goes.
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('P002', 'en-US', 'Record deleted'),
('P003', 'en-US', 'Record approved'),
('P004', 'en-US', 'Record rejected'),
('P005', 'en-US', 'Draft saved'),
('P007', 'en-US', 'The record was made or changed by the same user and cannot be approved by that user'),
('P008', 'en-US', 'The record cannot be approved'),
('P009', 'en-US', 'The record is locked: it is being approved or modified'),
('P010', 'en-US', '| shown was taken meanwhile; the | saved is'),
('P014', 'en-US', 'No pending record to approve'),
('P019', 'en-US', 'Record not found'),
('P026', 'en-US', 'Draft not saved'),
('P027', 'en-US', 'Draft could not be removed; nothing was saved'),
('V002', 'en-US', '| is invalid or not found'),
('V017', 'en-US', 'No record found'),
('V040', 'en-US', 'The record was rejected and waits for the maker'),
('V701', 'en-US', '| must be Duration, Amount or Percentage'),
('V702', 'en-US', '| : the lower limit must be below the upper limit'),
('Err006', 'en-US', 'Reject failed'),
('Err009', 'en-US', 'Could not send the record for approval'),
('Err014', 'en-US', 'Approved record could not be removed from the approval queue'),
('RS001', 'en-US', 'Authorised'),
('RS002', 'en-US', 'Pending authorisation'),
('RS003', 'en-US', 'Rejected, sent back to the maker');

-- Which menus need a checker ('Y') and which save approved at once ('N'); '*' for all others.
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('*', 'Y'), ('SLB01', 'N'), ('SLB02', 'Y');

INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal) VALUES ('Slab', '', 0, 1, 1, 999999);

INSERT INTO FRW_tListItem (Purpose, SqlText) VALUES
('SLAB', 'SELECT SlabID AS Value, SlabDetail AS Text FROM SAM_tSlabInfo WHERE Approve = ''Y'' ORDER BY SlabID');

-- Product master (OM_ProductEntity): PRD01 saves without a checker, PRD02 with one; internal
-- product ids from sequence PRO; parent products for the PrdTopLvl list.
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('P001', 'en-US', 'Record modified'),
('E001', 'en-US', 'The operation failed'),
('V710', 'en-US', '| already exists'),
('V711', 'en-US', '| is required');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('PRD01', 'N'), ('PRD02', 'Y');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal) VALUES ('PRO', '', 0, 1, 1, 999999);
INSERT INTO FRW_tListItem (Purpose, SqlText) VALUES
('PRDTOPLVL', 'SELECT PrdID AS Value, PrdDesc AS Text FROM SAM_tProductMst WHERE Approve = ''Y'' ORDER BY PrdID');

-- Product rates, FRW rates, product charges and special rates (OM_PrdIRDetl, OM_FRWprdIRDetl,
-- OM_ProdCharges, OM_SplRateDetl): menus IRT, FRW, CHG and SPR, 01 without a checker, 02 with one;
-- ids from sequences IRID (both rate screens), CHRGID and SRID.
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('P006', 'en-US', 'Record saved and sent for approval'),
('P020', 'en-US', 'Record saved and approved'),
('E014', 'en-US', 'The record could not be approved'),
('V099', 'en-US', 'The record is approved and has no pending change: it cannot be deleted'),
('V730', 'en-US', 'A record with this key exists already');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES
('IRT01', 'N'), ('IRT02', 'Y'), ('FRW01', 'N'), ('FRW02', 'Y'), ('CHG01', 'N'), ('CHG02', 'Y'), ('SPR01', 'N'), ('SPR02', 'Y');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal) VALUES
('IRID', '', 0, 1, 1, 999999), ('CHRGID', '', 0, 1, 1, 999999), ('SRID', '', 0, 1, 1, 999999);
-- Deposit account opening (OM_DepAcctCreation): menus FDA01/RDA01 save without a checker,
-- FDA02/RDA02 with one; menu -> product, screen -> group; account ids from sequence PrdID per
-- branch, nominee ids from NOM; lists of special rates and product charges; the FD receipt's
-- report parameters.
INSERT IGNORE INTO FRW_tResource (ResID, LangID, ResText) VALUES
('E002', 'en-US', 'Approval failed'),
('Err008', 'en-US', 'Address not saved'),
('V150', 'en-US', 'The customer is not allowed for this product'),
('V247', 'en-US', 'Monthly simple interest payout is not allowed for this product'),
('V277', 'en-US', 'Interest calculation with payout at maturity is not allowed for this product'),
('V573', 'en-US', 'Record not deleted'),
('V890', 'en-US', 'Account not saved'),
('V760', 'en-US', 'No rate of interest for the deposit: maturity amount not calculated'),
('V761', 'en-US', 'Receipt | was issued for the account: it cannot be deleted'),
('V762', 'en-US', 'Customer | is not active');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('FDA01', 'N'), ('FDA02', 'Y'), ('RDA01', 'N'), ('RDA02', 'Y');
INSERT INTO SAM_tMenuPrd (MnuID, PrdID) VALUES ('FDA01', 'FD01'), ('FDA02', 'FD01'), ('RDA01', 'RD01'), ('RDA02', 'RD01');
INSERT INTO SAM_tScrGroup (ScrID, GroupID) VALUES ('DEPFD', 'FD'), ('DEPRD', 'RD');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal, PadLen) VALUES
('FD01', '001', 100000, 100001, 1, 199999, 0), ('RD01', '001', 200000, 200001, 1, 299999, 0), ('NOM', '', 0, 1, 1, 999999, 0);
INSERT INTO SAM_tRptParam (RptID, ParamOrder, ParameterName, ParamTblName, ParameterField, ParamSection, ParamValue) VALUES
('FDRcpt', 1, 'AcctID', 'DEP_tDepAcctMst', 'AcctID', 'D', NULL),
('FDRcpt', 2, 'Name', 'DEP_tDepAcctMst', 'ApplntLName', 'D', NULL),
('FDRcpt', 3, 'Amount', 'DEP_tDepAcctMst', 'DepAmt', 'D', NULL),
('FDRcpt', 4, 'Branch', NULL, 'evBrId', 'H', NULL),
('FDRcpt', 5, 'Title', NULL, NULL, 'V', 'Fixed deposit receipt');
INSERT INTO FRW_tListItem (Purpose, SqlText) VALUES
('SplRt', 'SELECT DISTINCT SplRateID AS Value, SplRateID AS Text FROM SAM_tPrdSPLRates WHERE PrdID = @P_PrdID AND Approve = ''Y'' ORDER BY SplRateID'),
('pchrge', 'SELECT DISTINCT ChrgID AS Value, ChrgID AS Text FROM SAM_tPrdChrgHdr WHERE PrdID = @P_PrdID AND Approve = ''Y'' ORDER BY ChrgID');

-- Cheques (OM_PDC_IssueScreen, OM_IssuePaymentChqDetls, OM_StopPaymentChqDetls): menus PDC01,
-- IPC01 and SPC01 save without a checker, PDC02, IPC02 and SPC02 with one; receipt numbers from
-- sequence PDCIssue, instruction numbers from DEPIPC (shared by issue and stop payment); the
-- cheque types (also what the key check accepts) and the MICR codes as lists.
INSERT IGNORE INTO FRW_tResource (ResID, LangID, ResText) VALUES
('P006', 'en-US', 'Record saved for approval'),
('V601', 'en-US', 'The account is not found, not open, or its product takes no post-dated cheques'),
('V007', 'en-US', '| must be within |'),
('V038', 'en-US', 'The record cannot be modified: it is approved'),
('V099', 'en-US', 'The record cannot be deleted'),
('E002', 'en-US', 'Could not send the record for approval'),
('E014', 'en-US', 'The record could not be saved'),
('V800', 'en-US', 'Cheque | is not issued to this account, or is already stopped'),
('V801', 'en-US', '| : no open account of that number');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('PDC01', 'N'), ('PDC02', 'Y'), ('IPC01', 'N'), ('IPC02', 'Y'), ('SPC01', 'N'), ('SPC02', 'Y');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal) VALUES ('PDCIssue', '', 0, 1, 1, 999999), ('DEPIPC', '', 0, 1, 1, 999999);
INSERT INTO FRW_tListItem (Purpose, SqlText) VALUES
('CHQTYPE', 'SELECT ''ORDER'' AS Value, ''Order cheque'' AS Text UNION ALL SELECT ''BEARER'', ''Bearer cheque'''),
('PDCMICR', 'SELECT MICRNO AS Value, CONCAT_WS('', '', DraweeBankName, BranchName) AS Text FROM SAM_tMICRMst ORDER BY MICRNO');

-- Certificates (OM_CertCancel, OM_DupCertissue, OM_PREmeturetitycalcualtion): menus CRC, DUP and PMC,
-- 01 without a checker, 02 with one; the numbers of duplicates from sequence ReceiptID; lists of the
-- receipt register's document types.
INSERT IGNORE INTO FRW_tResource (ResID, LangID, ResText) VALUES
('Err001', 'en-US', 'The operation failed'),
('Prc008', 'en-US', 'The record was rejected and cannot be approved'),
('V340', 'en-US', 'The receipt is already cancelled, or the cancel cheque number is in use'),
('V407', 'en-US', 'The receipt was not issued to the account or is cancelled'),
('V850', 'en-US', 'No certificate was issued for the account');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES
('CRC01', 'N'), ('CRC02', 'Y'), ('DUP01', 'N'), ('DUP02', 'Y'), ('PMC01', 'N'), ('PMC02', 'Y');
INSERT IGNORE INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal) VALUES ('ReceiptID', '', 0, 1, 1, 999999);
INSERT IGNORE INTO FRW_tListItem (Purpose, SqlText) VALUES
('InvType', 'SELECT DISTINCT DocType AS Value, DocType AS Text FROM DEP_tRcptRegister ORDER BY DocType'),
('CertType', 'SELECT DISTINCT DocType AS Value, DocType AS Text FROM DEP_tRcptRegister ORDER BY DocType');

-- Account status, rate change and liens (OM_ChgAcctStat, OM_ChangeROI, OM_LienMarking): menus AST,
-- ROI and LIN, 01 without a checker, 02 with one; the groups of the sample products; rate changes
-- on screen CHGROI keep history; lien screens of the deposit, loan and share modules; lien ids
-- from sequence LienID.
INSERT IGNORE INTO FRW_tResource (ResID, LangID, ResText) VALUES
('V820', 'en-US', '| cannot be after the business date'),
('V821', 'en-US', 'The liens marked come to more than the deposit amount |');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('AST01', 'N'), ('AST02', 'Y'), ('ROI01', 'N'), ('ROI02', 'Y'), ('LIN01', 'N'), ('LIN02', 'Y');
INSERT INTO SAM_tPrdGroup (PrdID, GroupID) VALUES ('FD01', 'FD'), ('RD01', 'RD');
INSERT INTO SAM_tScrHistReq (ScrID, MnuID, HistReq) VALUES ('CHGROI', '*', 'Y');
INSERT INTO SAM_tScrGroup (ScrID, GroupID) VALUES ('DEPLIEN', 'DEP'), ('LONLIEN', 'LON'), ('SHRLIEN', 'SHR');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal) VALUES ('LienID', '', 0, 1, 1, 999999);

-- Account parties (OM_JointDetails, OM_AuthoriseDetails): menus JNT01/AUT01 save without a checker,
-- JNT02/AUT02 with one; new authorised persons take ids from sequence AUTH (one for all branches).
INSERT IGNORE INTO FRW_tResource (ResID, LangID, ResText) VALUES
('V025', 'en-US', '| : no such customer'),
('V870', 'en-US', '| is entered more than once');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('JNT01', 'N'), ('JNT02', 'Y'), ('AUT01', 'N'), ('AUT02', 'Y');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal, Prefix, PadLen) VALUES ('AUTH', '', 0, 1, 1, 99999, 'A', 5);

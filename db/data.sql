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
('E014', 'en-US', 'The record could not be updated'),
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
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('E002', 'en-US', 'The approval queue could not be updated'),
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
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('V601', 'en-US', 'The account is not found, not open, or its product takes no post-dated cheques'),
('V007', 'en-US', '| must be within |'),
('V038', 'en-US', 'The record cannot be modified: it is approved or has no pending details'),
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
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('Err001', 'en-US', 'The operation failed'),
('Prc008', 'en-US', 'The record was rejected and cannot be approved'),
('V340', 'en-US', 'The receipt is already cancelled, or the cancel cheque number is in use'),
('V407', 'en-US', 'The receipt was not issued to the account or is cancelled'),
('V850', 'en-US', 'No certificate was issued for the account');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES
('CRC01', 'N'), ('CRC02', 'Y'), ('DUP01', 'N'), ('DUP02', 'Y'), ('PMC01', 'N'), ('PMC02', 'Y');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal) VALUES ('ReceiptID', '', 0, 1, 1, 999999);
INSERT INTO FRW_tListItem (Purpose, SqlText) VALUES
('InvType', 'SELECT DISTINCT DocType AS Value, DocType AS Text FROM DEP_tRcptRegister ORDER BY DocType'),
('CertType', 'SELECT DISTINCT DocType AS Value, DocType AS Text FROM DEP_tRcptRegister ORDER BY DocType');

-- Account status, rate change and liens (OM_ChgAcctStat, OM_ChangeROI, OM_LienMarking): menus AST,
-- ROI and LIN, 01 without a checker, 02 with one; the groups of the sample products; rate changes
-- on screen CHGROI keep history; lien screens of the deposit, loan and share modules; lien ids
-- from sequence LienID.
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('V820', 'en-US', '| cannot be after the business date'),
('V821', 'en-US', 'The liens marked come to more than the deposit amount |');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('AST01', 'N'), ('AST02', 'Y'), ('ROI01', 'N'), ('ROI02', 'Y'), ('LIN01', 'N'), ('LIN02', 'Y');
INSERT INTO SAM_tPrdGroup (PrdID, GroupID) VALUES ('FD01', 'FD'), ('RD01', 'RD');
INSERT INTO SAM_tScrHistReq (ScrID, MnuID, HistReq) VALUES ('CHGROI', '*', 'Y');
INSERT INTO SAM_tScrGroup (ScrID, GroupID) VALUES ('DEPLIEN', 'DEP'), ('LONLIEN', 'LON'), ('SHRLIEN', 'SHR');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal) VALUES ('LienID', '', 0, 1, 1, 999999);

-- Account parties (OM_JointDetails, OM_AuthoriseDetails): menus JNT01/AUT01 save without a checker,
-- JNT02/AUT02 with one; new authorised persons take ids from sequence AUTH (one for all branches).
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('V025', 'en-US', '| : no such customer'),
('V870', 'en-US', '| is entered more than once');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('JNT01', 'N'), ('JNT02', 'Y'), ('AUT01', 'N'), ('AUT02', 'Y');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal, Prefix, PadLen) VALUES ('AUTH', '', 0, 1, 1, 99999, 'A', 5);

-- Instalment ledger (OM_DepInstLdgr): screen DS130. Menus: DM130 (DM198 opens it) posts the opening deposit of
-- an account being opened, with a checker, whose approval also approves the account (child menu); DM160 receipts
-- without a checker; DM401 closures with a checker, DM410 closures without one (paid out by IFSC); the _ABB menus
-- take accounts of other branches. Operations of FD01 and RD01 with their options (GL heads), settlements and the
-- settlements of automatic lines; group ids (InsGrpID, per branch and business date), transaction and voucher
-- numbers; the operations list BSOPR; report parameters of the voucher, the appropriation display and the challan.
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('P023', 'en-US', 'Integration record id |'),
('P042', 'en-US', 'Voucher number |'),
('V031', 'en-US', '| : the operation is not allowed for this menu and branch'),
('V245', 'en-US', 'No report parameters for the deposit display'),
('V900', 'en-US', 'The group has no pending lines: it is posted or does not exist'),
('V901', 'en-US', '| : the account is not authorised'),
('V902', 'en-US', 'The account does not exist'),
('V903', 'en-US', '| : the account is closed'),
('V904', 'en-US', '| : the operation does not apply to the account''s product'),
('V905', 'en-US', '| : the opening deposit of the account is received already'),
('V906', 'en-US', '| : the deposit has not matured; use premature closure'),
('V907', 'en-US', '| : the deposit has matured; use closure'),
('V908', 'en-US', '| : the account is under lien'),
('V909', 'en-US', '| must be greater than zero'),
('V910', 'en-US', '| : no such settlement'),
('V911', 'en-US', '| : the instrument number is required'),
('V912', 'en-US', '| : the account to transfer to is required');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES
('DM130', 'Y'), ('DM160', 'N'), ('DM401', 'Y'), ('DM410', 'N'), ('DM401_ABB', 'Y'), ('DM410_ABB', 'N');
INSERT INTO SAM_tChildMnu (MnuID) VALUES ('DM130');
INSERT INTO SAM_tOprtnMst (OprtnID, OprtnName, OprtnType, PrdID, ShowApprop, RDPnlRate) VALUES
('101', 'FD opening deposit', 'OPENING', 'FD01', 'Y', 0),
('102', 'RD instalment', 'RECEIPTS', 'RD01', 'Y', 2.00),
('103', 'FD closure on maturity', 'CLOSURE', 'FD01', 'Y', 0),
('104', 'FD premature closure', 'PRECLOSURE', 'FD01', 'Y', 0),
('105', 'FD withdrawal before maturity', 'PRECLOSUREWD', 'FD01', 'Y', 0),
('106', 'RD premature closure', 'PRECLOSURE', 'RD01', 'Y', 0),
('110', 'Excess interest reversal', 'REVERSAL', NULL, 'N', 0),
('111', 'RD penalty collection', 'PENALTY', NULL, 'N', 0);
INSERT INTO SAM_tOprtnMnu (MnuID, BrID, OprtnID) VALUES
('DM130', '*', '101'), ('DM160', '*', '101'), ('DM160', '*', '102'),
('DM401', '*', '103'), ('DM401', '*', '104'), ('DM401', '*', '105'), ('DM401', '*', '106'),
('DM410', '*', '103'), ('DM410', '*', '104'), ('DM410', '*', '105'), ('DM410', '*', '106'),
('DM401_ABB', '*', '103'), ('DM401_ABB', '*', '104'), ('DM410_ABB', '*', '103'), ('DM410_ABB', '*', '104');
INSERT INTO SAM_tOprtnOptn (OprtnID, GLHeadName, OptnTypeID, OptnName, GLHeadID, MainHead, SeqNo) VALUES
('101', 'PRIN', 1, 'Principal', 'GL2101', 'Y', 1),
('102', 'PRIN', 1, 'Instalment', 'GL2201', 'Y', 1), ('102', 'PNL', 8, 'Penalty', 'GL4101', 'N', 2),
('103', 'PRIN', 1, 'Principal', 'GL2101', 'Y', 1), ('103', 'INT', 2, 'Interest', 'GL5101', 'N', 2),
('104', 'PRIN', 1, 'Principal', 'GL2101', 'Y', 1), ('104', 'INT', 2, 'Interest', 'GL5101', 'N', 2),
('105', 'PRIN', 1, 'Principal', 'GL2101', 'Y', 1), ('105', 'INT', 2, 'Interest', 'GL5101', 'N', 2),
('106', 'PRIN', 1, 'Instalments', 'GL2201', 'Y', 1), ('106', 'INT', 2, 'Interest', 'GL5101', 'N', 2),
('106', 'PNL', 8, 'Penalty', 'GL4101', 'N', 3);
INSERT INTO SAM_tSetlmnt (SetlmntID, SetlmntName, TxnType, GLHeadIdCD, GLHead, GLHeadGrp, VchType, AutoCr, IDHID) VALUES
('BCSH', 'By cash', 'C', 'GL', 'GL1001', 'CASH', 'CR', 'N', NULL),
('BTFR', 'By transfer', 'C', 'GL', 'GL1101', 'TRF', 'TR', 'N', NULL),
('BCHK', 'By cheque', 'C', 'GL', 'GL1201', 'CLG', 'TR', 'N', NULL),
('BDFT', 'By draft', 'C', 'GL', 'GL1301', 'CLG', 'TR', 'N', NULL),
('TCSH', 'To cash', 'D', 'GL', 'GL1001', 'CASH', 'DR', 'N', NULL),
('TTFR', 'To transfer', 'D', 'GL', 'GL1101', 'TRF', 'TR', 'Y', NULL),
('TCHK', 'To cheque', 'D', 'GL', 'GL1301', 'CLG', 'TR', 'N', NULL),
('TDFT', 'To draft', 'D', 'GL', 'GL1301', 'CLG', 'TR', 'N', NULL),
('TREV', 'Interest reversal', 'D', 'GL', 'GL5102', 'JV', 'TR', 'N', NULL),
('TPNL', 'Penalty collection', 'D', 'GL', 'GL4101', 'JV', 'TR', 'N', NULL);
INSERT INTO SAM_tAutoSetlmnt (MnuID, OprtnID, OptnTypeID, PrdID, Purpose, SetlmntID, AOprtnID, TxnProduct, TxnACNo) VALUES
('*', '103', 2, 'FD01', 'Reversal', 'TREV', '110', '', ''), ('*', '104', 2, 'FD01', 'Reversal', 'TREV', '110', '', ''),
('*', '105', 2, 'FD01', 'Reversal', 'TREV', '110', '', ''), ('*', '106', 2, 'RD01', 'Reversal', 'TREV', '110', '', ''),
('*', '106', 8, 'RD01', 'Penalty_Colln', 'TPNL', '111', '', '');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal, Prefix, PadLen) VALUES
('InsGrpID', '', 0, 1, 1, 999999, '', 0), ('FASTXN', '', 0, 1, 1, 99999999, '', 0), ('DEPJV', '', 0, 1, 1, 99999999, 'JV', 6);
INSERT INTO FRW_tListItem (Purpose, SqlText) VALUES
('BSOPR', 'SELECT o.OprtnID AS Value, o.OprtnName AS Text FROM SAM_tOprtnMnu m JOIN SAM_tOprtnMst o ON o.OprtnID = m.OprtnID WHERE m.MnuID = @p_MnuID AND m.BrID IN (@p_BrID, ''*'') AND (@p_OprID = '''' OR o.OprtnID = @p_OprID) ORDER BY o.OprtnID');
INSERT INTO SAM_tRptParam (RptID, ParamOrder, ParameterName, ParamTblName, ParameterField, ParamSection, ParamValue) VALUES
('VCH_Dep', 1, 'GroupID', 'DEP_tInstLdgrHdr', 'InsGrpID', 'D', NULL), ('VCH_Dep', 2, 'AcctID', 'DEP_tInstLdgrHdr', 'AcctID', 'D', NULL),
('VCH_Dep', 3, 'Branch', NULL, 'evBrId', 'H', NULL), ('VCH_Dep', 4, 'Lines', NULL, NULL, 'X', NULL),
('VCH_Dep', 5, 'Title', NULL, NULL, 'V', 'Deposit voucher'),
('DEPDISP', 1, 'GroupID', 'DEP_tInstLdgrHdr', 'InsGrpID', 'D', NULL), ('DEPDISP', 2, 'Branch', NULL, 'evBrId', 'H', NULL),
('DEPDISP', 3, 'Dues', NULL, NULL, 'X', NULL), ('DEPDISP', 4, 'Title', NULL, NULL, 'V', 'Deposit appropriation'),
('CHP_DEP', 1, 'Challan', NULL, NULL, 'X', NULL), ('CHP_DEP', 2, 'Branch', NULL, 'evBrId', 'H', NULL),
('CHP_DEP', 3, 'Title', NULL, NULL, 'V', 'Cash pay-in challan');

-- Deposit renewal (OM_RenewalDetails): menus RNW01 without a checker, RNW02 with one. The new account takes
-- its id from sequence RPrdID of the branch (see account opening); the renewal closes the old account through
-- its product's CLOSURE operation and funds the new one through the renewal product's OPENING operation.
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('V950', 'en-US', '| : the deposit has not matured yet'),
('V951', 'en-US', '| : the deposit is renewed already'),
('V952', 'en-US', '| : no renewal of this deposit');
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('V015', 'en-US', 'The record status could not be read'),
('Err004', 'en-US', 'Draft not saved'),
('Err007', 'en-US', 'Draft could not be removed; nothing was saved'),
('Prc010', 'en-US', 'The record was rejected and waits for the maker');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('RNW01', 'N'), ('RNW02', 'Y');

-- Daily deposit collectors (OM_DDCEnty, OM_ChangeDDCID, OM_DDCTxtFleGen, OM_DDCUpload, OM_DDCPosting): menus DDC, CDD
-- and DDU, 01 without a checker, 02 with one (file generation DDG01 and posting DDP01 have none); collector numbers from
-- sequence DDC (one for all branches); the branch's collectors as list DDC.
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('V023', 'en-US', '| is the collector of another DDC of the branch'),
('V136', 'en-US', 'The folder for collectors'' files (FTPDDCPath) does not exist'),
('V139', 'en-US', 'Download file generated for DDC |'),
('P040', 'en-US', 'Collections posted'),
('V199', 'en-US', 'No approved collections to post for the branch and date'),
('V226', 'en-US', 'Some collections were not posted: their product has no receipt operation'),
('V209', 'en-US', 'The collection file could not be read, or holds no collection'),
('V228', 'en-US', 'The collection file names an account that is not an open account of the collector, or an amount that is not valid'),
('V227', 'en-US', 'The collection file was not taken in; the attempt is logged'),
('V990', 'en-US', 'The collection file could not be transferred: it is not in the branch''s Upload folder, or no transfer folder is set'),
('V991', 'en-US', '| is the collector on the entry already'),
('V992', 'en-US', 'The collections of the file are posted: it cannot be deleted');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('DDC01', 'N'), ('DDC02', 'Y'), ('CDD01', 'N'), ('CDD02', 'Y'), ('DDU01', 'N'), ('DDU02', 'Y');
INSERT INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal, Prefix, PadLen) VALUES ('DDC', '', 0, 1, 1, 999, 'DDC', 3);
INSERT INTO FRW_tListItem (Purpose, SqlText) VALUES
('DDC', 'SELECT d.DDCNo AS Value, c.ApplntLName AS Text FROM DEP_tDDCEntity d JOIN CUS_tCusMst c ON c.CusID = d.CusID WHERE d.BrID = @p_BrID AND d.Approve = ''Y'' AND d.Deleted = ''N'' ORDER BY d.DDCNo');

-- Interest routines (OM_IntRoutine, menu DIR01) and data integrity (OM_DataIntegrity, menu DIC01), both run without a
-- checker. Operations of the batch routines with their options and settlements: 120 interest credited (BINT) or its
-- credit reversed (TINT), 121 DDC collection charge (TDDC), 122 interest payout (to transfer), 123 interest accrual and
-- 124 overdue-interest provision (BACR, reversed by TACR). Lists: products with accounts at the branch, product types.
INSERT INTO FRW_tResource (ResID, LangID, ResText) VALUES
('V970', 'en-US', 'No account has interest to calculate up to this date'),
('V971', 'en-US', 'No interest was credited on this date to reverse'),
('V972', 'en-US', 'No calculated interest is waiting to be credited'),
('V973', 'en-US', 'No interest payout is due'),
('V974', 'en-US', 'No standing instruction is due'),
('V975', 'en-US', 'Accruals proposed earlier must be reversed first'),
('V976', 'en-US', 'No accrual is waiting to be reversed'),
('V977', 'en-US', 'No matured deposit has overdue interest to propose'),
('V978', 'en-US', 'No DDC collection charge is due');
INSERT INTO FRW_tMenuAuth (MnuID, AuthReq) VALUES ('DIR01', 'N'), ('DIC01', 'N');
INSERT INTO SAM_tOprtnMst (OprtnID, OprtnName, OprtnType, PrdID, ShowApprop, RDPnlRate) VALUES
('120', 'Interest credit', 'INTCAPZ', NULL, 'N', 0), ('121', 'DDC collection charge', 'CHARGES', NULL, 'N', 0),
('122', 'Interest payout', 'INTPAYOUT', NULL, 'N', 0), ('123', 'Interest accrual', 'ACCRUAL', NULL, 'N', 0),
('124', 'Overdue interest provision', 'ACCRUAL', NULL, 'N', 0);
INSERT INTO SAM_tOprtnOptn (OprtnID, GLHeadName, OptnTypeID, OptnName, GLHeadID, MainHead, SeqNo) VALUES
('120', 'INT', 3, 'Interest credited', 'GL2105', 'Y', 1), ('121', 'PRIN', 1, 'Principal', 'GL2301', 'Y', 1),
('122', 'INT', 2, 'Interest paid', 'GL2105', 'Y', 1), ('123', 'ACR', 9, 'Interest accrued', 'GL2106', 'Y', 1),
('124', 'ODI', 9, 'Overdue interest', 'GL2107', 'Y', 1);
INSERT INTO SAM_tSetlmnt (SetlmntID, SetlmntName, TxnType, GLHeadIdCD, GLHead, GLHeadGrp, VchType, AutoCr, IDHID) VALUES
('BINT', 'Interest credited', 'C', 'GL', 'GL5101', 'JV', 'TR', 'N', NULL),
('TINT', 'Interest credit reversed', 'D', 'GL', 'GL5101', 'JV', 'TR', 'N', NULL),
('TDDC', 'DDC collection charge', 'D', 'GL', 'GL4201', 'JV', 'TR', 'N', NULL),
('BACR', 'Interest provided', 'C', 'GL', 'GL5101', 'JV', 'TR', 'N', NULL),
('TACR', 'Interest provision reversed', 'D', 'GL', 'GL5101', 'JV', 'TR', 'N', NULL);
INSERT INTO FRW_tListItem (Purpose, SqlText) VALUES
('IRPRD', 'SELECT p.PrdID AS Value, p.PrdDesc AS Text FROM SAM_tProductMst p WHERE p.Approve = ''Y'' AND EXISTS (SELECT 1 FROM DEP_tDepAcctMst a WHERE a.PrdID = p.PrdID AND a.BrID = @p_BrID) ORDER BY p.PrdID'),
('DIPRDTYPE', 'SELECT ''DEP'' AS Value, ''Deposits'' AS Text');

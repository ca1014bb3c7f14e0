-- Sample matured deposits for the renewal examples (load after examples/DepAcctCreation/setup.sql), business date
-- 15-12-2026: FD01 renews within 30 days of maturity from the old maturity date. FD 100951 (100000, matured on
-- 01-12-2026, MatAmt 107000) and FD 100952 (50000, matured on 15-10-2026, past the 30 days) of Asha Rao; FD 100953
-- (not matured) and FD 100954 (matured) of Mohan Rao; FD 100974 (80000 at 7.5%, matured on 05-12-2026), to renew into
-- product FD03 (8%, account ids from 130001; its OPENING operation 121 pays the deposit in to GL2101 as FD01's 101
-- does). Renewals made of them earlier are removed.
UPDATE SAM_tProductMst SET ODIntAllowPerd = 30 WHERE PrdID = 'FD01';
DELETE FROM DEP_tDepAcctMst WHERE BrID = '001' AND OldAcctID IN ('100951', '100952', '100953', '100954', '100974');
DELETE FROM FRW_tUnAuth WHERE MnuID IN ('RNW01', 'RNW02');
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, AcctBrID, AcctCyID, CusID, ApplntLName, AccType, DepDt, DepEffDt, DepAmt,
  PerdMnth, PerdDays, MatDt, MatAmt, Approve, Reject, SendToEdit, PrinBaln, IntBaln, IntPaid) VALUES
('001', 'FD01', '100951', '001', 'INR', 'C001', 'Asha Rao', 'SLF', '2025-12-01', '2025-12-01', 100000, 12, 0, '2026-12-01', 107000, 'Y', 'N', 'N', 100000, 0, 0),
('001', 'FD01', '100952', '001', 'INR', 'C001', 'Asha Rao', 'SLF', '2025-10-15', '2025-10-15', 50000, 12, 0, '2026-10-15', 53500, 'Y', 'N', 'N', 50000, 0, 0),
('001', 'FD01', '100953', '001', 'INR', 'C002', 'Mohan Rao', 'SLF', '2026-06-15', '2026-06-15', 20000, 12, 0, '2027-06-15', 21400, 'Y', 'N', 'N', 20000, 0, 0),
('001', 'FD01', '100954', '001', 'INR', 'C002', 'Mohan Rao', 'SLF', '2025-12-10', '2025-12-10', 30000, 12, 0, '2026-12-10', 32100, 'Y', 'N', 'N', 30000, 0, 0),
('001', 'FD01', '100974', '001', 'INR', 'C002', 'Mohan Rao', 'SLF', '2025-12-05', '2025-12-05', 80000, 12, 0, '2026-12-05', 86000, 'Y', 'N', 'N', 80000, 0, 0);
REPLACE INTO DEP_tPrdIntRateDetl (BrID, PrdID, AcctID, CyID, IRType, ROI, NETROI) VALUES
('001', 'FD01', '100951', 'INR', 'CRDT', 7, 7), ('001', 'FD01', '100952', 'INR', 'CRDT', 7, 7),
('001', 'FD01', '100953', 'INR', 'CRDT', 7, 7), ('001', 'FD01', '100954', 'INR', 'CRDT', 7, 7), ('001', 'FD01', '100974', 'INR', 'CRDT', 7.5, 7.5);
REPLACE INTO SAM_tProductMst (PrdID, PrdDesc, InterPrdId, IsMaturityReq, Approve) VALUES ('FD03', 'Fixed deposit, higher rate', '3', 'Y', 'Y');
REPLACE INTO SAM_tIntParam (IntLvl, LvlID, IntRateType, IntCalcType, IntRepayFreq, Approve) VALUES ('P', 'FD03', 'FIXED', 'SMP', 'ONE', 'Y');
REPLACE INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, DurSlabType, Approve) VALUES ('FD03', 'INR', 'CRDT', '2026-04-01', 'IRFD03', 'Duration', 'Y');
DELETE FROM SAM_tPrdIRDetl WHERE IRID = 'IRFD03';
INSERT INTO SAM_tPrdIRDetl (IRID, DurSlab, ROI) VALUES ('IRFD03', 901, 8.00);
INSERT IGNORE INTO FRW_tSequence (Purpose, BrID, CurrVal, StartVal, IncrBy, MaxVal, PadLen) VALUES ('FD03', '001', 130000, 130001, 1, 139999, 0);
REPLACE INTO SAM_tOprtnMst (OprtnID, OprtnName, OprtnType, PrdID, ShowApprop, RDPnlRate) VALUES ('121', 'FD03 opening deposit', 'OPENING', 'FD03', 'Y', 0);
REPLACE INTO SAM_tOprtnOptn (OprtnID, GLHeadName, OptnTypeID, OptnName, GLHeadID, MainHead, SeqNo) VALUES ('121', 'PRIN', 1, 'Principal', 'GL2101', 'Y', 1);

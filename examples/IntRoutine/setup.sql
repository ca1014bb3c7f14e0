-- Sample accounts for the interest-routine examples (load after examples/DepAcctCreation/setup.sql): FD 100911
-- (100000 from 15-06-2026 at 7%) and FD 100912 (50000 from 15-09-2026 at 7.5%, interest paid out monthly), RD 200911
-- (matured on 15-11-2026), RD 200912 (1000 a month by standing instruction from savings account 5001 of another
-- module), and daily deposit 300911 of collector D01, five collections of 500 in December (posted lines without their
-- day book, so the data-integrity check finds it out of step), whose product charges 25 (50 above 5000) on collections.
REPLACE INTO SAM_tProductMst (PrdID, PrdDesc, InterPrdId, IsDDCReq, Approve) VALUES ('DD01', 'Daily deposit', '3', 'Y', 'Y');
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, AcctBrID, AcctCyID, CusID, ApplntLName, AccType, DepDt, DepEffDt, DepAmt, InstallAmt,
  PerdMnth, PerdDays, MatDt, MatAmt, DDCNo, Approve, Reject, SendToEdit, PrinBaln, IntBaln, IntPaid) VALUES
('001', 'FD01', '100911', '001', 'INR', 'C001', 'Asha Rao', 'SLF', '2026-06-15', '2026-06-15', 100000, NULL, 12, 0, '2027-06-15', 107000, NULL, 'Y', 'N', 'N', 100000, 0, 0),
('001', 'FD01', '100912', '001', 'INR', 'C002', 'Mohan Rao', 'SLF', '2026-09-15', '2026-09-15', 50000, NULL, 12, 0, '2027-09-15', 53750, NULL, 'Y', 'N', 'N', 50000, 0, 0),
('001', 'RD01', '200911', '001', 'INR', 'C001', 'Asha Rao', 'SLF', '2025-11-15', '2025-11-15', 1000, 1000, 12, 0, '2026-11-15', 12455, NULL, 'Y', 'N', 'N', 12000, 0, 0),
('001', 'RD01', '200912', '001', 'INR', 'C002', 'Mohan Rao', 'SLF', '2026-11-15', '2026-11-15', 1000, 1000, 12, 0, '2027-11-15', 12455, NULL, 'Y', 'N', 'N', 1000, 0, 0),
('001', 'DD01', '300911', '001', 'INR', 'C001', 'Asha Rao', 'SLF', '2026-12-01', '2026-12-01', 500, NULL, 12, 0, '2027-12-01', NULL, 'D01', 'Y', 'N', 'N', 2500, 0, 0);
REPLACE INTO DEP_tPrdIntRateDetl (BrID, PrdID, AcctID, CyID, IRType, ROI, NETROI) VALUES
('001', 'FD01', '100911', 'INR', 'CRDT', 7, 7), ('001', 'FD01', '100912', 'INR', 'CRDT', 7.5, 7.5),
('001', 'RD01', '200911', 'INR', 'CRDT', 7, 7), ('001', 'RD01', '200912', 'INR', 'CRDT', 7, 7);
REPLACE INTO SAM_tIntParam (IntLvl, LvlID, IntRateType, IntCalcType, IntRepayFreq, Approve) VALUES ('A', '001|FD01|100912', 'FIXED', 'SMP', 'MLY', 'Y');
DELETE FROM DEP_tSIDetl WHERE BrID = '001' AND AcctID = '200912';
INSERT INTO DEP_tSIDetl (BrID, PrdID, AcctID, OprID, GLHeadName, SetlmntID, Amt, TxnBrID, TxnPrdID, TxnAcctNo, FreqMnths, NextDt, EndDt) VALUES
('001', 'RD01', '200912', '102', 'PRIN', 'BTFR', 1000, '001', 'SB01', '5001', 1, '2026-12-15', '2027-10-15');
REPLACE INTO SAM_tChargeMst (ChrgID, ChargeName) VALUES ('27', 'DDC collection charge');
REPLACE INTO SAM_tSlabInfo (SlabID, SlabType, LowerLimitAmt, UpperLimitAmt, SlabDetail, Approve) VALUES
(911, 'Amount', 0, 5000, 'Up to 5000', 'Y'), (912, 'Amount', 5000.01, 99999999, 'Above 5000', 'Y');
REPLACE INTO SAM_tPrdChrgHdr (PrdID, CyID, ChrgID, PrdChrgID, AmtSlabType, Approve) VALUES ('DD01', 'INR', '27', 'CHDD01', 'Amount', 'Y');
DELETE FROM SAM_tPrdChrgDETL WHERE PrdChrgID = 'CHDD01';
INSERT INTO SAM_tPrdChrgDETL (PrdChrgID, AmtSlab, ChrgAmt) VALUES ('CHDD01', 911, 25), ('CHDD01', 912, 50);
DELETE FROM DEP_tInstLdgr WHERE BrID = '001' AND AcctID = '300911';
INSERT INTO DEP_tInstLdgr (OprBrID, BusnDt, InsGrpID, InsGrpSlNo, GLHeadName, OptnTypeID, TxnAmt, BrID, PrdID, AcctID, CyID, OprID, SetGLHeadID, DDCID, Approve) VALUES
('001', '2026-12-01', 901, 1, 'PRIN', 1, 500, '001', 'DD01', '300911', 'INR', '102', 'BCSH', 'D01', 'Y'),
('001', '2026-12-02', 901, 1, 'PRIN', 1, 500, '001', 'DD01', '300911', 'INR', '102', 'BCSH', 'D01', 'Y'),
('001', '2026-12-03', 901, 1, 'PRIN', 1, 500, '001', 'DD01', '300911', 'INR', '102', 'BCSH', 'D01', 'Y'),
('001', '2026-12-07', 901, 1, 'PRIN', 1, 500, '001', 'DD01', '300911', 'INR', '102', 'BCSH', 'D01', 'Y'),
('001', '2026-12-08', 901, 1, 'PRIN', 1, 500, '001', 'DD01', '300911', 'INR', '102', 'BCSH', 'D01', 'Y');

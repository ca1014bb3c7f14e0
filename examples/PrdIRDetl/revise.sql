-- Two approved FD01 accounts opened at 7% (100000 and 50000 for 12 months, dated 05-12-2026 and 10-12-2026)
-- whose rates a change of FD01's table with IsRevActLvl Y works out again. Load it after
-- examples/DepAcctCreation/setup.sql: mariadb omdeposits < examples/PrdIRDetl/revise.sql
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, AcctCyID, CusID, ApplntLName, DepDt, DepEffDt, DepAmt, PerdMnth, PerdDays, MatDt, MatAmt, Approve) VALUES
('001', 'FD01', '900101', 'INR', 'C001', 'Asha Rao', '2026-12-05', '2026-12-05', 100000, 12, 0, '2027-12-05', 107000, 'Y'),
('001', 'FD01', '900102', 'INR', 'C002', 'Mohan Rao', '2026-12-10', '2026-12-10', 50000, 12, 0, '2027-12-10', 53500, 'Y');
REPLACE INTO DEP_tPrdIntRateDetl (BrID, PrdID, AcctID, CyID, IRType, EffDate, PerdMnth, PerdDays, DepAmt, ROI, SPLROI, IntDevPerc, GROSSROI, NETROI) VALUES
('001', 'FD01', '900101', 'INR', 'CRDT', '2026-12-05', 12, 0, 100000, 7, 0, 0, 7, 7), ('001', 'FD01', '900102', 'INR', 'CRDT', '2026-12-10', 12, 0, 50000, 7, 0, 0, 7, 7);

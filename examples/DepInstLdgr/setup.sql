-- Sample accounts for the instalment ledger examples (load after examples/DepAcctCreation/setup.sql):
-- RD 200901 (1000 a month from 15-08-2026, two paid: three due on 15-12-2026, penalty 60),
-- FD 100901 (100000 from 15-06-2026, interest 4000 paid out ahead: premature closure reverses the excess),
-- FD 100902 (50000, matured on 15-12-2026: closure pays 53500), and FD 100903, being opened on menu
-- FDA02 and waiting for its checker, whose opening deposit menu DM130 posts.
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, AcctBrID, AcctCyID, CusID, ApplntLName, AccType, DepDt, DepEffDt, DepAmt, InstallAmt,
  PerdMnth, PerdDays, MatDt, MatAmt, Approve, Reject, SendToEdit, PrinBaln, IntBaln, IntPaid) VALUES
('001', 'RD01', '200901', '001', 'INR', 'C001', 'Asha Rao', 'SLF', '2026-08-15', '2026-08-15', 1000, 1000, 12, 0, '2027-08-15', 12455, 'Y', 'N', 'N', 2000, 0, 0),
('001', 'FD01', '100901', '001', 'INR', 'C001', 'Asha Rao', 'SLF', '2026-06-15', '2026-06-15', 100000, NULL, 12, 0, '2027-06-15', 107000, 'Y', 'N', 'N', 100000, 0, 4000),
('001', 'FD01', '100902', '001', 'INR', 'C002', 'Mohan Rao', 'SLF', '2025-12-15', '2025-12-15', 50000, NULL, 12, 0, '2026-12-15', 53500, 'Y', 'N', 'N', 50000, 0, 0),
('001', 'FD01', '100903', '001', 'INR', 'C002', 'Mohan Rao', 'SLF', '2026-12-15', '2026-12-15', 25000, NULL, 12, 0, '2027-12-15', 26750, 'N', 'N', 'Y', 0, 0, 0);
REPLACE INTO DEP_tPrdIntRateDetl (BrID, PrdID, AcctID, CyID, IRType, ROI, NETROI) VALUES
('001', 'RD01', '200901', 'INR', 'CRDT', 7, 7), ('001', 'FD01', '100901', 'INR', 'CRDT', 7, 7), ('001', 'FD01', '100902', 'INR', 'CRDT', 7, 7);
DELETE FROM FRW_tUnAuth WHERE MnuID = 'FDA02' AND ScrMVal = '001|FD01|100903';
INSERT INTO FRW_tUnAuth (MnuID, ScrMVal, BrID, DispVal, ScrXML, Status, CrtdBy, CrtdDt) VALUES ('FDA02', '001|FD01|100903', '001', 'Mohan Rao',
  '<DETAIL><DEP_tDepAcctMst><BrID>001</BrID><PrdID>FD01</PrdID><AcctID>100903</AcctID></DEP_tDepAcctMst><TBLCONTROL><MnuID /><ScrMVal /><NominDtls_GrdXml /></TBLCONTROL></DETAIL>',
  'P', 'MAKER', '15-12-2026 09:00:00');
-- RD 200901's ledger lines go too: its penalty counts the instalments posted to it.
DELETE FROM DEP_tInstLdgr WHERE BrID = '001' AND PrdID = 'RD01' AND AcctID = '200901';

-- Rows the account status, rate change and lien examples need, after examples/DepAcctCreation/setup.sql:
-- the approved FD account 001/FD01/900001 of Asha Rao (100000 for 12 months, opened at 7% before she
-- became a senior citizen, special rate SNR), its interest parameters and rate, account 900002 of
-- Mohan Rao (50000), and a loan of the loans module (product 735, account L0001, 80000) that a
-- lien secures.
-- Load it after db/setup.sh: mariadb omdeposits < examples/DepAcctCreation/setup.sql; mariadb omdeposits < examples/AccountChanges.sql
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, AcctBrID, AcctCyID, CusID, ApplntLName, AccType, DepDt, DepEffDt, DepAmt, PerdMnth, PerdDays,
  MatDt, MatAmt, PrdSplRateID, Approve, Reject, SendToEdit, CrtdBy, CrtdDt, LstApprvdBy, LstApprvdDt) VALUES
('001', 'FD01', '900001', '001', 'INR', 'C001', 'Asha Rao', 'SLF', '2026-12-15', '2026-12-15', 100000, 12, 0, '2027-12-15', 107000, 'SNR',
  'Y', 'N', 'N', 'MAKER', '2026-12-15 10:00:00', 'Auto', '2026-12-15 10:00:00'),
('001', 'FD01', '900002', '001', 'INR', 'C002', 'Mohan Rao', 'SLF', '2026-12-15', '2026-12-15', 50000, 12, 0, '2027-12-15', 53500, NULL,
  'Y', 'N', 'N', 'MAKER', '2026-12-15 10:00:00', 'Auto', '2026-12-15 10:00:00');
REPLACE INTO SAM_tIntParam (IntLvl, LvlID, IntRateType, IntCalcType, IntRepayFreq, Approve) VALUES ('A', '001|FD01|900001', 'FIXED', 'SMP', 'ONE', 'Y');
REPLACE INTO DEP_tPrdIntRateDetl (BrID, PrdID, AcctID, CyID, IRType, EffDate, IntRateType, PerdMnth, PerdDays, DepAmt, ROI, SPLROI, IntDevPerc, GROSSROI, NETROI) VALUES
('001', 'FD01', '900001', 'INR', 'CRDT', '2026-12-15', 'FIXED', 12, 0, 100000, 7, 0, 0, 7, 7);
DELETE FROM SAM_tLienRefDet WHERE AcctID IN ('900001', '900002');
REPLACE INTO SAM_tProductMst (PrdID, PrdDesc, Approve) VALUES ('735', 'Loan against deposit', 'Y');
REPLACE INTO LON_tInstEnt (BrID, PrdID, AcctID, CusID, LnAmt, ExpiryDt) VALUES ('001', '735', 'L0001', 'C001', 80000, '2027-06-30');

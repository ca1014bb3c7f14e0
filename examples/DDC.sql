-- Sample rows for the collector examples (OM_DDCEnty, OM_ChangeDDCID, OM_DDCTxtFleGen, OM_DDCUpload,
-- OM_DDCPosting), from modules and screens outside them: branch 001, customers C021 to C026 (C024 with
-- an address), product RD01 taking collectors, the approved collectors DDC901 (C021) and DDC902 (C023),
-- the open RD accounts 001/RD01/200951 and 200952 of C022 that name DDC901, and a posted instalment of
-- 200951 on 15-12-2026 (group 901) taken by DDC901.
-- Load it after db/setup.sh: mariadb omdeposits < examples/DDC.sql
INSERT IGNORE INTO SAM_tBranchMst (BrID, BrName, CyID) VALUES ('001', 'Main Branch', 'INR');
REPLACE INTO CUS_tCusMst (CusID, BrID, ApplntLName, CusType, Status) VALUES
('C021', '001', 'Ravi Kumar', 'IND', 'A'), ('C022', '001', 'Sunita Patil', 'IND', 'A'),
('C023', '001', 'Anil Desai', 'IND', 'A'), ('C024', '001', 'Kavita Joshi', 'IND', 'A'),
('C025', '001', 'Nitin Shah', 'IND', 'A'), ('C026', '001', 'Lata Menon', 'IND', 'A');
REPLACE INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddType, Address1, City, PinCode, Approve) VALUES ('Cus', 'C024', 1, 'PER', '7 Station Road', 'Pune', '411004', 'Y');
INSERT INTO SAM_tProductMst (PrdID, PrdDesc, IsDDCReq, Approve) VALUES ('RD01', 'Recurring deposit', 'Y', 'Y') ON DUPLICATE KEY UPDATE IsDDCReq = 'Y';
REPLACE INTO DEP_tDDCEntity (BrID, DDCNo, CusID, Deleted, Approve, Reject, SendToEdit, CrtdBy, CrtdDt) VALUES
('001', 'DDC901', 'C021', 'N', 'Y', 'N', 'N', 'MAKER', '2026-12-01'), ('001', 'DDC902', 'C023', 'N', 'Y', 'N', 'N', 'MAKER', '2026-12-01');
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, AcctBrID, AcctCyID, CusID, ApplntLName, AccType, DepDt, DepEffDt, DepAmt, InstallAmt,
  PerdMnth, PerdDays, DDCNo, Approve, Reject, SendToEdit, PrinBaln) VALUES
('001', 'RD01', '200951', '001', 'INR', 'C022', 'Sunita Patil', 'SLF', '2026-12-01', '2026-12-01', 500, 500, 12, 0, 'DDC901', 'Y', 'N', 'N', 500),
('001', 'RD01', '200952', '001', 'INR', 'C022', 'Sunita Patil', 'SLF', '2026-12-01', '2026-12-01', 300, 300, 12, 0, 'DDC901', 'Y', 'N', 'N', 0);
REPLACE INTO DEP_tInstLdgrHdr (OprBrID, BusnDt, InsGrpID, BrID, PrdID, AcctID, OprID, CyID, DDCID, Approve, Reject, SendToEdit, CrtdBy, CrtdDt) VALUES
('001', '2026-12-15', 901, '001', 'RD01', '200951', '102', 'INR', 'DDC901', 'Y', 'N', 'N', 'MAKER', '2026-12-15');
DELETE FROM FRW_tUnAuth WHERE MnuID = 'CDD02' AND ScrMVal = '001|RD01|200951';

-- Sample rows for the joint-holder and authorised-person examples (OM_JointDetails,
-- OM_AuthoriseDetails), from modules and screens outside them: branch 001, product FD01, the
-- account holder C001, the customers C011 and C012 (joint holders, with their addresses) and the
-- approved joint (JNTLY) deposit accounts 001/FD01/900001 to 900003 of C001.
-- Load it after db/setup.sh: mariadb omdeposits < examples/AcctParties.sql
INSERT IGNORE INTO SAM_tBranchMst (BrID, BrName, CyID) VALUES ('001', 'Main Branch', 'INR');
INSERT IGNORE INTO SAM_tProductMst (PrdID, PrdDesc, Approve) VALUES ('FD01', 'Fixed deposit', 'Y');
INSERT IGNORE INTO CUS_tCusMst (CusID, BrID, ApplntLName) VALUES ('C001', '001', 'Asha Rao');
REPLACE INTO CUS_tCusMst (CusID, BrID, ApplntLName) VALUES ('C011', '001', 'Meera Rao'), ('C012', '001', 'Vikram Rao');
REPLACE INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddType, Address1, City, PinCode, Approve) VALUES
('Cus', 'C011', 1, 'PER', '4 Hill Road', 'Pune', '411002', 'Y'), ('Cus', 'C012', 1, 'PER', '9 Lake View', 'Pune', '411003', 'Y');
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, AcctBrID, CusID, ApplntLName, AccType, DepAmt, Approve) VALUES
('001', 'FD01', '900001', '001', 'C001', 'Asha Rao', 'JNTLY', 50000, 'Y'), ('001', 'FD01', '900002', '001', 'C001', 'Asha Rao', 'JNTLY', 50000, 'Y'),
('001', 'FD01', '900003', '001', 'C001', 'Asha Rao', 'JNTLY', 50000, 'Y');

-- Sample rows for the certificate examples (OM_CertCancel, OM_DupCertissue, OM_PREmeturetitycalcualtion):
-- FD account 100001 of branch 001 and the certificate receipts 1 to 5 issued for it, as account opening
-- (OM_DepAcctCreation) saves the account and its print writes the receipt register.
-- Load it after db/setup.sh: mariadb omdeposits < examples/Certificates.sql
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, CusID, ApplntLName, DepDt, DepAmt, PerdMnth, MatDt, Approve) VALUES
('001', 'FD01', '100001', 'C001', 'Asha Rao', '2026-12-15', 100000, 12, '2027-12-15', 'Y');
REPLACE INTO DEP_tRcptRegister (BrID, DocType, RcptNo, PrdID, AcctID, IssuedBy, IssuedDt, OrgPrinted) VALUES
('001', 'certificate', 1, 'FD01', '100001', 'MAKER', '2026-12-15', 'Y'), ('001', 'certificate', 2, 'FD01', '100001', 'MAKER', '2026-12-15', 'Y'),
('001', 'certificate', 3, 'FD01', '100001', 'MAKER', '2026-12-15', 'Y'), ('001', 'certificate', 4, 'FD01', '100001', 'MAKER', '2026-12-15', 'Y'),
('001', 'certificate', 5, 'FD01', '100001', 'MAKER', '2026-12-15', 'Y');
REPLACE INTO DEP_tRcptCounter (BrID, DocType, LastNo) VALUES ('001', 'certificate', 5);

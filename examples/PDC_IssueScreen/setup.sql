-- Rows from outside this screen that its examples need: a recurring-deposit product that takes
-- post-dated cheques, an open account on it (account opening) and a MICR code (loans module).
REPLACE INTO SAM_tProductMst (PrdID, PrdDesc, PDCAllowed, Approve) VALUES ('RDPDC', 'Recurring deposit', 'Y', 'Y');
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, Approve) VALUES ('001', 'RDPDC', '1001', 'Y');
REPLACE INTO SAM_tMICRMst (MICRNO, DraweeBankName, BranchName) VALUES ('400002001', 'State Bank', 'Fort, Mumbai');

-- Sample rows for the account opening examples, from modules and screens outside this one:
-- branch 001, customers C001 (Asha Rao, with an address), C002 and C003 (a company, which product
-- RD01 refuses), and the approved products FD01 and RD01 with their interest parameters.
-- Load it after db/setup.sh: mariadb omdeposits < examples/DepAcctCreation/setup.sql
REPLACE INTO SAM_tBranchMst (BrID, BrName, CyID) VALUES ('001', 'Main Branch', 'INR');
REPLACE INTO CUS_tCusMst (CusID, BrID, ApplntLName, DOB, PANNo, CusType, Status) VALUES
('C001', '001', 'Asha Rao', '1980-04-02', 'ABCPR1234K', 'IND', 'A'),
('C002', '001', 'Mohan Rao', '1955-01-10', 'ABCPR9876L', 'IND', 'A'),
('C003', '001', 'Rao Traders', NULL, 'AAFCR1111Q', 'CORP', 'A');
REPLACE INTO SAM_tAddDetl (PURPOSE, ID, SUBID, AddType, Address1, City, PinCode, Phone, Approve) VALUES
('Cus', 'C001', 1, 'PER', '12 MG Road', 'Pune', '411001', '2020', 'Y');
REPLACE INTO SAM_tProductMst (PrdID, PrdDesc, InterPrdId, IsMaturityReq, IsIntDevAllowed, PerdAllowOverride, LnPeriodMns, LnPeriodDays, CusType, Approve) VALUES
('FD01', 'Fixed deposit', '1', 'Y', 'Y', 'Y', 12, 0, NULL, 'Y'),
('RD01', 'Recurring deposit', '2', 'Y', 'N', 'N', 12, 0, 'IND', 'Y');
REPLACE INTO SAM_tIntParam (IntLvl, LvlID, IntRateType, IntCalcType, IntRepayFreq, Approve) VALUES
('P', 'FD01', 'FIXED', 'SMP', 'ONE', 'Y'), ('P', 'RD01', 'FIXED', 'CMP', 'ONE', 'Y');

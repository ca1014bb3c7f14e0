-- Sample rows for the account opening examples, from modules and screens outside this one:
-- branch 001, customers C001 (Asha Rao, with an address), C002 and C003 (a company, which product
-- RD01 refuses), and the approved products FD01 and RD01 with their interest parameters, credit
-- rates (7% up to 5 years, slab 901), FD01's special rate SNR (+0.5) and charge STAMP.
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
REPLACE INTO SAM_tSlabInfo (SlabID, SlabType, LowerLmtYrs, LowerLmtMns, LowerLmtDays, UpperLmtYrs, UpperLmtMns, UpperLmtDays, SlabDetail, Approve) VALUES
(901, 'Duration', 0, 0, 1, 5, 0, 0, 'Up to 5 years', 'Y');
REPLACE INTO SAM_tPrdIRHdr (PrdID, CyID, IRType, EffDate, IRID, DurSlabType, Approve) VALUES
('FD01', 'INR', 'CRDT', '2026-04-01', 'IRFD01', 'Duration', 'Y'), ('RD01', 'INR', 'CRDT', '2026-04-01', 'IRRD01', 'Duration', 'Y');
DELETE FROM SAM_tPrdIRDetl WHERE IRID IN ('IRFD01', 'IRRD01');
INSERT INTO SAM_tPrdIRDetl (IRID, DurSlab, ROI) VALUES ('IRFD01', 901, 7.00), ('IRRD01', 901, 7.00);
REPLACE INTO SAM_tPrdSPLRates (PrdID, SplRateID, EffDate, SplRate, Approve) VALUES ('FD01', 'SNR', '2026-04-01', 0.50, 'Y');
REPLACE INTO SAM_tPrdChrgHdr (PrdID, CyID, ChrgID, PrdChrgID, Approve) VALUES ('FD01', 'INR', 'STAMP', 'CHFD01', 'Y');

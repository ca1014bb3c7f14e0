-- Rows the rate, charge and special-rate examples need: a product (the product screen's), slabs
-- 101-103 (the slab screen's), and rows of masters outside this project.
INSERT INTO SAM_tProductMst (PrdID, PrdDesc) VALUES ('FD01', 'Fixed deposit');
INSERT INTO SAM_tSlabInfo (SlabID, SlabType, LowerLmtYrs, LowerLmtMns, LowerLmtDays, UpperLmtYrs, UpperLmtMns, UpperLmtDays, LowerLimitAmt, UpperLimitAmt, SlabDetail, Approve) VALUES
(101, 'Duration', 0, 0, 0, 1, 0, 0, NULL, NULL, '0-1 Years', 'Y'),
(102, 'Duration', 1, 0, 0, 5, 0, 0, NULL, NULL, '1 Years-5 Years', 'Y'),
(103, 'Amount', NULL, NULL, NULL, NULL, NULL, NULL, 0, 100000, '0-100000', 'Y');
INSERT INTO SAM_tChargeMst (ChrgID, ChargeName) VALUES ('CH01', 'Ledger folio'), ('CH02', 'Duplicate receipt'), ('CH03', 'Premature closure'), ('CH04', 'Stop payment');
INSERT INTO SAM_tSplRateMst (SplRateID, SplRateName) VALUES ('SENIOR', 'Senior citizen'), ('STAFF', 'Staff');
INSERT INTO Ref_tFRWClaim (RefID, BorrwID, ClaimNo, RefDesc) VALUES ('REF01', 'B01', 'C01', 'Refinance 2026');

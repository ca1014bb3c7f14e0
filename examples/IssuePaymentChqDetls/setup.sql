-- Rows from outside these screens that their examples need: a savings product with a cheque-leaf
-- amount and an open account on it (account opening). Used by OM_StopPaymentChqDetls as well.
REPLACE INTO SAM_tProductMst (PrdID, PrdDesc, ChqLeafAmt, Approve) VALUES ('SBCHQ', 'Savings bank', 2.50, 'Y');
REPLACE INTO DEP_tDepAcctMst (BrID, PrdID, AcctID, Approve) VALUES ('001', 'SBCHQ', '2001', 'Y');

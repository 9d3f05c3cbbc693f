-- Sample data to try the site with (see README for the logins).
INSERT INTO OCRD (CardCode, CardName) VALUES ('CL0001', 'Green Valley Store'), ('S001', 'Sam Seller'), ('D001', 'Dan Driver'),
    ('S002', 'Sara Seller'), ('D002', 'Dora Driver')
INSERT INTO Inst_User_tab (UID, Password, CompanyId, BranchID) VALUES ('store1', 'pass1', 'CL0001', 'North Station'),
    ('dispatch1', 'pass1', NULL, NULL), ('mgrone', 'pass1', NULL, NULL)
INSERT INTO OITM (ItemCode, ItemName, SalUnitMsr) VALUES ('IT001', 'White Bread', 'Pack'), ('IT002', 'Brown Bread', 'Pack'),
    ('IT003', 'Milk Bun', 'Box')
INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('IT001', 1, 2.50), ('IT002', 1, 3.00), ('IT003', 1, 12.75)
INSERT INTO OSCN (CardCode, ItemCode, Substitute) VALUES ('CL0001', 'IT001', '2'), ('CL0001', 'IT002', '1'), ('CL0001', 'IT003', '3')
INSERT INTO [@SECTOR] (Code, Name, U_Unit) VALUES ('SEC01', 'Downtown', 'Unit A'), ('SEC02', 'Harbour', 'Unit A')
INSERT INTO [@DEMANMASTER] (U_Docnum, U_ParentDocNum, U_SectorCode, U_SMCode, U_DrvCode, U_DemandDate, U_Status, U_Unit,
    U_Cash, U_Cheque, U_DsrPrnted) VALUES
    ('DM001', 'PD001', 'SEC01', 'S001', 'D001', CAST(GETDATE() AS date), 'Open', 'Unit A', 0, 0, 0),
    ('DM002', 'PD002', 'SEC02', 'S002', 'D002', CAST(GETDATE() AS date), 'Open', 'Unit A', 0, 0, 0),
    ('DM003', 'PD003', 'SEC01', 'S002', 'D002', DATEADD(day, -2, CAST(GETDATE() AS date)), 'Open', 'Unit A', 0, 0, 0)

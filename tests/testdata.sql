-- The tests' data: each test logs in as a user of its own.
INSERT INTO OCRD (CardCode, CardName) VALUES ('CL0001', 'Test Customer'), ('S001', 'Sam Seller'), ('D001', 'Dan Driver'),
    ('S002', 'Sara Seller'), ('D002', 'Dora Driver'),
    ('CL0002', '')
INSERT INTO Inst_User_tab (UID, Password, CompanyId, BranchID) VALUES ('tuser', 'tpass', 'CL0001', 'Main Station'),
    ('saver', 'pass', 'CL0001', 'Main Station'), ('updater', 'pass', 'CL0001', 'Main Station'), ('finder', 'pass', 'CL0001', 'Main Station'),
    ('pender', 'pass', 'CL0001', 'Main Station'), ('empty', 'pass', 'CL0001', 'Main Station'), ('viewer', 'pass', 'CL0001', 'Side Station'),
    ('clerk', 'pass', NULL, NULL), ('mgrone', 'pass', NULL, NULL),
    ('nameless', 'pass', 'CL0002', 'Blank Station')
INSERT INTO OITM (ItemCode, ItemName, SalUnitMsr) VALUES ('IT1', 'Plain Loaf', 'Pack'), ('IT2', 'Rye Loaf', 'Pack'), ('IT3', 'Cream Bun', 'Box')
INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('IT1', 1, 2.50), ('IT2', 1, 3.00), ('IT3', 1, 12.75), ('IT3', 2, 99)
INSERT INTO OSCN (CardCode, ItemCode, Substitute) VALUES ('CL0001', 'IT1', '2'), ('CL0001', 'IT2', '1'), ('CL0001', 'IT3', '10'), ('CL0002', 'IT1', '1')
-- Orders of today: 1 (updater) and 2 (finder, downloaded) made in the morning; 3 (pender) and 4 (empty, no lines) after 12:01.
INSERT INTO Inst_Order_Master (ODate, DeliveryDate, CardCode, CardName, Station, Downloaded, UserId, CreateDate, UpdateDate) VALUES
    (CAST(GETDATE() AS date), DATEADD(day, 1, CAST(GETDATE() AS date)), 'CL0001', 'Test Customer', 'Main Station', 0, 'updater',
     DATEADD(hour, 9, CAST(GETDATE() AS date)), DATEADD(hour, 9, CAST(GETDATE() AS date))),
    (CAST(GETDATE() AS date), DATEADD(day, 1, CAST(GETDATE() AS date)), 'CL0001', 'Test Customer', 'Main Station', 1, 'finder',
     DATEADD(hour, 9, CAST(GETDATE() AS date)), DATEADD(hour, 9, CAST(GETDATE() AS date))),
    (CAST(GETDATE() AS date), DATEADD(day, 1, CAST(GETDATE() AS date)), 'CL0001', 'Test Customer', 'Main Station', 0, 'pender',
     DATEADD(hour, 13, CAST(GETDATE() AS date)), DATEADD(hour, 13, CAST(GETDATE() AS date))),
    (CAST(GETDATE() AS date), DATEADD(day, 1, CAST(GETDATE() AS date)), 'CL0001', 'Test Customer', 'Main Station', 0, 'empty',
     DATEADD(hour, 13, CAST(GETDATE() AS date)), DATEADD(hour, 13, CAST(GETDATE() AS date)))
INSERT INTO Inst_Order_Detail (OrderNo, ItemCode, ItemName, UoM, Rate, Quantity, CardCode) VALUES
    (1, 'IT1', 'PLAIN LOAF', 'Pack', 2.50, 1, 'CL0001'), (1, 'IT2', 'RYE LOAF', 'Pack', 3.00, 2, 'CL0001'),
    (2, 'IT3', 'CREAM BUN', 'Box', 12.75, 5, 'CL0001'), (3, 'IT1', 'PLAIN LOAF', 'Pack', 2.50, 6, 'CL0001')
INSERT INTO [@SECTOR] (Code, Name, U_Unit) VALUES ('SEC1', 'Downtown', 'Unit A'), ('SEC2', 'Harbour', 'Unit A'), ('SEC9', 'Hills', 'Unit B')
INSERT INTO [@DEMANMASTER] (U_Docnum, U_ParentDocNum, U_SectorCode, U_SMCode, U_DrvCode, U_DemandDate, U_Status, U_Unit,
    U_Cash, U_Cheque, U_DsrPrnted) VALUES
    ('DM1', 'PD1', 'SEC1', 'S001', 'D001', CAST(GETDATE() AS date), 'Open', 'Unit A', 0, 0, 0),
    ('DM2', 'PD2', 'SEC1', 'S002', 'D002', CAST(GETDATE() AS date), 'Open', 'Unit A', 0, 0, 0),
    ('DM3', 'PD3', 'SEC2', 'S002', 'D002', CAST(GETDATE() AS date), 'Open', 'Unit A', 0, 0, 0),
    ('PD4', 'PD4', 'SEC9', 'S001', 'D001', CAST(GETDATE() AS date), 'Open', 'Unit B', 0, 0, 1),
    ('DM5', 'PD5', 'SEC2', 'S001', 'D002', DATEADD(day, -2, CAST(GETDATE() AS date)), 'Open', 'Unit A', 0, 0, 0),
    ('DM6', 'PD6', 'SEC1', 'S001', 'D001', DATEADD(day, -1, CAST(GETDATE() AS date)), 'Open', 'Unit A', 0, 0, 0)

-- The portal's database (SQL Server): tables, the customer view and the order procedures.
CREATE TABLE OCRD (CardCode nvarchar(15) NOT NULL PRIMARY KEY, CardName nvarchar(100) NOT NULL)
CREATE TABLE Inst_User_tab (UID nvarchar(50) NOT NULL PRIMARY KEY, Password nvarchar(50) NOT NULL, CompanyId nvarchar(15), BranchID nvarchar(50))
CREATE TABLE OITM (ItemCode nvarchar(20) NOT NULL PRIMARY KEY, ItemName nvarchar(100) NOT NULL, SalUnitMsr nvarchar(20))
CREATE TABLE ITM1 (ItemCode nvarchar(20) NOT NULL, PriceList int NOT NULL, Price decimal(19, 2), PRIMARY KEY (ItemCode, PriceList))
CREATE TABLE OSCN (CardCode nvarchar(15) NOT NULL, ItemCode nvarchar(20) NOT NULL, Substitute nvarchar(20), PRIMARY KEY (CardCode, ItemCode))
CREATE TABLE Inst_Order_Master (OrderNo int IDENTITY(1, 1) NOT NULL PRIMARY KEY, ODate datetime, DeliveryDate datetime,
    CardCode nvarchar(15), CardName nvarchar(100), Station nvarchar(50), Downloaded int NOT NULL DEFAULT 0, UserId nvarchar(50),
    CreateDate datetime, UpdateDate datetime)
CREATE TABLE Inst_Order_Detail (OrderNo int NOT NULL, ItemCode nvarchar(20) NOT NULL, ItemName nvarchar(100), UoM nvarchar(20),
    Rate decimal(19, 2), Quantity int, CardCode nvarchar(15), CreateDate datetime, UpdateDate datetime, PRIMARY KEY (OrderNo, ItemCode))
CREATE TABLE [@SECTOR] (Code nvarchar(30) NOT NULL PRIMARY KEY, Name nvarchar(100) NOT NULL, U_Unit nvarchar(30))
CREATE TABLE [@DEMANMASTER] (U_Docnum nvarchar(30) NOT NULL PRIMARY KEY, U_ParentDocNum nvarchar(30), U_SectorCode nvarchar(30),
    U_SMCode nvarchar(15), U_DrvCode nvarchar(15), U_DemandDate datetime, U_Status nvarchar(10), U_Unit nvarchar(30),
    U_Cash decimal(19, 2), U_Cheque decimal(19, 2), U_DsrPrnted int)
GO
-- Customers ('CL' + 4 digits) by the 4 digits of their code.
CREATE VIEW Vw_GetInst AS SELECT CardName AS cardname, RIGHT(CardCode, 4) AS cardcode FROM OCRD WHERE CardCode LIKE 'CL%'
GO
CREATE PROCEDURE SP_Inst_Master_Trans @TrandsType char(1), @OrderNo int, @ODate datetime, @DeliveryDate datetime,
    @CardCode nvarchar(15), @CardName nvarchar(100), @Station nvarchar(50), @Downloaded int, @UserId nvarchar(50),
    @CreateDate datetime, @UpdateDate datetime
AS
BEGIN
    IF @TrandsType = 'I'
    BEGIN
        INSERT INTO Inst_Order_Master (ODate, DeliveryDate, CardCode, CardName, Station, Downloaded, UserId, CreateDate, UpdateDate)
        VALUES (@ODate, @DeliveryDate, @CardCode, @CardName, @Station, @Downloaded, @UserId, @CreateDate, @UpdateDate)
        SELECT CAST(SCOPE_IDENTITY() AS int) AS OrderNo
    END
    ELSE IF @TrandsType = 'U'
        UPDATE Inst_Order_Master SET ODate = @ODate, DeliveryDate = @DeliveryDate, CardCode = @CardCode, CardName = @CardName,
            Station = @Station, Downloaded = @Downloaded, UserId = @UserId, UpdateDate = @UpdateDate
        WHERE OrderNo = @OrderNo
    ELSE IF @TrandsType = 'D'
        DELETE FROM Inst_Order_Master WHERE OrderNo = @OrderNo
END
GO
CREATE PROCEDURE SP_Inst_Detail_Trans @TrandsType char(1), @OrderNo int, @ItemCode nvarchar(20), @ItemName nvarchar(100),
    @Quantity int, @Rate decimal(19, 2), @CreateDate datetime, @UpdateDate datetime
AS
BEGIN
    IF @TrandsType = 'I'
        INSERT INTO Inst_Order_Detail (OrderNo, ItemCode, ItemName, UoM, Rate, Quantity, CardCode, CreateDate, UpdateDate)
        VALUES (@OrderNo, @ItemCode, @ItemName, (SELECT SalUnitMsr FROM OITM WHERE ItemCode = @ItemCode), @Rate, @Quantity,
            (SELECT CardCode FROM Inst_Order_Master WHERE OrderNo = @OrderNo), @CreateDate, @UpdateDate)
    ELSE IF @TrandsType = 'U'
        UPDATE Inst_Order_Detail SET Quantity = @Quantity, Rate = @Rate, UpdateDate = @UpdateDate
        WHERE OrderNo = @OrderNo AND ItemCode = @ItemCode
    ELSE IF @TrandsType = 'D'
        DELETE FROM Inst_Order_Detail WHERE OrderNo = @OrderNo AND ItemCode = @ItemCode
END
GO

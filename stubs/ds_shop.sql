-- The shop's database for the SQL Server stand-in: the Products table that the program downloads.
CREATE TABLE Products (
    ProductID int PRIMARY KEY,
    UserCode nvarchar(50) NOT NULL,
    BarCode nvarchar(50),
    ProductName nvarchar(255) NOT NULL,
    ProductName2 nvarchar(255),
    PricePurchase decimal(18, 2),
    UnitPrice money,
    UnitPrice2 decimal(18, 2),
    ProductName3 nvarchar(255),
    MarketingNO int,
    Tax real,
    QuantityPerUnit int,
    QuantityPerUnit2nd int,
    UnitsInStock float,
    Picture nvarchar(255),
    CategoryID int,
    timestamp nvarchar(50),
    Discount int,
    SupplierID int
);
INSERT INTO Products VALUES (1, 'A001', '6901234567890', '可口可乐 330ml', 'Coca-Cola 330ml', 1.20, 2.5, 2.30, 'Coca-Cola', 0, 0.21, 24, 6, 120.5, 'a001.jpg', 1, 'v1', 0, 3);
INSERT INTO Products VALUES (2, 'A002', '6909876543210', '矿泉水 550ml', 'Water 550ml', 0.45, 1.0, 0.95, 'Water', 1, 0.1, 12, 1, 80, 'a002.jpg', 1, 'v1', 5, 3);
INSERT INTO Products VALUES (3, 'B100', NULL, 'O''Brien 饼干', NULL, NULL, 3.75, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);

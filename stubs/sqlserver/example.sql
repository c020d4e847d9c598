-- Example databases for the README: Sales and Stock with a few rows. The script ends in Sales,
-- so src/Schema.sql given as the next --init makes the program's tables there.
IF DB_ID(N'Stock') IS NULL CREATE DATABASE [Stock]
GO
IF DB_ID(N'Sales') IS NULL CREATE DATABASE [Sales]
GO
USE Stock
GO
IF OBJECT_ID(N'Items') IS NULL BEGIN
CREATE TABLE Items (ItemId INT PRIMARY KEY, Name NVARCHAR(50), Quantity INT)
INSERT INTO Items VALUES (1, N'Paper', 500), (2, N'Toner', 12), (3, N'Staples', 40)
END
GO
USE Sales
GO
IF OBJECT_ID(N'Orders') IS NULL BEGIN
CREATE TABLE Orders (OrderId INT PRIMARY KEY, Customer NVARCHAR(50), Total FLOAT, OrderDate DATETIME)
INSERT INTO Orders VALUES (1, N'Acme', 120.5, '2026-11-02 10:00:00'), (2, N'Globex', 80, '2026-11-20 15:30:00')
END
GO

-- The database VELROLIN that the library calls, for MariaDB (through the SQL Server stand-in).
-- Procedure parameters are named p_..., apart from the columns; the stand-in passes them by position.
DROP DATABASE IF EXISTS VELROLIN;
CREATE DATABASE VELROLIN CHARACTER SET utf8mb4;
USE VELROLIN;

-- Product.EndID appends Chr(255) to its bound: the binary collation keeps that above every code.
CREATE TABLE Product (
  ProductID VARCHAR(10) COLLATE utf8mb4_bin PRIMARY KEY,
  ProductName VARCHAR(100) NOT NULL,
  SafeStock DECIMAL(12,2), Quantity DECIMAL(12,2), Price DECIMAL(12,2),
  UserNo VARCHAR(10), ModUser VARCHAR(10), Unit VARCHAR(6), Notes VARCHAR(50),
  HProductID VARCHAR(50), HItemSpec VARCHAR(30),
  LastPurchaseDate DATETIME, LastDeliveryDate DATETIME);

CREATE TABLE Customer (
  CustomerID VARCHAR(8) PRIMARY KEY, CustomerAttribName VARCHAR(20), CustomerName VARCHAR(60),
  UnifyNo VARCHAR(8), PayDays DECIMAL(5,0), CreditLine DECIMAL(14,2), LastDeliveryDate DATETIME,
  SalesManID VARCHAR(8), ContactPhone VARCHAR(20), MobilePhone VARCHAR(20),
  ContactAddress VARCHAR(100), DeliveryAddress VARCHAR(100), Email VARCHAR(60));

CREATE TABLE Supplier (
  SupplierID VARCHAR(8) PRIMARY KEY, SupplierAttribName VARCHAR(20), SupplierName VARCHAR(60),
  UnifyNo VARCHAR(8), ContactPhone VARCHAR(20), ContactAddress VARCHAR(100));

CREATE TABLE SalesMan (
  SalesManID VARCHAR(8) PRIMARY KEY, ChineseName VARCHAR(20), EnglishName VARCHAR(40),
  ContactPhone VARCHAR(20), MobilePhone VARCHAR(20), ContactAddress VARCHAR(100), Email VARCHAR(60));

CREATE TABLE PurchaseMaster (
  PurchaseID VARCHAR(10) PRIMARY KEY, PurchaseProperty VARCHAR(1), PurchaseDate DATETIME,
  SupplierID VARCHAR(8), SubTotal DECIMAL(14,2), ValueAddTax DECIMAL(14,2), Amount DECIMAL(14,2));

CREATE TABLE DeliveryMaster (
  DeliveryID VARCHAR(10) PRIMARY KEY, DeliveryProperty VARCHAR(1), DeliveryDate DATETIME,
  CustomerID VARCHAR(8), SubTotal DECIMAL(14,2), ValueAddTax DECIMAL(14,2), Amount DECIMAL(14,2));

CREATE TABLE DeliveryDetail (
  DeliveryID VARCHAR(10),
  ProductID VARCHAR(10) COLLATE utf8mb4_bin REFERENCES Product (ProductID),
  Quantity DECIMAL(12,2), Price DECIMAL(12,2));

CREATE TABLE AccountPayableMaster (
  PaymentID VARCHAR(10) PRIMARY KEY, PayDate DATETIME, SupplierID VARCHAR(8),
  PayCash DECIMAL(14,2), PayCheck DECIMAL(14,2), Discount DECIMAL(14,2),
  Remittance DECIMAL(14,2), Prepaid DECIMAL(14,2), Others DECIMAL(14,2));

-- Accounting vouchers: the master names the source document, its lines the accounts.
CREATE TABLE AccVoucMaster (
  AccVoucID VARCHAR(10) PRIMARY KEY, VoucDate DATETIME,
  SourceTable VARCHAR(30), SourceID VARCHAR(10));

CREATE TABLE AccVoucDetail (
  AccVoucID VARCHAR(10) REFERENCES AccVoucMaster (AccVoucID) ON DELETE CASCADE,
  AccountName VARCHAR(20), Debit DECIMAL(14,2), Credit DECIMAL(14,2));

DELIMITER //

CREATE PROCEDURE sp_INVGetProductData(p_ProductID VARCHAR(20))
SELECT ProductName, Unit, Price, Quantity FROM Product WHERE ProductID = p_ProductID//

CREATE PROCEDURE sp_INVGetProductData_new(p_ProductID VARCHAR(20), p_CustomerID VARCHAR(10))
SELECT ProductName, Unit, Price, Quantity,
  (SELECT d.Price FROM DeliveryDetail d JOIN DeliveryMaster m ON m.DeliveryID = d.DeliveryID
   WHERE d.ProductID = p_ProductID AND m.CustomerID = p_CustomerID
   ORDER BY m.DeliveryDate DESC, m.DeliveryID DESC LIMIT 1) AS LastPrice
FROM Product WHERE ProductID = p_ProductID//

CREATE PROCEDURE sp_GetDeliveryAddress(p_CustomerID VARCHAR(8))
SELECT DeliveryAddress FROM Customer WHERE CustomerID = p_CustomerID//

CREATE PROCEDURE sp_INVGetSupplierData(p_SupplierID VARCHAR(8))
SELECT * FROM Supplier WHERE SupplierID = p_SupplierID//

CREATE PROCEDURE sp_INVGetSupplierData_2(p_UnifyNo VARCHAR(8))
SELECT * FROM Supplier WHERE UnifyNo = p_UnifyNo//

CREATE PROCEDURE sp_INVGetCustomerData(p_CustomerID VARCHAR(8))
SELECT * FROM Customer WHERE CustomerID = p_CustomerID//

CREATE PROCEDURE sp_INVGetCustomerData_2(p_UnifyNo VARCHAR(8))
SELECT * FROM Customer WHERE UnifyNo = p_UnifyNo//

CREATE PROCEDURE sp_INVGetSalesManData(p_SalesManID VARCHAR(8))
SELECT * FROM SalesMan WHERE SalesManID = p_SalesManID//

CREATE PROCEDURE sp_INVCheckProductID(p_ProductID VARCHAR(10))
SELECT COUNT(*) FROM Product WHERE ProductID = p_ProductID//

CREATE PROCEDURE sp_GetPurchaseDate(p_MinMax VARCHAR(10))
SELECT DATE_FORMAT(IF(p_MinMax = 'MIN', MIN(PurchaseDate), MAX(PurchaseDate)), '%Y/%m/%d') FROM PurchaseMaster//

CREATE PROCEDURE sp_GetDeliveryDate(p_MinMax VARCHAR(10))
SELECT DATE_FORMAT(IF(p_MinMax = 'MIN', MIN(DeliveryDate), MAX(DeliveryDate)), '%Y/%m/%d') FROM DeliveryMaster//

CREATE PROCEDURE sp_GetPayDate(p_MinMax VARCHAR(10))
SELECT DATE_FORMAT(IF(p_MinMax = 'MIN', MIN(PayDate), MAX(PayDate)), '%Y/%m/%d') FROM AccountPayableMaster//

-- The next voucher number of a ROC date ("115-12-16"): its digits and a three-digit running number.
CREATE FUNCTION fn_NewAccVoucID(p_VoucDate VARCHAR(20)) RETURNS VARCHAR(10)
RETURN (SELECT CONCAT(REPLACE(p_VoucDate, '-', ''),
  LPAD(IFNULL(MAX(RIGHT(AccVoucID, 3)), 0) + 1, 3, '0'))
  FROM AccVoucMaster WHERE AccVoucID LIKE CONCAT(REPLACE(p_VoucDate, '-', ''), '___'))//

CREATE PROCEDURE sp_GetNewAccVoucID(p_VoucDate VARCHAR(20))
SELECT fn_NewAccVoucID(p_VoucDate)//

-- Replaces the voucher of a source document with a new, empty one dated by the ROC date.
CREATE PROCEDURE sp_NewAccVouc(p_SourceTable VARCHAR(30), p_SourceID VARCHAR(10), p_VoucDate VARCHAR(20), OUT p_VoucID VARCHAR(10))
BEGIN
  DELETE FROM AccVoucMaster WHERE SourceTable = p_SourceTable AND SourceID = p_SourceID;
  SET p_VoucID = fn_NewAccVoucID(p_VoucDate);
  INSERT INTO AccVoucMaster VALUES (p_VoucID,
    STR_TO_DATE(CONCAT(SUBSTRING_INDEX(p_VoucDate, '-', 1) + 1911, SUBSTRING(p_VoucDate, LOCATE('-', p_VoucDate))), '%Y-%m-%d'),
    p_SourceTable, p_SourceID);
END//

-- A voucher line; a line of 0 is left out.
CREATE PROCEDURE sp_AccVoucLine(p_VoucID VARCHAR(10), p_Account VARCHAR(20), p_Debit DECIMAL(14,2), p_Credit DECIMAL(14,2))
INSERT INTO AccVoucDetail SELECT p_VoucID, p_Account, p_Debit, p_Credit FROM DUAL WHERE p_Debit <> 0 OR p_Credit <> 0//

-- A purchase (p_Sign 1) or a purchase return (-1): debit 進貨 and 進項稅額, credit 應付帳款.
CREATE PROCEDURE sp_VoucPurchase(p_SourceID VARCHAR(10), p_VoucDate VARCHAR(20), p_Sign INT)
BEGIN
  DECLARE v VARCHAR(10);
  DECLARE s, t, a DECIMAL(14,2);
  SELECT SubTotal, ValueAddTax, Amount INTO s, t, a FROM PurchaseMaster WHERE PurchaseID = p_SourceID;
  CALL sp_NewAccVouc('PurchaseMaster', p_SourceID, p_VoucDate, v);
  CALL sp_AccVoucLine(v, '進貨', IF(p_Sign > 0, s, 0), IF(p_Sign > 0, 0, s));
  CALL sp_AccVoucLine(v, '進項稅額', IF(p_Sign > 0, t, 0), IF(p_Sign > 0, 0, t));
  CALL sp_AccVoucLine(v, '應付帳款', IF(p_Sign > 0, 0, a), IF(p_Sign > 0, a, 0));
END//

-- A sale (p_Sign 1) or a sales return (-1): debit 應收帳款, credit 銷貨收入 and 銷項稅額.
CREATE PROCEDURE sp_VoucSales(p_SourceID VARCHAR(10), p_VoucDate VARCHAR(20), p_Sign INT)
BEGIN
  DECLARE v VARCHAR(10);
  DECLARE s, t, a DECIMAL(14,2);
  SELECT SubTotal, ValueAddTax, Amount INTO s, t, a FROM DeliveryMaster WHERE DeliveryID = p_SourceID;
  CALL sp_NewAccVouc('DeliveryMaster', p_SourceID, p_VoucDate, v);
  CALL sp_AccVoucLine(v, '應收帳款', IF(p_Sign > 0, a, 0), IF(p_Sign > 0, 0, a));
  CALL sp_AccVoucLine(v, '銷貨收入', IF(p_Sign > 0, 0, s), IF(p_Sign > 0, s, 0));
  CALL sp_AccVoucLine(v, '銷項稅額', IF(p_Sign > 0, 0, t), IF(p_Sign > 0, t, 0));
END//

CREATE PROCEDURE VoucPump_Purchase2(p_SourceID VARCHAR(10), p_VoucDate VARCHAR(20))
CALL sp_VoucPurchase(p_SourceID, p_VoucDate, 1)//

CREATE PROCEDURE VoucPump_PurchaseReturn2(p_SourceID VARCHAR(10), p_VoucDate VARCHAR(20))
CALL sp_VoucPurchase(p_SourceID, p_VoucDate, -1)//

CREATE PROCEDURE VoucPump_Sales2(p_SourceID VARCHAR(10), p_VoucDate VARCHAR(20))
CALL sp_VoucSales(p_SourceID, p_VoucDate, 1)//

CREATE PROCEDURE VoucPump_SalesReturn2(p_SourceID VARCHAR(10), p_VoucDate VARCHAR(20))
CALL sp_VoucSales(p_SourceID, p_VoucDate, -1)//

-- A payment: debit 應付帳款 the sum of the six, credit each of them.
CREATE PROCEDURE VoucPump_PayablePurchase(p_SourceID VARCHAR(10), p_VoucDate VARCHAR(20))
BEGIN
  DECLARE v VARCHAR(10);
  DECLARE c1, c2, c3, c4, c5, c6 DECIMAL(14,2);
  SELECT IFNULL(PayCash, 0), IFNULL(PayCheck, 0), IFNULL(Discount, 0), IFNULL(Remittance, 0), IFNULL(Prepaid, 0), IFNULL(Others, 0)
    INTO c1, c2, c3, c4, c5, c6 FROM AccountPayableMaster WHERE PaymentID = p_SourceID;
  CALL sp_NewAccVouc('AccountPayableMaster', p_SourceID, p_VoucDate, v);
  CALL sp_AccVoucLine(v, '應付帳款', c1 + c2 + c3 + c4 + c5 + c6, 0);
  CALL sp_AccVoucLine(v, '現金', 0, c1);
  CALL sp_AccVoucLine(v, '應付票據', 0, c2);
  CALL sp_AccVoucLine(v, '進貨折讓', 0, c3);
  CALL sp_AccVoucLine(v, '銀行存款', 0, c4);
  CALL sp_AccVoucLine(v, '預付貨款', 0, c5);
  CALL sp_AccVoucLine(v, '其他', 0, c6);
END//

DELIMITER ;

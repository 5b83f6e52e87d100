-- SavingsMart database for MariaDB: tables, reference data, the purchase history view that the
-- mining model reads, and the stored procedures that LoadSampleData calls.
CREATE DATABASE SavingsMart;
USE SavingsMart;

CREATE TABLE Store (StoreID INT PRIMARY KEY);
CREATE TABLE ProductType (ProductTypeID INT PRIMARY KEY, TypeName VARCHAR(50) NOT NULL);
CREATE TABLE Vendor (VendorID INT PRIMARY KEY, VendorName VARCHAR(50) NOT NULL, ProductTypeID INT NOT NULL);
CREATE TABLE Product (ProductID INT AUTO_INCREMENT PRIMARY KEY, VendorID INT NOT NULL, ProductTypeID INT NOT NULL);
CREATE TABLE Purchase (PurchaseID INT AUTO_INCREMENT PRIMARY KEY, StoreID INT NOT NULL, VendorID INT NOT NULL,
  PurchaseDate DATETIME NOT NULL, INDEX (StoreID, PurchaseDate));
CREATE TABLE PurchaseDetail (PurchaseDetailID INT AUTO_INCREMENT PRIMARY KEY, PurchaseID INT NOT NULL,
  ProductID INT NOT NULL, Quantity INT NOT NULL, StoreID INT NOT NULL, PurchaseDate DATETIME NOT NULL, INDEX (PurchaseID));
CREATE TABLE Orders (OrderID INT AUTO_INCREMENT PRIMARY KEY, StoreID INT NOT NULL, OrderDate DATETIME NOT NULL,
  INDEX (StoreID, OrderDate));
CREATE TABLE OrderDetail (OrderDetailID INT AUTO_INCREMENT PRIMARY KEY, OrderID INT NOT NULL, ProductID INT NOT NULL,
  Quantity INT NOT NULL, INDEX (OrderID));
CREATE TABLE Shipment (ShipmentID INT AUTO_INCREMENT PRIMARY KEY, OrderID INT NOT NULL UNIQUE, StoreID INT NOT NULL,
  VendorID INT NOT NULL, ShipmentDate DATETIME NOT NULL, Quantity INT NOT NULL);
CREATE TABLE ShipmentSchedule (ScheduleID INT AUTO_INCREMENT PRIMARY KEY, StoreID INT NOT NULL, VendorID INT NOT NULL,
  DaysBetweenShipments INT NOT NULL, Quantity INT NOT NULL, INDEX (StoreID, VendorID));

INSERT INTO Store SELECT seq FROM seq_1_to_5;
INSERT INTO ProductType SELECT seq, CONCAT('Product Type ', seq) FROM seq_1_to_8;
INSERT INTO Vendor SELECT seq, CONCAT('Vendor ', seq), (seq - 1) MOD 8 + 1 FROM seq_1_to_40;
INSERT INTO Product (VendorID, ProductTypeID) SELECT VendorID, ProductTypeID FROM Vendor, seq_1_to_3 ORDER BY VendorID;

-- One case per store, vendor of the batch, product type of the line and purchase day.
CREATE VIEW PurchaseHistory AS
SELECT v.VendorName, d.StoreID, d.ProductType,
  DATEDIFF(d.PurchaseDay, LAG(d.PurchaseDay) OVER (PARTITION BY d.StoreID, d.VendorID, d.ProductType ORDER BY d.PurchaseDay))
    AS DaysSinceLastShipped,
  d.Quantity
FROM (SELECT p.StoreID, p.VendorID, t.TypeName AS ProductType, DATE(p.PurchaseDate) AS PurchaseDay, SUM(pd.Quantity) AS Quantity
      FROM Purchase p JOIN PurchaseDetail pd ON pd.PurchaseID = p.PurchaseID
      JOIN Product pr ON pr.ProductID = pd.ProductID JOIN ProductType t ON t.ProductTypeID = pr.ProductTypeID
      GROUP BY p.StoreID, p.VendorID, t.TypeName, DATE(p.PurchaseDate)) d
JOIN Vendor v ON v.VendorID = d.VendorID;

DELIMITER //
-- Table 0: every product, those of the listed types once more. Table 1: every vendor, the listed ones once more.
CREATE PROCEDURE GetProductIDS(pID INT, pProdTypeAdj VARCHAR(50), pVendorAdj VARCHAR(50))
BEGIN
  SELECT ProductID FROM Product UNION ALL SELECT ProductID FROM Product WHERE FIND_IN_SET(ProductTypeID, pProdTypeAdj);
  SELECT VendorID FROM Vendor UNION ALL SELECT VendorID FROM Vendor WHERE FIND_IN_SET(VendorID, pVendorAdj);
END //
CREATE PROCEDURE InsertPurchase(pStoreID INT, pDate DATETIME, pVendorID INT)
BEGIN
  INSERT INTO Purchase (StoreID, VendorID, PurchaseDate) VALUES (pStoreID, pVendorID, pDate);
  SELECT LAST_INSERT_ID();
END //
CREATE PROCEDURE InsertPurchaseDetailNew(pStoreID INT, pProductID INT, pPurchaseID INT, pQty INT, pDate DATETIME)
  INSERT INTO PurchaseDetail (PurchaseID, ProductID, Quantity, StoreID, PurchaseDate)
  VALUES (pPurchaseID, pProductID, pQty, pStoreID, pDate) //
-- Orders each vendor of the store's schedules that has no order in the schedule's days before pDate.
CREATE PROCEDURE CheckShipmentSchedule(pStoreID INT, pDate DATETIME)
BEGIN
  DECLARE vVendorID, vQty, vDone INT DEFAULT 0;
  DECLARE c CURSOR FOR SELECT s.VendorID, s.Quantity FROM ShipmentSchedule s WHERE s.StoreID = pStoreID
    AND NOT EXISTS (SELECT 1 FROM Orders o JOIN OrderDetail od ON od.OrderID = o.OrderID
      JOIN Product pr ON pr.ProductID = od.ProductID WHERE o.StoreID = pStoreID AND pr.VendorID = s.VendorID
      AND o.OrderDate <= pDate AND o.OrderDate > pDate - INTERVAL s.DaysBetweenShipments DAY);
  DECLARE CONTINUE HANDLER FOR NOT FOUND SET vDone = 1;
  OPEN c;
  l: LOOP
    FETCH c INTO vVendorID, vQty;
    IF vDone THEN LEAVE l; END IF;
    INSERT INTO Orders (StoreID, OrderDate) VALUES (pStoreID, pDate);
    INSERT INTO OrderDetail (OrderID, ProductID, Quantity) SELECT LAST_INSERT_ID(), ProductID, vQty FROM Product WHERE VendorID = vVendorID;
  END LOOP;
  CLOSE c;
END //
-- Ships the store's orders dated on or before pDate that have no shipment yet.
CREATE PROCEDURE InsertShipment(pStoreID INT, pDate DATETIME)
  INSERT INTO Shipment (OrderID, StoreID, VendorID, ShipmentDate, Quantity)
  SELECT o.OrderID, o.StoreID, MIN(pr.VendorID), pDate, SUM(od.Quantity)
  FROM Orders o JOIN OrderDetail od ON od.OrderID = o.OrderID JOIN Product pr ON pr.ProductID = od.ProductID
  WHERE o.StoreID = pStoreID AND o.OrderDate <= pDate AND NOT EXISTS (SELECT 1 FROM Shipment s WHERE s.OrderID = o.OrderID)
  GROUP BY o.OrderID, o.StoreID //
CREATE PROCEDURE GetStoresAndVendors()
BEGIN
  SELECT v.VendorID, v.VendorName, t.TypeName FROM Vendor v JOIN ProductType t ON t.ProductTypeID = v.ProductTypeID ORDER BY v.VendorID;
  SELECT StoreID FROM Store;
END //
CREATE PROCEDURE InsertShipmentSchedule(pStoreID INT, pVendorID INT, pDays INT, pQty INT)
BEGIN
  INSERT INTO ShipmentSchedule (StoreID, VendorID, DaysBetweenShipments, Quantity) VALUES (pStoreID, pVendorID, pDays, pQty);
  SELECT LAST_INSERT_ID();
END //
CREATE PROCEDURE UpdateShipmentSchedule(pStoreID INT, pVendorID INT, pDays INT, pQty INT)
BEGIN
  UPDATE ShipmentSchedule SET DaysBetweenShipments = pDays, Quantity = pQty WHERE StoreID = pStoreID AND VendorID = pVendorID;
  SELECT ScheduleID FROM ShipmentSchedule WHERE StoreID = pStoreID AND VendorID = pVendorID;
END //
CREATE PROCEDURE GetShipmentSchedules(pID INT)
  SELECT ScheduleID, VendorID, StoreID, DaysBetweenShipments, Quantity FROM ShipmentSchedule WHERE StoreID = pID //
CREATE PROCEDURE InsertOrder(pID INT, pDate DATETIME)
BEGIN
  INSERT INTO Orders (StoreID, OrderDate) VALUES (pID, pDate);
  SELECT LAST_INSERT_ID();
END //
CREATE PROCEDURE GetVendorProducts(pID INT)
  SELECT ProductID FROM Product WHERE VendorID = pID //
CREATE PROCEDURE InsertOrderDetail(pOrderID INT, pProductID INT, pQty INT)
BEGIN
  INSERT INTO OrderDetail (OrderID, ProductID, Quantity) VALUES (pOrderID, pProductID, pQty);
  SELECT LAST_INSERT_ID();
END //
DELIMITER ;

CREATE USER IF NOT EXISTS 'sa'@'localhost';
GRANT ALL ON SavingsMart.* TO 'sa'@'localhost';

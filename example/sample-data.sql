-- A small shop for the example: two tables, one of them with an open bill.
INSERT INTO ProgramProperty VALUES (1, 'Front', NULL);
INSERT INTO ShopData VALUES (1, 'Example Shop', 0);
INSERT INTO CompanyProfile VALUES (1, 'Example Shop', 7);
INSERT INTO ComputerName VALUES (1, 'Tablet', 1, 0);
INSERT INTO Staffs VALUES (1, 'S1', 'Waiter');
INSERT INTO TableNo (TableID, TableName, ZoneID) VALUES (1, 'A1', 1), (2, 'A2', 1);
INSERT INTO Products (ProductID, ProductCode, ProductName) VALUES (1, 'P1', 'Fried rice'), (2, 'P2', 'Tom yum');
INSERT INTO OrderTransactionFront (TransactionID, ComputerID, ShopID, TableID, OpenTime) VALUES (1, 1, 1, 1, NOW());
INSERT INTO OrderDetailFront (TransactionID, ComputerID, ProductID, Amount, PricePerUnit, OrderTime) VALUES (1, 1, 1, 2, 60, NOW()), (1, 1, 2, 1, 120, NOW());

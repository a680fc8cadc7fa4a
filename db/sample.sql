-- A few sales for the example: one shop, two zones, two days. Loading it again puts the same rows back.
DELETE FROM Property; DELETE FROM ProductLevel; DELETE FROM TableZone; DELETE FROM TableNo; DELETE FROM ComputerName;
DELETE FROM Staffs; DELETE FROM Session; DELETE FROM DocumentType; DELETE FROM ProductGroup; DELETE FROM ProductDept;
DELETE FROM Products; DELETE FROM OrderTransaction; DELETE FROM OrderDetail; DELETE FROM OrderDiscountDetail;
DELETE FROM OrderTransactionFullTaxInvoice; DELETE FROM PayType; DELETE FROM PayDetail;
INSERT INTO Property VALUES (1, 0, 0);
INSERT INTO ProductLevel VALUES (1, 1);
INSERT INTO TableZone VALUES (1, 'Hall'), (2, 'Garden');
INSERT INTO TableNo VALUES (1, 1), (2, 2);
INSERT INTO ComputerName VALUES (1, 'POS-01');
INSERT INTO Staffs VALUES (1, 'Ann', 'Lee'), (2, 'Bob', 'Kim');
INSERT INTO Session VALUES (1, 1, '2026-12-01', '2026-12-01 10:00:00', '2026-12-01 22:00:00', 1, 2),
  (2, 1, '2026-12-02', '2026-12-02 10:00:00', NULL, 2, NULL);
INSERT INTO DocumentType VALUES (1, 0, 1, 1, 'RC'), (2, 0, 1, 1, 'CP'), (11, 1, 1, 1, 'FT');
INSERT INTO ProductGroup VALUES (1, 'Food'), (2, 'Drink');
INSERT INTO ProductDept VALUES (1, 1), (2, 2);
INSERT INTO Products VALUES (1, 1), (2, 2);
INSERT INTO PayType (TypeID, PayType) VALUES (1, 'Cash'), (2, 'Credit Card');
INSERT INTO OrderTransaction (TransactionID, ComputerID, ShopID, SessionID, CloseComputerID, TableID, SaleDate, ReceiptID, ReceiptYear, ReceiptMonth, NoCustomer, VATPercent, TransactionVATable, TransactionVAT) VALUES
  (1, 1, 1, 1, 1, 1, '2026-12-01', 1, 2026, 12, 2, 7, 150, 9.81),
  (2, 1, 1, 1, 1, 2, '2026-12-01', 2, 2026, 12, 4, 7, 200, 13.08),
  (3, 1, 1, 2, 1, 1, '2026-12-02', 3, 2026, 12, 1, 7, 80, 5.23);
INSERT INTO OrderDetail (TransactionID, ComputerID, OrderDetailID, ProductID, Amount) VALUES
  (1, 1, 1, 1, 2), (1, 1, 2, 2, 1), (2, 1, 1, 1, 4), (3, 1, 1, 2, 2);
INSERT INTO OrderDiscountDetail (TransactionID, ComputerID, OrderDetailID, TotalPrice, TotalRetailPrice, SalePrice) VALUES
  (1, 1, 1, 100, 100, 100), (1, 1, 2, 50, 50, 50), (2, 1, 1, 200, 200, 200), (3, 1, 1, 80, 80, 80);
INSERT INTO OrderTransactionFullTaxInvoice (TransactionID, ComputerID, ReceiptID, ReceiptYear, ReceiptMonth) VALUES (2, 1, 1, 2026, 12);
INSERT INTO PayDetail (TransactionID, ComputerID, PayDetailID, PayTypeID, Amount) VALUES (1, 1, 1, 1, 150), (2, 1, 1, 2, 200), (3, 1, 1, 1, 80);

-- Bill SC 85 of store 2 of 28-11-2014, the bill that Default.aspx prints, with its store, options,
-- card customer and points. Loading it again replaces them.
DELETE FROM Stores WHERE StoreCode = 2;
DELETE FROM StoreOptions WHERE StoreCode = 2;
DELETE FROM Customers WHERE CustomerCode = 501;
DELETE FROM CLPCardTrans WHERE BillCustomerCode = 501;
DELETE FROM Bills WHERE StoreCode = 2 AND BillSeries = 'SC' AND BillNumber = 85;
DELETE FROM BillLines WHERE StoreCode = 2 AND BillSeries = 'SC' AND BillNumber = 85;
DELETE FROM BillPayments WHERE StoreCode = 2 AND BillSeries = 'SC' AND BillNumber = 85;

INSERT INTO Stores VALUES (2, 'Fennoren Mart', '12 Harbour Road', 'Near Bus Stand', '', 7, 'Kochi', '682001', '0484 2345678', 'TIN32145');
INSERT INTO StoreOptions VALUES (2, NULL, NULL, 'BillItemHeader', 'Tax Invoice'), (2, 2, 88, NULL, '1');
INSERT INTO Customers VALUES (501, 'Anita Menon', '9847012345');
INSERT INTO CLPCardTrans VALUES (501, 120.50);
INSERT INTO Bills VALUES (2, '2014-11-28', 'SC', 85, '10:35', 501, 'Ravi', 3, 12.50, 0.25, 500, 12.75);
INSERT INTO BillLines VALUES
    (2, '2014-11-28', 'SC', 85, 1, 'Basmati Rice 5kg', 1, 350, 0, 0, 350),
    (2, '2014-11-28', 'SC', 85, 2, 'Green Tea', 2, 75, 8.33, 12.50, 137.50),
    (2, '2014-11-28', 'SC', 85, 3, 'Soap', 1, 12.25, 0, 0, 12.25);
INSERT INTO BillPayments VALUES
    (2, '2014-11-28', 'SC', 85, 1, 'Cash', 300),
    (2, '2014-11-28', 'SC', 85, 2, 'CreditCard', 200);

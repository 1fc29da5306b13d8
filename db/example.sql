-- Example data: window URL in the README opens document 2 of shop 1.
INSERT INTO shops VALUES (1, 'Head Office'), (2, 'Branch 1');
INSERT INTO ipconnection VALUES (1, '127.0.0.1', 'inventory');
INSERT INTO programproperty VALUES (17, 0);
INSERT INTO materialgroup VALUES (1, 'Raw materials', 0), (2, 'Prefinish', 1);
INSERT INTO materialdept VALUES (1, 1, 'Meat'), (2, 1, 'Vegetables'), (3, 2, 'Sauces');
INSERT INTO materials VALUES (1, 'M001', 'Pork', 1), (2, 'M002', 'Chicken', 1), (3, 'M003', 'Cabbage', 2), (4, 'P001', 'Curry paste', 3);
INSERT INTO materialunit VALUES (1, 1, 'g', 1, 1, 0.2, 0), (2, 1, 'kg', 1, 1000, 180, 1), (3, 2, 'kg', 1, 1, 90, 1),
  (4, 3, 'piece', 1, 1, 25, 1), (5, 4, 'pack', 1, 1, 40, 1);
INSERT INTO documenttype VALUES (1, 'Add stock', 1), (2, 'Reduce stock', -1), (12, 'Prefinish', 1);
INSERT INTO document VALUES (1, 1, 1, 2, '2026-01-05'), (2, 1, 2, 1, '2026-12-01');
INSERT INTO docdetail (DocumentID, ShopID, ProductID, UnitID, ProductAmount) VALUES
  (1, 1, 1, 2, 10), (1, 1, 2, 3, 5), (1, 1, 4, 5, 3), (2, 1, 2, 3, 2);

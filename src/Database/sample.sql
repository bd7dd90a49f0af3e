-- Sample data: two staff, three inventories, a few materials and one request document.

INSERT INTO property VALUES ('#,##0.00', 0);

INSERT INTO inventory VALUES (1, 'Head Office'), (2, 'Central Kitchen'), (3, 'Branch Siam');

-- Role 1 may create, approve and cancel documents; role 2 may only create them.
INSERT INTO staffrole VALUES (1, 'Manager', 1, 1, 1), (2, 'Clerk', 1, 0, 0);
INSERT INTO staffroleinventory VALUES (1, 1), (1, 2), (1, 3), (2, 1), (2, 2);
INSERT INTO staff VALUES (1, 1, 'Mali', 'Srisuk'), (2, 2, 'Somchai', 'Deejai');

INSERT INTO documenttype VALUES (12, 'PF'), (17, 'RQ');
INSERT INTO documenttypename VALUES
  (12, 1, 'Prefinish Document'), (12, 2, 'เอกสารแปรรูปสินค้า'),
  (17, 1, 'Request Document'), (17, 2, 'เอกสารขอเบิกสินค้า');

INSERT INTO unit VALUES (1, 'kg'), (2, 'g'), (3, 'piece'), (4, 'tray'), (5, 'litre');
INSERT INTO material VALUES (1, 'M001', 'Flour'), (2, 'M002', 'Sugar'), (3, 'M003', 'Egg'), (4, 'M004', 'Milk'), (5, 'M005', 'Salt & Pepper');
INSERT INTO materialunit VALUES
  (1, 1, 1, 1, 30), (1, 2, 0.001, 0, 0.03),
  (2, 1, 1, 1, 25),
  (3, 3, 1, 1, 4), (3, 4, 30, 0, 110),
  (4, 5, 1, 1, 45),
  (5, 1, 1, 1, 60);
INSERT INTO stock VALUES (1, 1, 50), (1, 2, 20), (1, 3, 300), (1, 4, 10), (2, 1, 5);

-- Request document RQ00001 of the head office, approved, with two lines.
INSERT INTO document (DocumentID, ShopID, DocumentTypeID, DocumentNumber, DocumentStatus, InventoryID, DocumentDate, DocumentNote, InsertStaffID, InsertDate, ApproveStaffID, ApproveDate)
  VALUES (1, 1, 17, 1, 2, 1, '2026-12-01', 'Weekly request', 1, '2026-12-01 09:00:00', 1, '2026-12-01 10:00:00');
INSERT INTO docdetail (DocumentID, ShopID, MaterialID, UnitID, Amount) VALUES (1, 1, 1, 1, 5), (1, 1, 3, 4, 2);

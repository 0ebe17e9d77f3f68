-- A small sample shop: store 1 with a cash drawer, store 2 with no brand name and City 0.
-- Bill B1 of store 2 has a returned item and no discount.
INSERT INTO Setup VALUES ('Green Leaf Retail');

INSERT INTO Stores VALUES
    (1, 'Green Leaf Stores', 1, 'Chennai', '600001', '044-2345678', 'care@greenleaf.example'),
    (2, '', 0, 'Coimbatore', '641001', '', '');

-- Module 2: 91 enables the cash drawer, 154 = 0 lets it open, 92 holds the drawer code.
INSERT INTO StoreOptions VALUES (2, 91, 1, '1'), (2, 154, 1, '0'), (2, 92, 1, '27,112,0,25,250');

INSERT INTO PrintSettings VALUES (1, 'Prices include all taxes', 'Exchange within 7 days with this bill');

INSERT INTO Terms VALUES (1, 1, 1, 'Subject to Chennai jurisdiction'), (1, 1, 2, 'E. & O.E.');

INSERT INTO BillHeaders VALUES
    ('2026-12-01', 'A', 125, 1, 'Ravi Kumar', 0, 250, 50),
    ('2026-12-01', 'A', 126, 1, 'Meena S', 30, 400, 40),
    ('2026-12-02', 'B', 1, 2, '', 0, 110, 0),
    ('2026-12-03', 'C', 1, 9, '', 0, 0, 0); -- store 9 does not exist

INSERT INTO BillLines VALUES
    ('2026-12-01', 'A', 125, 1, 1, 'Basmati Rice 5kg', 245, 1, 245, NULL, 'A', 5, 0, 260, 245),
    ('2026-12-01', 'A', 125, 1, 2, 'Milk 1L', 28, 2, 56, '2026-12-05', '', 0, 0, 28, 56),
    ('2026-12-01', 'A', 126, 1, 1, 'Sunflower Oil 1L', 150, 2, 280, NULL, 'B', 12, 20, 160, 280),
    ('2026-12-01', 'A', 126, 1, 2, 'Tea 250g', 120, 1, 120, NULL, 'A', 5, 0, 125, 120),
    ('2026-12-01', 'A', 126, 1, 3, 'Biscuits', 30, -1, -30, NULL, 'A', 5, 0, 30, -30),
    ('2026-12-02', 'B', 1, 2, 1, 'Notebook', 40, 3, 120, NULL, '', 0, 0, 40, 120),
    ('2026-12-02', 'B', 1, 2, 2, 'Pen', 10, -1, -10, NULL, '', 0, 0, 10, -10);

INSERT INTO BillPayments VALUES
    ('2026-12-01', 'A', 125, 1, 1, 'Cash', 200),
    ('2026-12-01', 'A', 125, 1, 2, 'Card', 101),
    ('2026-12-01', 'A', 126, 1, 1, 'Cash', 360),
    ('2026-12-02', 'B', 1, 2, 1, 'Cash', 110);

-- Seed rows of POS_GECICI for the stand-in: one per Getir order of getir.json, with its scheduled
-- flag and delivery type.
INSERT INTO POS_GECICI (GETIR, GETIR_ILERI_TARIHLI, GETIR_DELIVERY_TYPE) VALUES
    ('g-1001', 0, 1),
    ('g-1002', 1, 1),
    ('g-1003', 0, 1),
    ('g-1004', 0, 2),
    ('g-1005', 0, 1),
    ('g-1006', 0, 1),
    ('g-1007', 0, 1);

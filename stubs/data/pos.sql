-- Seed rows of POS_GECICI for the stand-in: one per Getir order of getir.json.
INSERT INTO POS_GECICI (GETIR, GETIR_ILERI_TARIHLI, GETIR_DELIVERY_TYPE) VALUES ('g-1001', 1, 1);

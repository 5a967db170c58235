-- The point-of-sale's table that GetirStatus reads and updates: one row per platform order.
CREATE TABLE POS_GECICI (
    GETIR NVARCHAR(50) NULL,
    GETIR_ILERI_TARIHLI BIT NULL,
    GETIR_DELIVERY_TYPE INT NULL
);

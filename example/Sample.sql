-- Sample retail data for the example: options, products, a UOM, the batch series, two
-- stores of one brand and pending transfer lines.
INSERT INTO Options (ParamKey, StoreCode, ParamValue) VALUES ('UniqueIdentifierOfProduct', 0, '2');
INSERT INTO Options (ParamKey, StoreCode, ParamValue) VALUES ('MRPAndSalesPrice', 0, '0');
INSERT INTO Product (ProductCode, EANCode, AlternateProductCodes, MRP, SalesPrice, MinimumSalePrice) VALUES (101, '8901000000101', 'ERP-101', 120, 110, 100);
INSERT INTO Product (ProductCode, EANCode, AlternateProductCodes, MRP, SalesPrice, MinimumSalePrice) VALUES (102, '8901000000102', 'ERP-102', 60, 55, 50);
INSERT INTO UOM (UOMCode, AlternateCode) VALUES (1, 'PCS');
INSERT INTO BatchSeries (ID, LastBatchID) VALUES (1, 500);
INSERT INTO StoreBrand (StoreBrandCode, AlternateCode) VALUES (1, 'BRAND-A');
INSERT INTO Store (StoreCode, StoreBrand) VALUES (11, 1);
INSERT INTO Store (StoreCode, StoreBrand) VALUES (12, 1);
INSERT INTO PendingTransferDetail (ProductCode, MRP, SalesPrice) VALUES (101, 120, 110);
INSERT INTO PendingTransferDetail (ProductCode, MRP, SalesPrice) VALUES (102, 60, 55);

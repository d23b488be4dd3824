-- The retail database tables that the price revision import and its procedures use, with
-- only the columns they use.
CREATE TABLE Options (ParamKey VARCHAR(100) NOT NULL, StoreCode INT NOT NULL, ParamValue VARCHAR(100), PRIMARY KEY (ParamKey, StoreCode));
CREATE TABLE Product (ProductCode INT NOT NULL PRIMARY KEY, EANCode VARCHAR(50), AlternateProductCodes VARCHAR(50), MRP DECIMAL(18,2), SalesPrice DECIMAL(18,2), MinimumSalePrice DECIMAL(18,2), MainProductCode INT, ModifiedBy VARCHAR(50), ModifiedDate DATETIME);
CREATE TABLE UOM (UOMCode INT NOT NULL PRIMARY KEY, AlternateCode VARCHAR(50));
CREATE TABLE BatchSeries (ID INT NOT NULL PRIMARY KEY, LastBatchID INT NOT NULL);
CREATE TABLE StoreBrand (StoreBrandCode INT NOT NULL PRIMARY KEY, AlternateCode VARCHAR(50));
CREATE TABLE Store (StoreCode INT NOT NULL PRIMARY KEY, StoreBrand INT);
CREATE TABLE PriceRevisionHeader (PriceRevisionCode INT NOT NULL PRIMARY KEY, AlternateCode VARCHAR(50), PriceRevisionName VARCHAR(100), LastBatchCode INT, ApplicableToType INT, StoreBrand INT, Validity INT, ValidFrom DATETIME, AffectProductMaster BIT, CreatedBy VARCHAR(50), CreatedDate DATETIME);
-- ID is numbered by the database on insert.
CREATE TABLE PriceRevisionDetail (ID INTEGER PRIMARY KEY, PriceRevisionCode INT NOT NULL, ProductCode INT NOT NULL, MasterCode VARCHAR(50), MasterType INT, AlphaBatchID VARCHAR(50), BatchDescription VARCHAR(100), UOMCode INT, NewMRP DECIMAL(18,2), Rate DECIMAL(18,2), Cost DECIMAL(18,2), MSP DECIMAL(18,2), BatchMRP DECIMAL(18,2), IsActive BIT, CreatedBy VARCHAR(50), CreatedDate DATETIME, ModifiedBy VARCHAR(50), ModifiedDate DATETIME);
CREATE TABLE PriceRevisionStore (PriceRevisionCode INT NOT NULL, StoreCode INT NOT NULL, PRIMARY KEY (PriceRevisionCode, StoreCode));
CREATE TABLE PendingTransferDetail (ProductCode INT NOT NULL, MRP DECIMAL(18,2), SalesPrice DECIMAL(18,2));
CREATE TABLE MasterLog (MasterType INT, UserName VARCHAR(50), MasterCode VARCHAR(50), ActionType INT, MasterName VARCHAR(100), LogDate DATETIME);

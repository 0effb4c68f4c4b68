-- The shop database's tables that the bill print reads (SQLite).
CREATE TABLE Setup (ClientName TEXT);
CREATE TABLE City (CityCode INTEGER PRIMARY KEY, CityName TEXT);
CREATE TABLE Store (StoreCode INTEGER PRIMARY KEY, StoreName TEXT, StoreBrandName TEXT, Address1 TEXT, Address2 TEXT, Address3 TEXT,
    City INTEGER REFERENCES City, Pincode TEXT, DLNumber TEXT, TINNumber TEXT);
CREATE TABLE OptionParameter (OptionGroupID INTEGER, ParameterID INTEGER, ParameterKey TEXT UNIQUE, ParameterValue TEXT,
    PRIMARY KEY (OptionGroupID, ParameterID));
CREATE TABLE Option4Store (OptionGroupID INTEGER, ParameterID INTEGER, StoreCode INTEGER REFERENCES Store, StoreSpecificValue TEXT,
    PRIMARY KEY (OptionGroupID, ParameterID, StoreCode));
-- An internal sales (stock transfer) bill; CustomerCode is the receiving store, NULL for none.
CREATE TABLE ISBillHeader (BillID INTEGER PRIMARY KEY, StoreCode INTEGER REFERENCES Store, BillSeries TEXT, BillNumber INTEGER,
    BillDate TEXT, BillTime TEXT, CustomerCode INTEGER REFERENCES Store, UserName TEXT, UNIQUE (StoreCode, BillSeries, BillNumber, BillDate));
-- One bill line; dates are yyyy-MM-dd, prices are per sale unit pack, TaxAmount excludes CESS.
CREATE TABLE ISBillDetail (BillID INTEGER REFERENCES ISBillHeader, LineNumber INTEGER, ProductName TEXT, ManufacturerCode TEXT,
    BatchDescription TEXT, ExpiryDate TEXT, PurchasePrice REAL, MRPPrice REAL, Price REAL, SaleUnit INTEGER, Quantity REAL,
    GrossAmount REAL, TaxAmount REAL, CESS REAL, PurchaseTax TEXT, TaxSymbol TEXT, SubLocation TEXT, PRIMARY KEY (BillID, LineNumber));

INSERT INTO OptionParameter VALUES (1, 1, 'Precision', '2'), (1, 2, 'Precision4Quantity', '2'), (1, 3, 'LinesPerPage4TO', '30'),
    (2, 61, 'ForwardFeed', '0'), (2, 62, 'ReverseFeed', '0'), (2, 74, 'LinesTopSkip', '0'), (2, 75, 'LinesBottomSkip', '0');

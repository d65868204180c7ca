-- The shop's database (connection string MerchandiseVendDB) for SQLite: sqlite3 shop.db < MerchandiseVend.sql
-- PaymentConfirmed holds -1 (True) or 0 (False), as the data classes write and compare it.

CREATE TABLE Stock (
    ID INTEGER PRIMARY KEY AUTOINCREMENT,
    Description TEXT,
    Artist TEXT,
    Price REAL,
    DeliveryCost REAL,
    Quantity INTEGER,
    ImageData BLOB
);

CREATE TABLE Orders (
    ID TEXT PRIMARY KEY,
    EmailAddress TEXT,
    OrderDate DATETIME,
    FirstName TEXT,
    Surname TEXT,
    Address1 TEXT,
    Address2 TEXT,
    Address3 TEXT,
    City TEXT,
    PostCode TEXT,
    Country TEXT,
    PaymentConfirmed BIT DEFAULT 0,
    TaxPercent REAL
);

CREATE TABLE OrderItems (
    ID INTEGER PRIMARY KEY AUTOINCREMENT,
    OrderID TEXT REFERENCES Orders (ID),
    StockID INTEGER REFERENCES Stock (ID),
    Quantity INTEGER,
    Price REAL,
    DeliveryCost REAL
);

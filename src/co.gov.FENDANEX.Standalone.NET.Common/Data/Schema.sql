-- The bridge's local database (SQLite): the web API operations and the log of each call to them.
CREATE TABLE IF NOT EXISTS Operation (
    Id INTEGER PRIMARY KEY,
    Name TEXT NOT NULL);
INSERT OR IGNORE INTO Operation (Id, Name) VALUES
    (5, 'generarEV'), (6, 'generarLlave'), (7, 'referencias/proveedor/version'), (8, 'referencias/ultima-version'),
    (9, 'referencias/descargar'), (10, 'geocoding/coordenadas-autoridad-transito'), (14, 'parametricas/obtener-configuracion-cifrada');
CREATE TABLE IF NOT EXISTS TransactionLog (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    Date TEXT NOT NULL,
    StartTime TEXT NOT NULL,
    FinishTime TEXT,
    Status INTEGER NOT NULL,
    OperationId INTEGER NOT NULL REFERENCES Operation (Id));
CREATE TABLE IF NOT EXISTS TransactionDetail (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    TransactionLogId INTEGER NOT NULL REFERENCES TransactionLog (Id),
    RequestURL TEXT NOT NULL,
    RequestHeader TEXT,
    RequestBody TEXT,
    ResponseCode INTEGER,
    ResponseBody TEXT);

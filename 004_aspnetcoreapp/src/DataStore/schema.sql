-- The database schema. DbMigrations.Migrate() runs it at every start; sqlite3 can run it too.
CREATE TABLE IF NOT EXISTS Installations (
    InstallationId INTEGER NOT NULL PRIMARY KEY,
    Name TEXT NOT NULL,
    Power INTEGER NOT NULL,
    LimitPower INTEGER NULL,
    MinFixedPower INTEGER NOT NULL,
    Connection TEXT NOT NULL,
    MaxPowerFactor INTEGER NOT NULL,
    MinPowerFactor INTEGER NOT NULL);
CREATE TABLE IF NOT EXISTS Points (
    Id INTEGER NOT NULL PRIMARY KEY,
    BoxId TEXT NOT NULL UNIQUE,
    InstallationId INTEGER NOT NULL REFERENCES Installations(InstallationId),
    Address INTEGER NOT NULL,
    Channel INTEGER NOT NULL,
    IpAddress TEXT NULL,
    Protocol TEXT NOT NULL,
    ServerUri TEXT NULL,
    VendorName TEXT NULL,
    VendorModel TEXT NULL,
    PollingInterval INTEGER NOT NULL,
    MaxBoxCurrent INTEGER NOT NULL,
    Firmware TEXT NULL,
    Enabled INTEGER NOT NULL DEFAULT 1);
CREATE TABLE IF NOT EXISTS Connectors (
    BoxId TEXT NOT NULL REFERENCES Points(BoxId),
    ConnectorId INTEGER NOT NULL,
    Name TEXT NULL,
    Connection TEXT NOT NULL,
    MinCurrentSetpoint INTEGER NOT NULL,
    MaxCurrentSetpoint INTEGER NOT NULL,
    Toroidal INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY (BoxId, ConnectorId));
CREATE TABLE IF NOT EXISTS Events (
    Id INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,
    BoxId TEXT NOT NULL,
    Event TEXT NOT NULL,
    Connector INTEGER NOT NULL,
    Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS Transactions (
    TransactionId INTEGER NOT NULL,
    BoxId TEXT NOT NULL,
    Connector INTEGER NOT NULL,
    Tag TEXT NULL,
    "From" TEXT NULL,
    "To" TEXT NULL,
    Energy INTEGER NOT NULL,
    PRIMARY KEY (TransactionId, BoxId));
CREATE TABLE IF NOT EXISTS MeterValues (
    EventId INTEGER NOT NULL PRIMARY KEY,
    BoxId TEXT NOT NULL,
    Connector INTEGER NOT NULL,
    TransactionId INTEGER NOT NULL,
    Power REAL NOT NULL,
    Energy INTEGER NOT NULL,
    Timestamp TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS ConnectorsState (
    EventId INTEGER NOT NULL PRIMARY KEY,
    BoxId TEXT NOT NULL,
    Connector INTEGER NOT NULL,
    Status TEXT NOT NULL,
    ErrorCode TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS EnergyAnalyzers (
    Id INTEGER NOT NULL PRIMARY KEY,
    InstallationId INTEGER NOT NULL,
    Name TEXT NULL,
    Type TEXT NOT NULL,
    Channel INTEGER NOT NULL DEFAULT 0,
    Address INTEGER NOT NULL DEFAULT 0,
    IpAddress TEXT NULL,
    Protocol TEXT NOT NULL,
    PollingInterval INTEGER NOT NULL,
    Connection TEXT NOT NULL);
CREATE TABLE IF NOT EXISTS Galroros (
    InstallationId INTEGER NOT NULL,
    Ip TEXT NOT NULL,
    Port INTEGER NOT NULL,
    MaxPower REAL NOT NULL,
    MinFixedPower REAL NOT NULL,
    PRIMARY KEY (InstallationId, Ip));
CREATE TABLE IF NOT EXISTS UserSetups (
    InstallationId INTEGER NOT NULL PRIMARY KEY,
    Ip TEXT NULL,
    NetworkMask TEXT NULL,
    Gateway TEXT NULL,
    IsSlave INTEGER NOT NULL DEFAULT 0,
    MasterIp TEXT NULL,
    MasterPort INTEGER NOT NULL DEFAULT 0,
    ReportDailyTime TEXT NULL,
    ReportDaysSummary INTEGER NOT NULL DEFAULT 0,
    SftpHost TEXT NULL,
    SftpPort INTEGER NOT NULL DEFAULT 22,
    SftpUser TEXT NULL,
    SftpPassword TEXT NULL);
CREATE VIEW IF NOT EXISTS ConnectorStatus AS
    SELECT c.BoxId, c.ConnectorId AS Connector, c.Name, p.Channel, s.Status, s.ErrorCode, e.Timestamp
    FROM Connectors c
    JOIN Points p ON p.BoxId = c.BoxId
    LEFT JOIN ConnectorsState s ON s.EventId =
        (SELECT MAX(l.EventId) FROM ConnectorsState l WHERE l.BoxId = c.BoxId AND l.Connector = c.ConnectorId)
    LEFT JOIN Events e ON e.Id = s.EventId;

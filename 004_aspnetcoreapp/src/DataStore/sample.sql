-- Example data for a database made by DbMigrations.Migrate() (the program runs it at start):
--   sqlite3 punts.db < schema.sql; sqlite3 punts.db < sample.sql
-- InstallationId must equal appSettings:installationId. Enum values are stored by name.
-- Points.Id and EnergyAnalyzers.Id are card owners: 1..253, never the same number twice.
-- Address 0 makes a point an OCPP 1.6-J station; above 0 it is its RS485 address on Channel 0..4.
-- Every point needs at least one connector (ConnectorId 1, 2), all on the phase of its first one
-- (the balancers are built from it). Factors are in %; powers in A.
BEGIN;
INSERT INTO Installations (InstallationId, Name, Power, LimitPower, MinFixedPower, Connection, MaxPowerFactor, MinPowerFactor)
VALUES (1, 'Site A', 63, 50, 0, 'TRIPHASIC', 100, 10);
INSERT INTO Points (Id, BoxId, InstallationId, Address, Channel, Protocol, ServerUri, VendorName, VendorModel, PollingInterval, MaxBoxCurrent)
VALUES (1, 'CP001', 1, 1, 0, 'DORRERIX', NULL, 'Vendor', 'Model', 2500, 32),
       (3, 'CP002', 1, 0, 1, 'DORRERIX', NULL, 'Vendor', 'Model', 2500, 32);
INSERT INTO Connectors (BoxId, ConnectorId, Name, Connection, MinCurrentSetpoint, MaxCurrentSetpoint, Toroidal)
VALUES ('CP001', 1, 'CP001 left', 'R', 6, 32, 0),
       ('CP001', 2, 'CP001 right', 'R', 6, 32, 0),
       ('CP002', 1, 'CP002', 'T', 6, 32, 0);
INSERT INTO EnergyAnalyzers (Id, InstallationId, Name, Type, Channel, Address, Protocol, PollingInterval, Connection)
VALUES (2, 1, 'Building meter', 'ELECTRIC_BUILDING', 0, 10, 'MODBUS', 1000, '_3P4N');
COMMIT;

/*
 * Reads and writes the program's SQLite tables through puntsContext. Reads come back as ordered
 * lists, or as a single row or null. Inserts add one entity and save it, and UpdateTransaction
 * loads the matching row and patches it. The firmware and toroidal changes run as one set-based
 * UPDATE without loading any entity. SetEvent hands back the saved Events row with its assigned
 * Id, the number that MeterValues and ConnectorsState rows carry as their EventId key.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.EntityFrameworkCore;

namespace DataStore.Models
{
    /// <summary>
    /// Kept as a long-lived field and called from timer, serial and websocket threads, so every
    /// call opens its own short-lived context. Reads are not tracked.
    /// </summary>
    public class DbStore
    {
        public List<Installations> GetInstallations(int? installationId)
        {
            using (var db = new puntsContext())
            {
                // With installationId null the condition holds for every row, so all installations
                // come back; with 3, only InstallationId 3 does, and an unknown id gives an empty
                // list, not null.
                return db.Installations.AsNoTracking()
                    .Where(i => installationId == null || i.InstallationId == installationId)
                    .OrderBy(i => i.InstallationId).ToList();
            }
        }

        public Installations GetInstallation(int installationId)
        {
            using (var db = new puntsContext())
            {
                return db.Installations.AsNoTracking().FirstOrDefault(i => i.InstallationId == installationId);
            }
        }

        public List<Points> GetInstallationChargePoints(int installationId)
        {
            using (var db = new puntsContext())
            {
                return db.Points.AsNoTracking().Where(p => p.InstallationId == installationId).OrderBy(p => p.Id).ToList();
            }
        }

        // Ordered by ConnectorId: callers index the list with ConnectorId - 1.
        public List<Connectors> GetConnectors(string boxId)
        {
            using (var db = new puntsContext())
            {
                return db.Connectors.AsNoTracking().Where(c => c.BoxId == boxId).OrderBy(c => c.ConnectorId).ToList();
            }
        }

        public List<ConnectorStatus> GetAllConnectorsStatus()
        {
            using (var db = new puntsContext())
            {
                return db.ConnectorStatus.AsNoTracking().OrderBy(c => c.BoxId).ThenBy(c => c.Connector).ToList();
            }
        }

        public List<ConnectorStatus> GetConnectorsStatusInChannel(int channel)
        {
            using (var db = new puntsContext())
            {
                return db.ConnectorStatus.AsNoTracking().Where(c => c.Channel == channel)
                    .OrderBy(c => c.BoxId).ThenBy(c => c.Connector).ToList();
            }
        }

        public Events SetEvent(string boxId, string eventName, int connector)
        {
            using (var db = new puntsContext())
            {
                // Local time in invariant yyyy-MM-dd HH:mm:ss, the text form ClearBefore compares
                // as a string; with this fixed width, string order equals time order, e.g.
                // 09:05:00 sorts before 10:00:00.
                var ev = new Events
                {
                    BoxId = boxId,
                    Event = eventName,
                    Connector = connector,
                    Timestamp = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                };
                db.Events.Add(ev);
                // SaveChanges inserts the row and fills ev.Id with the value the database
                // assigned, so the returned event already carries its key.
                db.SaveChanges();
                return ev;
            }
        }

        // Nothing when the box has no such transaction.
        public Transactions GetTransactionInfo(long transactionId, string boxId)
        {
            using (var db = new puntsContext())
            {
                return db.Transactions.AsNoTracking().FirstOrDefault(t => t.TransactionId == transactionId && t.BoxId == boxId);
            }
        }

        // Inserts or updates by (TransactionId, BoxId). A From, To or Tag left empty keeps the stored one.
        public void UpdateTransaction(Transactions tx)
        {
            using (var db = new puntsContext())
            {
                // Loaded with tracking, unlike the reads, so the assignments below are what
                // SaveChanges turns into an UPDATE.
                var row = db.Transactions.FirstOrDefault(t => t.TransactionId == tx.TransactionId && t.BoxId == tx.BoxId);
                if (row == null)
                {
                    // No row with this TransactionId and BoxId yet: the given object is inserted
                    // as it stands, nulls included.
                    db.Transactions.Add(tx);
                }
                else
                {
                    row.Connector = tx.Connector;
                    // Connector and Energy are always overwritten, even with 0; an update carrying
                    // only To and Energy keeps the saved start and tag but takes whatever
                    // connector tx holds.
                    row.Energy = tx.Energy;
                    row.Tag = tx.Tag ?? row.Tag;
                    row.From = tx.From ?? row.From;
                    row.To = tx.To ?? row.To;
                }
                db.SaveChanges();
            }
        }

        public void AddMeterValue(MeterValues mv)
        {
            using (var db = new puntsContext())
            {
                // EventId is the key and is never generated, so mv must carry its event's id, such
                // as the one SetEvent returns; reusing an EventId makes SaveChanges fail with a
                // key violation.
                db.MeterValues.Add(mv);
                db.SaveChanges();
            }
        }

        public void AddConnectorState(ConnectorsState cs)
        {
            using (var db = new puntsContext())
            {
                // Same rule as AddMeterValue: cs.EventId must be set and not yet used in
                // ConnectorsState.
                db.ConnectorsState.Add(cs);
                db.SaveChanges();
            }
        }

        public async Task UpdatePointFirmwareVersion(string boxId, string firmware)
        {
            using (var db = new puntsContext())
            {
                // One UPDATE sent straight to the database, with no entities loaded and no
                // SaveChanges; BoxId is unique in Points, so at most one row changes, and an
                // unknown BoxId changes none without error.
                await db.Points.Where(p => p.BoxId == boxId).ExecuteUpdateAsync(s => s.SetProperty(p => p.Firmware, firmware));
            }
        }

        // Toroidal is stored as 1 or 0 on every connector of the point.
        public async Task UpdatePointToroidal(string boxId, bool toroidal)
        {
            // A plain int local goes into the query as a parameter; GetToroidals counts the rows
            // where this is 1.
            int value = toroidal ? 1 : 0;
            using (var db = new puntsContext())
            {
                await db.Connectors.Where(c => c.BoxId == boxId).ExecuteUpdateAsync(s => s.SetProperty(c => c.Toroidal, value));
            }
        }

        // Lowest and highest set points of all connectors; nothing when there are no connectors.
        public int? GetConnectorsMinCurrentSetPoint()
        {
            using (var db = new puntsContext())
            {
                // The cast to int? makes Min give null on an empty table instead of throwing;
                // setpoints 6 and 10 give 6, taken over every connector of every box.
                return db.Connectors.Min(c => (int?)c.MinCurrentSetpoint);
            }
        }

        public int? GetConnectorsMaxCurrentSetPoint()
        {
            using (var db = new puntsContext())
            {
                // Same shape: null on an empty table, otherwise the largest MaxCurrentSetpoint
                // across all boxes.
                return db.Connectors.Max(c => (int?)c.MaxCurrentSetpoint);
            }
        }

        public int GetToroidals()
        {
            using (var db = new puntsContext())
            {
                // Counts across the whole table; one point with three connectors set by
                // UpdatePointToroidal with true adds 3.
                return db.Connectors.Count(c => c.Toroidal == 1);
            }
        }

        public List<EnergyAnalyzers> GetAllEnergyAnalyzers(int installationId)
        {
            using (var db = new puntsContext())
            {
                return db.EnergyAnalyzers.AsNoTracking().Where(e => e.InstallationId == installationId).OrderBy(e => e.Id).ToList();
            }
        }

        public List<EnergyAnalyzers> GetEnergyAnalyzersByType(int installationId, string type)
        {
            using (var db = new puntsContext())
            {
                return db.EnergyAnalyzers.AsNoTracking().Where(e => e.InstallationId == installationId && e.Type == type)
                    .OrderBy(e => e.Id).ToList();
            }
        }

        public List<Galroros> GetInstallationGalroros(int installationId)
        {
            using (var db = new puntsContext())
            {
                // No OrderBy, so the rows come in whatever order SQLite returns them.
                return db.Galroros.AsNoTracking().Where(g => g.InstallationId == installationId).ToList();
            }
        }
    }
}

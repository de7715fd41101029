/*
 * Integration tests that point the shared SQLite connection string at a fresh temporary database
 * file, migrate it, drive DbStore and DbManteinance, then read rows back through puntsContext.
 * xUnit builds a new instance of the class for each test, so each test gets its own file. The
 * constructor sets the static values before migrating, and Dispose clears pools before deleting
 * the file. Seed, Point and Plug build the rows that the queries run against.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using DataStore.Models;
using Microsoft.Data.Sqlite;
using Xunit;

namespace DataStore.Tests
{
    // One class: puntsContext.SqliteConnectionString and DbIntegrity.InstallationId are static.
    public class DataStoreTests : IDisposable
    {
        /// <summary>
        /// The GUID in the name keeps each test's file apart from every other.
        /// </summary>
        private readonly string file = Path.Combine(Path.GetTempPath(), $"punts-{Guid.NewGuid():N}.db");

        public DataStoreTests()
        {
            // Set before Migrate and before any context is created, so that the migration and
            // every later context in the test use this file.
            puntsContext.SqliteConnectionString = $"Data Source={file}";
            DbIntegrity.InstallationId = 1;
            // An empty file, so Migrate starts from a new database.
            File.Create(file).Dispose();
            new DbMigrations().Migrate();
        }

        public void Dispose()
        {
            // Pooled connections can hold the file open, so they are cleared before File.Delete.
            SqliteConnection.ClearAllPools();
            File.Delete(file);
        }

        // Saved one by one, in the order given (the model knows no foreign keys).
        private static void Seed(params object[] rows)
        {
            using (var db = new puntsContext())
            {
                foreach (var row in rows)
                {
                    db.Add(row);
                    // Saving each row on its own also fills generated keys on the seeded objects,
                    // which ClearBeforeRemovesOldRowsOnly reads back.
                    db.SaveChanges();
                }
            }
        }

        /// <summary>
        /// The channel argument is the value GetConnectorsStatusInChannel filters on.
        /// </summary>
        private static Points Point(int id, string box, int channel) => new Points
        {
            Id = id, BoxId = box, InstallationId = 1, Address = id, Channel = channel, Protocol = "DORRERIX",
            PollingInterval = 1000, MaxBoxCurrent = 32, Enabled = true
        };

        private static Connectors Plug(string box, int id, int min, int max) => new Connectors
        {
            BoxId = box, ConnectorId = id, Name = $"{box}-{id}", Connection = "R", MinCurrentSetpoint = min, MaxCurrentSetpoint = max
        };

        [Fact]
        public void MigrateOnNewFileThenAgainKeepsData()
        {
            Seed(new Installations { InstallationId = 1, Name = "Site", Power = 63, MinFixedPower = 0, Connection = "TRIPHASIC", MaxPowerFactor = 100, MinPowerFactor = 10 });

            // This is a second Migrate on a populated file, and the seeded installation must
            // survive it.
            new DbMigrations().Migrate();

            // A null argument returns every installation, and 1 returns installation 1; both give
            // the single seeded row.
            var inst = Assert.Single(new DbStore().GetInstallations(null));
            Assert.Equal("Site", inst.Name);
            Assert.Null(inst.LimitPower);
            Assert.Equal(1, new DbStore().GetInstallations(1).Count);
            using (var db = new puntsContext())
            {
                Assert.Equal(1, Assert.Single(db.UserSetups.ToList()).InstallationId);
            }
        }

        [Fact]
        public void TransactionUpdatedTwiceByTransactionAndBox()
        {
            var store = new DbStore();
            store.UpdateTransaction(new Transactions { TransactionId = 7, BoxId = "CP1", Connector = 1, Tag = "T1", From = "2026-01-01 10:00:00", Energy = 0 });
            store.UpdateTransaction(new Transactions { TransactionId = 7, BoxId = "CP2", Connector = 2, Tag = "T2", From = "2026-01-01 11:00:00", Energy = 5 });
            // This update has no Tag or From. The CP1 row keeps T1 and its start time while To and
            // Energy change, and CP2 stays at 5, so rows are matched by TransactionId and BoxId
            // together.
            store.UpdateTransaction(new Transactions { TransactionId = 7, BoxId = "CP1", Connector = 1, To = "2026-01-01 12:00:00", Energy = 1500 });

            var tx = store.GetTransactionInfo(7u, "CP1");
            Assert.Equal(("T1", "2026-01-01 10:00:00", "2026-01-01 12:00:00", 1500), (tx.Tag, tx.From, tx.To, tx.Energy));
            Assert.Equal(5, store.GetTransactionInfo(7u, "CP2").Energy);
            // An unknown transaction id gives null.
            Assert.Null(store.GetTransactionInfo(8u, "CP1"));
        }

        [Fact]
        public void ClearBeforeRemovesOldRowsOnly()
        {
            // This time is ten days back, written as the same text format the timestamps use, so
            // it falls before the one-day cutoff.
            string old = DateTime.Now.AddDays(-10).ToString("yyyy-MM-dd HH:mm:ss");
            var store = new DbStore();
            var oldEv = new Events { BoxId = "CP1", Event = "METER_VALUES", Connector = 1, Timestamp = old };
            Seed(oldEv, new Transactions { TransactionId = 1, BoxId = "CP1", Connector = 1, From = old, To = old });
            // The id is read after Seed, once SaveChanges has set it.
            int oldId = oldEv.Id;
            var fresh = store.SetEvent("CP1", "STATUS_NOTIFICATION", 1);
            store.AddMeterValue(new MeterValues { EventId = oldId, BoxId = "CP1", Connector = 1, TransactionId = 1, Power = 7.5f, Energy = 10, Timestamp = old });
            store.AddConnectorState(new ConnectorsState { EventId = oldId, BoxId = "CP1", Connector = 1, Status = "Charging", ErrorCode = "NoError" });
            store.AddConnectorState(new ConnectorsState { EventId = fresh.Id, BoxId = "CP1", Connector = 1, Status = "Available", ErrorCode = "NoError" });
            // Transaction 2 starts now with no end, and it is the only transaction expected to
            // remain.
            store.UpdateTransaction(new Transactions { TransactionId = 2, BoxId = "CP1", Connector = 1, From = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") });

            new DbManteinance().ClearBefore(DateTime.Now.AddDays(-1));

            using (var db = new puntsContext())
            {
                // Only rows tied to the fresh event or the open transaction are expected to be
                // left. The meter value and the Charging state point at the old event.
                Assert.Equal(fresh.Id, Assert.Single(db.Events.ToList()).Id);
                Assert.Empty(db.MeterValues.ToList());
                Assert.Equal(fresh.Id, Assert.Single(db.ConnectorsState.ToList()).EventId);
                Assert.Equal(2, Assert.Single(db.Transactions.ToList()).TransactionId);
            }
        }

        [Fact]
        public void ConnectorStatusAllAndPerChannel()
        {
            Seed(new Installations { InstallationId = 1, Name = "Site", Power = 63, Connection = "TRIPHASIC" },
                 Point(1, "CP1", 0), Point(2, "CP2", 1),
                 Plug("CP1", 1, 6, 16), Plug("CP1", 2, 6, 16), Plug("CP2", 1, 8, 32));
            var store = new DbStore();
            var ev = store.SetEvent("CP2", "STATUS_NOTIFICATION", 1);
            store.AddConnectorState(new ConnectorsState { EventId = ev.Id, BoxId = "CP2", Connector = 1, Status = "Charging", ErrorCode = "NoError" });
            // This is a second status for the same connector, so the later Finishing status is the
            // one expected.
            ev = store.SetEvent("CP2", "STATUS_NOTIFICATION", 1);
            store.AddConnectorState(new ConnectorsState { EventId = ev.Id, BoxId = "CP2", Connector = 1, Status = "Finishing", ErrorCode = "NoError" });

            var all = store.GetAllConnectorsStatus();
            // Connectors with no state are listed with an empty status, in order of box and then
            // connector.
            Assert.Equal(new[] { "CP1/1/", "CP1/2/", "CP2/1/Finishing" }, all.Select(c => $"{c.BoxId}/{c.Connector}/{c.Status}"));
            var ch1 = Assert.Single(store.GetConnectorsStatusInChannel(1));
            // ev now holds the second event, so the timestamp comes from the latest status.
            Assert.Equal(("CP2", "Finishing", ev.Timestamp), (ch1.BoxId, ch1.Status, ch1.Timestamp));
            // 6 is the lowest MinCurrentSetpoint of the three plugs, and 32 is the highest
            // MaxCurrentSetpoint.
            Assert.Equal((6, 32), (store.GetConnectorsMinCurrentSetPoint(), store.GetConnectorsMaxCurrentSetPoint()));
        }

        // The program writes from its threads while pages, reports and its other threads read.
        [Fact]
        public void WritesWaitForReadersInsteadOfFailing()
        {
            Seed(new Installations { InstallationId = 1, Name = "Site", Power = 63, Connection = "TRIPHASIC" }, Point(1, "CP1", 0));
            var store = new DbStore();
            var done = false;
            var reader = Task.Run(() =>
            {
                // Each pass opens a new context and reads every event until the test thread sets
                // the flag.
                while (!Volatile.Read(ref done))
                    using (var db = new puntsContext())
                        db.Events.ToList();
            });
            try
            {
                for (int i = 0; i < 1000; i++)
                {
                    store.SetEvent("CP1", "METER_VALUES", 1);
                    // The passes with i = 0, 100, … 900 also wait on a firmware update, ten in
                    // all.
                    if (i % 100 == 0)
                        store.UpdatePointFirmwareVersion("CP1", $"1.{i}").Wait();
                }
            }
            finally
            {
                // This runs in finally, so the reader stops and is joined even if a write throws.
                Volatile.Write(ref done, true);
                reader.Wait();
            }
            using (var db = new puntsContext())
                Assert.Equal(1000, db.Events.Count());
        }

        [Fact]
        public void SetPointsAreNothingWithoutConnectors()
        {
            // With no connectors seeded, both set-point queries return null rather than zero.
            Assert.Null(new DbStore().GetConnectorsMinCurrentSetPoint());
            Assert.Null(new DbStore().GetConnectorsMaxCurrentSetPoint());
        }
    }
}

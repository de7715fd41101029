/*
 * Entity Framework Core context for the SQLite file. Each DbSet maps one entity, and
 * OnModelCreating sets composite and caller-supplied keys plus one keyless view. OnConfiguring
 * opens the file from the static connection string and adds an interceptor that sets SQLite's busy
 * timeout on each connection it opens. The shown code creates instances with the parameterless
 * constructor, so the static string must be set before the first context is used.
 */
using System.Data.Common;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Data.Sqlite;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Diagnostics;

namespace DataStore.Models
{
    public partial class puntsContext : DbContext
    {
        // Set at start from DbConnectionString:linux|windows, e.g. "Data Source=/var/lib/galroro/punts.db".
        public static string SqliteConnectionString { get; set; }

        public puntsContext()
        {
        }

        public puntsContext(DbContextOptions<puntsContext> options)
            : base(options)
        {
        }

        public virtual DbSet<Installations> Installations { get; set; }
        public virtual DbSet<Points> Points { get; set; }
        public virtual DbSet<Connectors> Connectors { get; set; }
        public virtual DbSet<Events> Events { get; set; }
        public virtual DbSet<Transactions> Transactions { get; set; }
        public virtual DbSet<MeterValues> MeterValues { get; set; }
        public virtual DbSet<ConnectorsState> ConnectorsState { get; set; }
        public virtual DbSet<ConnectorStatus> ConnectorStatus { get; set; }
        public virtual DbSet<EnergyAnalyzers> EnergyAnalyzers { get; set; }
        public virtual DbSet<Galroros> Galroros { get; set; }
        public virtual DbSet<UserSetups> UserSetups { get; set; }

        protected override void OnConfiguring(DbContextOptionsBuilder optionsBuilder)
        {
            // When the options constructor already chose a provider, IsConfigured is true, and
            // neither the static connection string nor the interceptor is added.
            if (!optionsBuilder.IsConfigured)
            {
                optionsBuilder.UseSqlite(SqliteConnectionString).AddInterceptors(new BusyTimeout());
            }
        }

        // The program writes from timer, serial and websocket threads while others read. SQLite takes
        // one writer at a time and commits only when no reader holds the file, and the provider
        // retries a busy statement only at its start: so SQLite itself waits for the lock, as long as
        // a command may.
        private sealed class BusyTimeout : DbConnectionInterceptor
        {
            public override void ConnectionOpened(DbConnection connection, ConnectionEndEventData eventData)
            {
                // The interceptor is registered only together with UseSqlite, so the connections
                // it sees are SqliteConnection and the cast holds.
                var sqlite = (SqliteConnection)connection;
                // DefaultTimeout is in seconds (30 unless the connection string sets Default
                // Timeout), while sqlite3_busy_timeout takes milliseconds; 30 becomes 30000, so a
                // locked file is retried inside SQLite for up to 30 s.
                SQLitePCL.raw.sqlite3_busy_timeout(sqlite.Handle, sqlite.DefaultTimeout * 1000);
            }

            public override Task ConnectionOpenedAsync(DbConnection connection, ConnectionEndEventData eventData, CancellationToken cancellationToken)
            {
                ConnectionOpened(connection, eventData);
                return Task.CompletedTask;
            }
        }

        /// <summary>
        /// Events is not configured here, so conventions apply: its int Id is the key and is
        /// assigned on insert.
        /// </summary>
        protected override void OnModelCreating(ModelBuilder modelBuilder)
        {
            modelBuilder.Entity<Installations>(entity =>
            {
                entity.HasKey(e => e.InstallationId);
                entity.Property(e => e.InstallationId).ValueGeneratedNever();
            });

            modelBuilder.Entity<Points>(entity =>
            {
                entity.Property(e => e.Id).ValueGeneratedNever();
                // A second point with the same BoxId fails on insert, which lets
                // UpdatePointFirmwareVersion address one point by BoxId.
                entity.HasIndex(e => e.BoxId).IsUnique();
            });

            modelBuilder.Entity<Connectors>(entity => entity.HasKey(e => new { e.BoxId, e.ConnectorId }));

            // The same TransactionId may exist at several boxes, so lookups and updates match both
            // columns.
            modelBuilder.Entity<Transactions>(entity => entity.HasKey(e => new { e.TransactionId, e.BoxId }));

            modelBuilder.Entity<MeterValues>(entity =>
            {
                entity.HasKey(e => e.EventId);
                entity.Property(e => e.EventId).ValueGeneratedNever();
            });

            modelBuilder.Entity<ConnectorsState>(entity =>
            {
                entity.HasKey(e => e.EventId);
                entity.Property(e => e.EventId).ValueGeneratedNever();
            });

            modelBuilder.Entity<ConnectorStatus>(entity =>
            {
                // With no key and mapped as a view, these rows can only be queried; SaveChanges
                // cannot insert or update them.
                entity.HasNoKey();
                entity.ToView("ConnectorStatus");
            });

            modelBuilder.Entity<EnergyAnalyzers>(entity => entity.Property(e => e.Id).ValueGeneratedNever());

            modelBuilder.Entity<Galroros>(entity => entity.HasKey(e => new { e.InstallationId, e.Ip }));

            modelBuilder.Entity<UserSetups>(entity =>
            {
                entity.HasKey(e => e.InstallationId);
                entity.Property(e => e.InstallationId).ValueGeneratedNever();
            });
        }
    }
}

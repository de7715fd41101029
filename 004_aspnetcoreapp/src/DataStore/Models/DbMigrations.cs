using Microsoft.EntityFrameworkCore;

namespace DataStore.Models
{
    /// <summary>
    /// Runs at every start before anything reads: creates what a new database file lacks and
    /// leaves existing tables and rows as they are. Enum values are stored as their names.
    /// </summary>
    public class DbMigrations
    {
        /// <summary>schema.sql, embedded in this assembly.</summary>
        private static readonly string Schema = new System.IO.StreamReader(
            typeof(DbMigrations).Assembly.GetManifestResourceStream("DataStore.schema.sql")).ReadToEnd();

        public DbMigrations()
        {
        }

        public void Migrate()
        {
            using (var db = new puntsContext())
            using (var tx = db.Database.BeginTransaction())
            {
                db.Database.ExecuteSqlRaw(Schema);
                DbIntegrity.Ensure(db);
                tx.Commit();
            }
        }
    }
}

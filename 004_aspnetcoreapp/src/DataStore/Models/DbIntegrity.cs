using Microsoft.EntityFrameworkCore;

namespace DataStore.Models
{
    /// <summary>
    /// The installation this database serves (appSettings:installationId). Migrate makes sure
    /// that installation has its UserSetups row, which the user settings are read from.
    /// </summary>
    public static class DbIntegrity
    {
        public static int InstallationId { get; set; }

        internal static void Ensure(puntsContext db)
        {
            if (InstallationId == 0) return;
            db.Database.ExecuteSql($"INSERT OR IGNORE INTO UserSetups (InstallationId) VALUES ({InstallationId})");
        }
    }
}

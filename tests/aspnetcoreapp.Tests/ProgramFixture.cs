using System;
using System.Collections.Generic;
using System.IO;
using DataStore.Models;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Configuration;

namespace aspnetcoreapp.Tests
{
    /// <summary>
    /// The program with its shipped settings, started once through the real Startup and
    /// GalroroWorker, on a database made from schema.sql with two OCPP-J charge points on channels
    /// 0 and 1, and no serial ports.
    /// </summary>
    public class ProgramFixture : WebApplicationFactory<Program>
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "em-web-" + Guid.NewGuid().ToString("N"));

        public ProgramFixture()
        {
            Directory.CreateDirectory(Folder);
            using var db = new SqliteConnection($"Data Source={Folder}/punts.db");
            db.Open();
            using var cmd = db.CreateCommand();
            cmd.CommandText = new StreamReader(typeof(DbMigrations).Assembly.GetManifestResourceStream("DataStore.schema.sql")).ReadToEnd() + @"
INSERT INTO Installations VALUES (1, 'Test site', 63, 50, 0, 'TRIPHASIC', 100, 10);
INSERT INTO Points (Id, BoxId, InstallationId, Address, Channel, Protocol, PollingInterval, MaxBoxCurrent) VALUES
 (1, 'BOXA', 1, 0, 0, 'DORRERIX', 2500, 32), (2, 'BOXB', 1, 0, 1, 'DORRERIX', 2500, 32);
INSERT INTO Connectors VALUES ('BOXA', 1, 'BOXA-1', 'R', 6, 32, 0), ('BOXB', 1, 'BOXB-1', 'S', 6, 32, 0);";
            cmd.ExecuteNonQuery();
        }

        protected override void ConfigureWebHost(IWebHostBuilder builder)
        {
            builder.UseEnvironment("Production"); // as the program starts: errors go to the Error page
            builder.ConfigureAppConfiguration(config => config.AddInMemoryCollection(new Dictionary<string, string>
            {
                ["DbConnectionString:linux"] = $"Data Source={Folder}/punts.db",
                ["Logger:linux"] = Folder + "/logs/${shortdate}.log",
                ["FirmwarePath:linux"] = Folder,
                ["statistics:reportPathLinux"] = Folder,
                ["SerialServer:linux"] = "",
            }));
        }
    }
}

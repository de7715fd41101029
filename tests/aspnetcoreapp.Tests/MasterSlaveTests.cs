/*
 * Drives the program in master mode through its HTTP endpoints and checks both the rendered master
 * page and the static InstallationsManager state the requests change. MasterProgramFixture adds
 * slave rows and a second installation to the database that ProgramFixture builds, and sets
 * MasterSlave:IsMaster. Status and parameter messages are posted as JSON through RequestManager
 * and answered with an NPResponse. The tests in this class share one running program and its
 * static state. The parameters test therefore makes installation 2 current only inside a try block
 * and restores the previous installation afterwards.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using BriroRo;
using DataStore.Models;
using MasterSlaveInterface;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Data.Sqlite;
using Microsoft.Extensions.Configuration;
using Xunit;

// Each fixture starts the program, whose state is static (InstallationsManager, puntsContext):
// test classes run one after the other.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace aspnetcoreapp.Tests
{
    /// <summary>
    /// The program in master mode: installation 1 shares its power between slaves 127.0.0.2 (32 A)
    /// and 127.0.0.3 (16 A). Installation 2 (40 A, one OCPP-J point on R) stands for a slave.
    /// </summary>
    public class MasterProgramFixture : ProgramFixture
    {
        public MasterProgramFixture()
        {
            // The base constructor has already run, so the folder exists and schema.sql has
            // created the tables these rows go into.
            using var db = new SqliteConnection($"Data Source={Folder}/punts.db");
            db.Open();
            using var cmd = db.CreateCommand();
            // The two Galroros rows belong to installation 1, which makes it the master
            // installation with two configured slaves.
            cmd.CommandText = @"
INSERT INTO Galroros VALUES (1, '127.0.0.2', 5102, 32, 6), (1, '127.0.0.3', 5103, 16, 6);
INSERT INTO Installations VALUES (2, 'Slave site', 40, 40, 10, 'TRIPHASIC', 100, 10);
INSERT INTO Points (Id, BoxId, InstallationId, Address, Channel, Protocol, PollingInterval, MaxBoxCurrent) VALUES (3, 'SLAVEA', 2, 0, 0, 'DORRERIX', 2500, 32);
INSERT INTO Connectors VALUES ('SLAVEA', 1, 'SLAVEA-1', 'R', 6, 32, 0);";
            cmd.ExecuteNonQuery();
        }

        protected override void ConfigureWebHost(IWebHostBuilder builder)
        {
            base.ConfigureWebHost(builder);
            // This is added after the base settings, so master mode is switched on while the
            // database, log and path settings are kept.
            builder.ConfigureAppConfiguration(config => config.AddInMemoryCollection(new Dictionary<string, string> { ["MasterSlave:IsMaster"] = "true" }));
        }
    }

    public class MasterSlaveTests : IClassFixture<MasterProgramFixture>
    {
        private readonly HttpClient _client;

        public MasterSlaveTests(MasterProgramFixture program)
        {
            // The first CreateClient starts the host, so it reads the database already filled by
            // the constructors.
            _client = program.CreateClient();
        }

        // As the other program posts it: RequestManager, Newtonsoft.
        private Task<NPResponse> Post(string path, object body) =>
            new RequestManager().PostJsonAsync<NPResponse>(_client, _client.BaseAddress + path, body);

        [Fact]
        public async Task SlaveStatus_IsKeptByIpAndShownOnTheMasterPage()
        {
            var reply = await Post("api/galrorostatus", new GalroroStatus
            {
                Ip = "127.0.0.2", TotalPoints = 3, PointsOnCharge = 1, MaxPower = 40, GrantedPower = 30, ConsumedPower = 12.5f,
                Status = GalroroStatus.SLAVE_STATUS.RUNNING
            });
            Assert.True(reply.Success);
            // The status must be stored on the slave object held in the master installation's
            // list, not only acknowledged.
            var slave = InstallationsManager.MasterInstallations[1].GalroroSlaves.Single(s => s.Setup.Ip == "127.0.0.2");
            Assert.Equal(GalroroStatus.SLAVE_STATUS.RUNNING, slave.State.Status);
            Assert.Equal(12.5f, slave.State.ConsumedPower);

            // An IP with no Galroros row is refused, with Success false rather than an HTTP error.
            Assert.False((await Post("api/galrorostatus", new GalroroStatus { Ip = "127.0.0.9" })).Success);

            string page = await _client.GetStringAsync("/");
            // The setup cells appear in the row's column order: IP, port, 32 and 6.
            Assert.Contains("<td>127.0.0.2</td><td>5102</td><td>32</td><td>6</td>", page);
            Assert.Contains("<td>RUNNING</td>", page);
            Assert.Contains("<td>12.5</td>", page);
        }

        [Fact]
        public async Task MasterPageForm_SetsTheBuildingPower()
        {
            string form = await _client.GetStringAsync("/");
            // The hidden antiforgery token is taken from the form. Posting without it would be
            // rejected. The client keeps the matching cookie from this GET.
            string token = Regex.Match(form, "name=\"__RequestVerificationToken\" type=\"hidden\" value=\"([^\"]+)\"").Groups[1].Value;
            var post = await _client.PostAsync("/", new FormUrlEncodedContent(new Dictionary<string, string>
            {
                ["building"] = "12.5", ["__RequestVerificationToken"] = token
            }));
            post.EnsureSuccessStatusCode();
            Assert.Equal(12.5f, InstallationsManager.MasterInstallations[1].BuildingPower);

            // The same token is reused for a second post with an unparsable value.
            post = await _client.PostAsync("/", new FormUrlEncodedContent(new Dictionary<string, string>
            {
                ["building"] = "twelve", ["__RequestVerificationToken"] = token
            }));
            post.EnsureSuccessStatusCode();
            // Bad input still returns 200 and re-renders the page with the message, and the
            // earlier 12.5 stays in place.
            Assert.Contains("The building power must be a number.", await post.Content.ReadAsStringAsync());
            Assert.Equal(12.5f, InstallationsManager.MasterInstallations[1].BuildingPower);
        }

        [Fact]
        public async Task Parameters_EndTheMasterTimeoutAndLimitTheSlavesBalancers()
        {
            // Installation 2 is loaded from the database and registered as the current
            // installation, so the parameters message is handled as if this program were that
            // slave.
            var slave = new Installation(new DbStore().GetInstallations(2)[0]);
            InstallationsManager.Installations[2] = slave;
            int master = InstallationsManager.CurrentInstallation;
            InstallationsManager.CurrentInstallation = 2;
            try
            {
                // The flag is set first, so the assertion below shows that the request is what
                // clears it.
                slave.MasterInTimeout = true;
                var reply = await Post("api/galroroparameters", new GalroroParameters { Ip = "127.0.0.2", NominalPower = 25, UnusedPower = 0 });
                Assert.True(reply.Success);
                Assert.False(slave.MasterInTimeout);
                // 40 A limit, 25 A granted: 15 A count as building.
                Assert.Equal(15f, slave.Balancers[IInstallation.PHASES.PHASE1].BuildingPower);
            }
            finally
            {
                // Installation 1 is made current again so later tests in this class see the
                // master. The entry added under key 2 stays in place.
                InstallationsManager.CurrentInstallation = master;
            }
        }
    }
}

/*
 * Fetches the pages of the program that ProgramFixture starts, with installation 'Test site' and
 * points BOXA on channel 0 and BOXB on channel 1. Each test checks the returned HTML or the static
 * balancer state that a form post changes.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using BriroRo;
using Xunit;

namespace aspnetcoreapp.Tests
{
    public class PagesTests : IClassFixture<ProgramFixture>
    {
        private readonly ProgramFixture _program;
        private readonly HttpClient _client;

        public PagesTests(ProgramFixture program)
        {
            _program = program;
            _client = program.CreateClient();
        }

        [Fact]
        public async Task Dashboard_ListsTheInstallationsChargePoints()
        {
            string page = await _client.GetStringAsync("/");
            Assert.Contains("Test site", page);
            // Both figures come from the Installations row: 63 and 50.
            Assert.Contains("Power 63 A, limit 50 A", page);
            Assert.Contains("BOXA-1", page);
            Assert.Contains("BOXB-1", page);
        }

        [Fact]
        public async Task ChannelHandler_ShowsOnlyThatChannel()
        {
            // Channel 1 holds only BOXB, so BOXA's cell must be absent.
            string page = await _client.GetStringAsync("/?handler=Channel&id=1");
            Assert.Contains("<td>BOXB</td>", page);
            Assert.DoesNotContain("<td>BOXA</td>", page);
        }

        [Fact]
        public async Task BalancerForm_ForcesBuildingPowerAndTurnsBalancingOn()
        {
            string form = await _client.GetStringAsync("/Balancer");
            string token = Regex.Match(form, "name=\"__RequestVerificationToken\" type=\"hidden\" value=\"([^\"]+)\"").Groups[1].Value;
            // The balancers are taken once, and the assertions after each post read these same
            // entries.
            var balancers = InstallationsManager.Installations[InstallationsManager.CurrentInstallation].Balancers.Values;

            // setBuilding forces 12.5 onto every balancer and leaves balancing off.
            var post = await _client.PostAsync("/Balancer", new FormUrlEncodedContent(new Dictionary<string, string>
            {
                ["building"] = "12.5", ["setBuilding"] = "active", ["__RequestVerificationToken"] = token
            }));
            post.EnsureSuccessStatusCode();
            Assert.All(balancers, b => Assert.Equal(12.5f, b.BuildingPower));
            Assert.DoesNotContain(balancers, b => b.CanBalance);

            // enableBalancer turns balancing on. The building value 0 sent with it does not
            // replace the forced 12.5, as the final assertion checks.
            post = await _client.PostAsync("/Balancer", new FormUrlEncodedContent(new Dictionary<string, string>
            {
                ["building"] = "0", ["enableBalancer"] = "active", ["__RequestVerificationToken"] = token
            }));
            post.EnsureSuccessStatusCode();
            Assert.All(balancers, b => Assert.True(b.CanBalance));
            Assert.All(balancers, b => Assert.Equal(12.5f, b.BuildingPower));
        }

        [Fact]
        public async Task About_ShowsTheVersions()
        {
            // The firmware version is parsed from the VER[...] part of this text, so the page is
            // expected to show 2.31.
            Versions.SetSTMVersion("EM TS[20261215101010] VER[2.31]");
            string page = await _client.GetStringAsync("/About");
            Assert.Contains(Versions.EMVersion, page);
            Assert.Contains("STM firmware: 2.31", page);
            Assert.Contains("Application version: " + Common.AppVersion, page);
        }
    }
}

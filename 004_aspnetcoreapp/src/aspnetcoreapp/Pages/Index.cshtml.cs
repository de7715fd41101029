/*
 * Page model for the main dashboard of the current installation. OnGet shows every charge point
 * and every connector status. OnGetChannel, reached with the handler name Channel, narrows both to
 * one channel and records it in ViewChannel, where -1 means all channels. Installation details and
 * connector statuses come from a new DbStore on each request, while charge points come from the
 * in-memory installation.
 */
using System.Collections.Generic;
using BriroRo;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.Extensions.Logging;
using DataStore.Models;
using System.Dynamic;
using System.Linq;

namespace aspnetcoreapp.Pages
{
    public class IndexModel : PageModel
    {
        private readonly ILogger<IndexModel> _logger;
        public List<ConnectorStatus> Connectors { get; set; }
        public List<ChargePoint> ViewPoints { get; set; }
        public Installations Installation { get; set; }

        public int ViewChannel { get; set; }

        public IndexModel(ILogger<IndexModel> logger)
        {
            _logger = logger;
        }

        public void OnGet()
        {
            DbStore store = new DbStore();
            ViewChannel = -1;
            Common.Log.Info("Installation " + InstallationsManager.Installations[InstallationsManager.CurrentInstallation].Setup.Name);
            Installation = store.GetInstallation(InstallationsManager.CurrentInstallation);
            ViewPoints = InstallationsManager.Installations[InstallationsManager.CurrentInstallation].CPManager.ChargePoints.Values.ToList();
            Connectors = store.GetAllConnectorsStatus();
        }

        public void OnGetChannel(int id)
        {
            DbStore store = new DbStore();
            ViewChannel = id;

            Common.Log.Info("Installation " + InstallationsManager.Installations[InstallationsManager.CurrentInstallation].Setup.Name);
            Installation = store.GetInstallation(InstallationsManager.CurrentInstallation);

            // Filters on each charge point's Setup.Channel; an id that no charge point uses gives
            // an empty list, not an error.
            ViewPoints = (from x in InstallationsManager.Installations[InstallationsManager.CurrentInstallation].CPManager.ChargePoints.Values
                          where x.Setup.Channel == id
                          select x).ToList();
            Connectors = store.GetConnectorsStatusInChannel(id);
        }

    }
}

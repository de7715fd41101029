/*
 * Page model for the master dashboard: it shows the master installation and its slaves and lets a
 * posted building power be set on the installation.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.Extensions.Logging;
using BriroRo;
using System.Collections.Generic;
using System.Linq;

namespace aspnetcoreapp.PagesMaster
{
    public class IndexModel : PageModel
    {
        private readonly ILogger<IndexModel> _logger;
        public MasterInstallation Installation { get; set; }
        public List<GalroroSlave> EManagers { get; set;}
        /// <summary>
        /// The installation and slave list are fetched here, so both are set for GET and POST
        /// alike; OnGet refreshes only the slave list.
        /// </summary>
        public IndexModel(ILogger<IndexModel> logger)
        {
            _logger = logger;
            Installation = InstallationsManager.MasterInstallations[InstallationsManager.CurrentInstallation];
            EManagers = Installation.GalroroSlaves.ToList();
        }

        public void OnGet()
        {
            EManagers = Installation.GalroroSlaves.ToList();
        }

        /// <summary>
        /// A non-numeric building value leaves BuildingPower unchanged and redisplays the page with
        /// an error.
        /// </summary>
        public IActionResult OnPost()
        {
            string building = Request.Form["building"];
            if (!float.TryParse(building, out float power))
            {
                ModelState.AddModelError("building", "The building power must be a number.");
                return Page();
            }
            Installation.BuildingPower = power;
            return Page();
        }
    }
}

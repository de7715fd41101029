/*
 * Page model that shows the current installation and lets a posted form act on every one of its
 * balancers.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using BriroRo;

namespace aspnetcoreapp.Pages
{
    public class BalancerModel : PageModel
    {
        public Installation Installation { get; set; }
        public void OnGet()
        {
            Installation = InstallationsManager.Installations[InstallationsManager.CurrentInstallation];
        }

        /// <summary>
        /// Each form field is compared with "active". When setBuilding is active, a building value
        /// that parses as a float is forced on each balancer, and a value that does not parse adds
        /// a model error. When enableBalancer is active, balancing is turned on for each balancer.
        /// With no balancers nothing changes. Installation is read again so the redisplayed page
        /// has it.
        /// </summary>
        public IActionResult OnPost()
        {
            string building = Request.Form["building"];
            foreach (Balancer balancer in InstallationsManager.Installations[InstallationsManager.CurrentInstallation].Balancers.Values)
            {
                if (Request.Form["setBuilding"] == "active")
                {
                    if (float.TryParse(building, out float power)) balancer.ForceBuildingPower(power);
                    else ModelState.AddModelError("building", "The building power must be a number.");
                }
                if (Request.Form["enableBalancer"] == "active")
                {
                    balancer.ForceCanBalance(true);
                }
            }
            Installation = InstallationsManager.Installations[InstallationsManager.CurrentInstallation];
            return Page();
        }
    }
}

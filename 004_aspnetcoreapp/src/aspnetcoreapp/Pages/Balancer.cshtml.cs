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

        public IActionResult OnPost()
        {
            string building = Request.Form["building"];
            foreach (Balancer balancer in InstallationsManager.Installations[InstallationsManager.CurrentInstallation].Balancers.Values)
            {
                if (Request.Form["setBuilding"] == "active")
                {
                    balancer.ForceBuildingPower(float.Parse(building));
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

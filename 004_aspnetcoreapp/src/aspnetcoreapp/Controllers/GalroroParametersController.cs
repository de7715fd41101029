using System.Linq;
using Microsoft.AspNetCore.Mvc;
using BriroRo;
using MasterSlaveInterface;

namespace aspnetcoreapp.Controllers
{
    /// <summary>
    /// On a slave: the master posts the current it grants (MasterInstallation.SendParametersToGalroros).
    /// It ends the master timeout and becomes each phase balancer's limit.
    /// </summary>
    [ApiController]
    [Route("api/galroroparameters")]
    public class GalroroParametersController : ControllerBase
    {
        [HttpPost]
        public NPResponse Post(GalroroParameters parameters)
        {
            Installation installation = InstallationsManager.Installations[InstallationsManager.CurrentInstallation];
            installation.MasterIsActive();
            foreach (BalancerMonophasic balancer in installation.Balancers.Values.OfType<BalancerMonophasic>())
            {
                balancer.RemoteSetMaxNominalPower(parameters.NominalPower);
            }
            return new NPResponse { Success = true, Message = "" };
        }
    }
}

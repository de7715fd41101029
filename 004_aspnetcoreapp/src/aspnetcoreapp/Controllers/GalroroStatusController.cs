using Microsoft.AspNetCore.Mvc;
using BriroRo;
using MasterSlaveInterface;

namespace aspnetcoreapp.Controllers
{
    /// <summary>
    /// On a master: a slave posts its status here (Installation.OnElapsedSecond). Slaves are
    /// known by their Ip; an unknown one gets Success false.
    /// </summary>
    [ApiController]
    [Route("api/galrorostatus")]
    public class GalroroStatusController : ControllerBase
    {
        [HttpPost]
        public NPResponse Post(GalroroStatus status)
        {
            bool known = InstallationsManager.MasterInstallations[InstallationsManager.CurrentInstallation].UpdateGalroroState(status);
            return new NPResponse { Success = known, Message = known ? "" : $"Unknown slave {status.Ip}" };
        }
    }
}

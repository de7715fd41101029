using System.Threading.Tasks;
using BriroRo;
using Microsoft.AspNetCore.Http;

namespace aspnetcoreapp
{
    /// <summary>
    /// Server side of OCPP 1.6-J for the charge points that connect to the program (Points with
    /// Address 0): the last path segment is the BoxId of a charge point of the current installation.
    /// </summary>
    public class SocketWare
    {
        private readonly RequestDelegate _next;

        public SocketWare(RequestDelegate next)
        {
            _next = next;
        }

        public async Task InvokeAsync(HttpContext context)
        {
            if (!context.WebSockets.IsWebSocketRequest)
            {
                await _next(context);
                return;
            }
            string boxId = context.Request.Path.Value.TrimEnd('/');
            boxId = boxId.Substring(boxId.LastIndexOf('/') + 1);
            if (!InstallationsManager.Installations.TryGetValue(InstallationsManager.CurrentInstallation, out Installation installation)
                || !installation.CPManager.ChargePoints.TryGetValue(boxId, out ChargePoint chargePoint))
            {
                context.Response.StatusCode = StatusCodes.Status404NotFound;
                return;
            }
            var ws = await context.WebSockets.AcceptWebSocketAsync("ocpp1.6");
            var client = new OCPPChargePointClient(ws);
            chargePoint.SetOCPPChannel(client);
            await client.Receive();
        }
    }
}

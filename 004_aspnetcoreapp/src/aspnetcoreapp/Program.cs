/*
 * Entry point: builds the host with the GalroroWorker hosted service and Startup, wraps the
 * SignalR hub context in a Notifier kept in Common.RTNotifier, then runs the host.
 */
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.AspNetCore.SignalR;
using BriroRo;
using GalroroWeb;

namespace aspnetcoreapp
{
    public class Program
    {
        public static void Main(string[] args)
        {
            var host = CreateHostBuilder(args).Build();

            // Done between Build and Run so the notifier is set before any hosted service starts.
            var notifierService = host.Services.GetService(typeof(IHubContext<GalroroHub>));
            var singleton = new BriroRo.Notifier((IHubContext<GalroroHub>)notifierService);

            Common.RTNotifier = singleton;

            host.Run();
        }

        public static IHostBuilder CreateHostBuilder(string[] args) =>


      Host.CreateDefaultBuilder(args).ConfigureServices(
        (hostContext, services) =>
        {
          services.AddHostedService<GalroroWorker>();
          // Makes the worker resolvable by its own type; the host runs the instance registered
          // through AddHostedService.
          services.AddSingleton<GalroroWorker>();
        }
        )

          .ConfigureWebHostDefaults(webBuilder =>
                {
                    webBuilder.UseStartup<Startup>();
                });
    }
}

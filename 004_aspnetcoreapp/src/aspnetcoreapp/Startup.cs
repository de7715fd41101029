/*
 * Configures the web application. It sets up the Razor page folder chosen by the master flag,
 * SignalR, the SQLite context, cookie authentication and English-only localization. It also adds a
 * CORS policy allowing any origin, method and header, JSON options, and a request pipeline that
 * ends in WebSocket handling. The constructor sets the static SQLite connection string from the
 * OS-specific key, the same value GalroroWorker assigns at startup.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Localization;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Options;
using BriroRo;
using DataStore.Models;
using System.Runtime.InteropServices;
using System.Text.Json.Serialization;

namespace aspnetcoreapp
{
    public class Startup
    {
        public Startup(IConfiguration configuration)
        {
            Configuration = configuration;
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                puntsContext.SqliteConnectionString = configuration["DbConnectionString:windows"];
            }
            else
            {
                puntsContext.SqliteConnectionString = configuration["DbConnectionString:linux"];

            }

        }

        public IConfiguration Configuration { get; }

        public void ConfigureServices(IServiceCollection services)
        {
            services.AddRazorPages(options =>
            {
                // A master serves pages from /PagesMaster instead of the default folder, matching
                // the startup path GalroroWorker picks from the same flag.
                if (Configuration.GetValue<bool>("MasterSlave:IsMaster")) options.RootDirectory = "/PagesMaster";
            });
            services.AddSignalR(hubOptions =>
            {
                // The server pings clients every 15 seconds, and it drops a client only after 60
                // minutes with nothing heard from it.
                hubOptions.KeepAliveInterval = TimeSpan.FromSeconds(15);
                hubOptions.ClientTimeoutInterval = TimeSpan.FromMinutes(60);
            });
            // The lambda reads the static connection string when a context's options are built,
            // not here, so it uses whatever the constructor or the worker last assigned.
            services.AddDbContext<puntsContext>(options =>
            options.UseSqlite(puntsContext.SqliteConnectionString));



            //Servicios de conexion y acceso
            services.AddAuthentication("Cookies").AddCookie();
            services.AddSingleton<IHttpContextAccessor, HttpContextAccessor>();
          

            //object 1# inicia
            //Esta parte es para configurar el idioma
            services.Configure<RequestLocalizationOptions>(opt =>
            {
                var supportedCultures = new List<CultureInfo>
        {                   
            new CultureInfo("en") 
        };
                // Only English is supported, so every request formats and looks up UI strings with
                // the en culture.
                opt.DefaultRequestCulture = new RequestCulture("en");
                // Formatting numbers, dates, etc.
                opt.SupportedCultures = supportedCultures;
                // UI strings that we have localized.
                opt.SupportedUICultures = supportedCultures;
            });
            //object 1# fin

            /// //object 2# inicia
            services.AddCors(options =>
            {
                options.AddPolicy("CorsPolicy",
                    builder => builder.AllowAnyOrigin().AllowAnyMethod().AllowAnyHeader()
                );
            });
            //object 2# fin


            services.AddControllers().AddJsonOptions(opts =>
            {
                // A null naming policy keeps property names exactly as declared instead of
                // camelCase, and enums are written as their names, not numbers.
                opts.JsonSerializerOptions.PropertyNamingPolicy = null;
                opts.JsonSerializerOptions.Converters.Add(new JsonStringEnumConverter());
            });
        }

        // This method gets called by the runtime. Use this method to configure the HTTP request pipeline.
        public void Configure(IApplicationBuilder app, IWebHostEnvironment env, IHostApplicationLifetime lifetime)
        {
            // Development shows full exception pages; elsewhere errors go to /Error and HSTS
            // headers are sent.
            if (env.IsDevelopment())
            {
                app.UseDeveloperExceptionPage();
            }
            else
            {
                app.UseExceptionHandler("/Error");
                app.UseHsts();
            }

            //Configura la aplicacion al idioma ingles
            var localizeOptions = app.ApplicationServices.GetRequiredService<IOptions<RequestLocalizationOptions>>();
            app.UseRequestLocalization(localizeOptions.Value);

            lifetime.ApplicationStopping.Register(() =>
            {
                Console.WriteLine("OnStopping has been called.");
            });


            app.UseCors("CorsPolicy");
            app.UseHttpsRedirection();
            app.UseStaticFiles();

            app.UseRouting();

            app.UseAuthentication();
            app.UseAuthorization();

            app.UseEndpoints(endpoints =>
            {
                endpoints.MapRazorPages();
                endpoints.MapHub<GalroroHub>("/galroroHub");
                endpoints.MapControllers();
            });
            // WebSocket support and SocketWare come after UseEndpoints, so they only see requests
            // that no page, hub or controller endpoint matched. Idle sockets get a keep-alive ping
            // every 120 seconds, and reads use a 4 KB buffer.
            var webSocketOptions = new WebSocketOptions()
            {
                KeepAliveInterval = TimeSpan.FromSeconds(120),
                ReceiveBufferSize = 4 * 1024
            };
            app.UseWebSockets(webSocketOptions);
            app.UseMiddleware<SocketWare>();
        }
    }
}

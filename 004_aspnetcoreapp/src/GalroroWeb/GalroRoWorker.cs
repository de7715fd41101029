/*
 * Brings up the back-end when the host starts. It reads configuration, picks Windows or
 * non-Windows paths for logging, the SQLite database and firmware, fills static tuning settings,
 * builds serial card managers, migrates the database, loads the installation and starts its clock
 * and managers. The flag MasterSlave:IsMaster chooses one of two startup paths: GalroroUp for a
 * normal installation and MasterGalroroUp for a master one. All of this runs synchronously inside
 * StartAsync. Its results live in static members of other classes rather than in the worker, and
 * the lifetime callbacks only print to the console.
 */
using System;
using System.Net.WebSockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using DataStore.Models;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using GalroroWeb;
using BriroRo;

namespace GalroroWeb
{
    public class GalroroWorker : IHostedService
    { 
        
        private readonly IHostApplicationLifetime _appLifetime;
        private readonly IConfiguration _configuration;

        public GalroroWorker(IConfiguration configuration,IHostApplicationLifetime appLifetime)
        {
            _appLifetime = appLifetime;
            _configuration = configuration;
        }

        /// <summary>
        /// Registers the lifetime callbacks, which fire later, then does all startup work before
        /// returning an already completed task. An exception from either startup path leaves
        /// StartAsync and stops the host from starting.
        /// </summary>
        public Task StartAsync(CancellationToken cancellationToken)
        {
            _appLifetime.ApplicationStarted.Register(OnStarted);
            _appLifetime.ApplicationStopping.Register(OnStopping);
            _appLifetime.ApplicationStopped.Register(OnStopped);
            Common.AppVersion = Assembly.GetEntryAssembly().GetName().Version.ToString();
            
            // Reads the same flag Startup uses to pick the Razor page folder, so the back-end path
            // and the served pages agree. A missing key reads as false and takes GalroroUp.
            if (_configuration.GetValue<bool>("MasterSlave:IsMaster")) MasterGalroroUp(); else GalroroUp();
            // Set only after the chosen startup path has returned.
            Versions.EMVersion = string.Format("Electron Manager, Prinomex - {0}", Assembly.GetEntryAssembly().GetName().Version);
            return Task.CompletedTask;

        }

        /// <summary>
        /// Nothing is released here; shutdown is only reported through the ApplicationStopping and
        /// ApplicationStopped callbacks registered in StartAsync.
        /// </summary>
        public Task StopAsync(CancellationToken cancellationToken)
        {
            return Task.CompletedTask;
        }

        private void OnStarted()
        {
            Console.WriteLine("OnStarted has been called.");
        }

        private void OnStopping()
        {
            Console.WriteLine("OnStopping has been called.");
        }

        private void OnStopped()
        {
            Console.WriteLine("OnStopped has been called.");
        }

        /// <summary>
        /// Startup for a non-master installation. The logger starts first so later steps can log,
        /// and the SQLite connection string is set before migrations and any database access. Every
        /// int, uint, float and bool setting below is read with Parse, so a missing or malformed
        /// key throws and stops host startup.
        /// </summary>
        public void GalroroUp()
        {
            // Any OS other than Windows takes the Linux keys.
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                LoggerManager.Start(_configuration["Logger:windows"], _configuration["Logger:level"], _configuration["Logger:ip"], _configuration["Logger:port"]);
                puntsContext.SqliteConnectionString = _configuration["DbConnectionString:windows"];
                Settings.FirmwarePath = _configuration["FirmwarePath:windows"];

            }
            else
            {
                LoggerManager.Start(_configuration["Logger:linux"], _configuration["Logger:level"], _configuration["Logger:ip"], _configuration["Logger:port"]);
                puntsContext.SqliteConnectionString = _configuration["DbConnectionString:linux"];
                Settings.FirmwarePath = _configuration["FirmwarePath:linux"];
            }

            // Parsed as uint: "10485760" is accepted, while a negative value such as "-1" makes
            // uint.Parse throw.
            Settings.MaxUploadFileSize = uint.Parse(_configuration["FirmwarePath:MaxUploadFileSize"]);
            Common.Log.Warn(string.Format("Starting GalroRo Service {0}", Assembly.GetEntryAssembly().GetName().Version));

            // Only Linux applies the database here, so another non-Windows OS uses the Linux keys
            // above but skips this step.
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Linux))
            {
                LinuxManager.ApplyDatabase();
            }

            CPTunning.AwaitCarReponse = int.Parse(_configuration["CPTunning:AwaitCarReponse"]);
            CPTunning.MeterValueSampleInterval = int.Parse(_configuration["CPTunning:MeterValueSampleInterval"]);
            CPTunning.RegisterAllEvents = Boolean.Parse(_configuration["CPTunning:RegisterAllEvents"]);
            CPTunning.MeterValueLowLevelUseMA = Boolean.Parse(_configuration["CPTunning:MeterValueLowLevelUsemA"]);

            BalancerTunning.ResetCycleMinutes = int.Parse(_configuration["BalancerTunning:ResetCycleMinutes"]);
            BalancerTunning.PollingCycleMinutes = int.Parse(_configuration["BalancerTunning:PollingCycleMinutes"]);
            BalancerTunning.ResyncroCycleMinutes = int.Parse(_configuration["BalancerTunning:ResyncroCycleMinutes"]);
            BalancerTunning.TokenCycleMinutes = int.Parse(_configuration["BalancerTunning:TokenCycleMinutes"]);
            BalancerTunning.GenerateReport = Boolean.Parse(_configuration["BalancerTunning:GenerateReport"]);
            BalancerTunning.SimulateBuildingPower = Boolean.Parse(_configuration["BalancerTunning:SimulateBuildingPower"]);
            // float.Parse reads the decimal separator from the process's current culture.
            BalancerTunning.HisteresisSPL = float.Parse(_configuration["BalancerTunning:HisteresisSPL"]);


            TicketManager.Init();
            LoadCardManagers();

            // The installation id keys everything after this: DbIntegrity gets it before the
            // migration runs, and the installation loaded below is looked up by it.
            int installationId = int.Parse(_configuration["appSettings:installationId"]);
            DbIntegrity.InstallationId = installationId;
            DbMigrations dbMigration = new DbMigrations();
            dbMigration.Migrate();

            // Load must come before the Installations lookups below, which set values on the entry
            // for this id.
            InstallationsManager.Load(installationId);
            InstallationsManager.Installations[installationId].PersistenceDataDays = int.Parse(_configuration["appSettings:persistenceDataDays"]);
            InstallationsManager.Installations[installationId].ReportDetailed = Boolean.Parse(_configuration["statistics:reportDetailed"]);
            InstallationsManager.Installations[installationId].SlaveToMasterInterval = int.Parse(_configuration["MasterSlave:SlaveToMaster"]);
            // The master timeout is three of the master's send intervals, so MasterToSlave 10
            // gives 30. MasterGalroroUp mirrors this with SlaveToMaster times three.
            InstallationsManager.Installations[installationId].MasterTimeoutInterval = int.Parse(_configuration["MasterSlave:MasterToSlave"]) * 3;
            StatisticsManager.InstallationId = installationId;

            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                InstallationsManager.Installations[installationId].ReportPath = _configuration["statistics:reportPathWindows"];

            }
            else
            {
                InstallationsManager.Installations[installationId].ReportPath = _configuration["statistics:reportPathLinux"];
            }

            UserSettingsManager.ApplySettings();

            // Binds the telnet servers to the IP from the loaded installation's setup, so this
            // depends on Load above.
            TelnetServer.CreateServers(InstallationsManager.Installations[installationId].Setup.Ip, int.Parse(_configuration["TelnetSUISvr:port"]));
            LoggerManager.Clear();
            InstallationsManager.Installations[installationId].CleanDB();
            Clock.Start();

            CardsManager.StartActiveManagers();
            Common.ShutDown();
            Installation.lifeTime = (Microsoft.Extensions.Hosting.IApplicationLifetime)_appLifetime;
            InstallationsManager.Start();
            // The silent STM update runs with no platform check. ERROR and SUCCESS start the card
            // managers and installations again after it. FILE_IS_MISSING and BAD_ARGUMENTS leave
            // them as started above, and any other value matches no case.
            LinuxManager.STM_UPDATE_STATES res = LinuxManager.UpdateSTMInSilence();
            switch (res)
            {
                case LinuxManager.STM_UPDATE_STATES.FILE_IS_MISSING:
                    break;
                case LinuxManager.STM_UPDATE_STATES.BAD_ARGUMENTS:
                    break;
                case LinuxManager.STM_UPDATE_STATES.ERROR:
                    CardsManager.StartActiveManagers();
                    InstallationsManager.Start();
                    break;
                case LinuxManager.STM_UPDATE_STATES.SUCCESS:
                    CardsManager.StartActiveManagers();
                    InstallationsManager.Start();
                    break;
            }
        }

        /// <summary>
        /// Fills CardsManager.Managers with serial card managers. A non-empty SerialServer port
        /// adds one default manager and returns, so the five RS485 channel keys are then ignored.
        /// Otherwise each of channels 0 to 4 gets a manager when its port key is non-empty; with
        /// only Channel0 and Channel2 set, two managers are added. A missing key reads as null,
        /// which is not "", so it is added too.
        /// </summary>
        private void LoadCardManagers()
        {
            CardsManager manager = new CardsManager();
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                manager.PortName = _configuration["SerialServer:windows"];
            }
            else
            {
                manager.PortName = _configuration["SerialServer:linux"];
            }
            if (manager.PortName != "")
            {
                CardsManager.Managers.Add(manager);
                return;
            }

            manager = new CardsManager(Common.CHANNELS.RS485_0);
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                manager.PortName = _configuration["Channel0:windows"];
            }
            else
            {
                manager.PortName = _configuration["Channel0:linux"];
            }
            if (manager.PortName != "") CardsManager.Managers.Add(manager);

            manager = new CardsManager(Common.CHANNELS.RS485_1);
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                manager.PortName = _configuration["Channel1:windows"];
            }
            else
            {
                manager.PortName = _configuration["Channel1:linux"];
            }
            if (manager.PortName != "") CardsManager.Managers.Add(manager);

            manager = new CardsManager(Common.CHANNELS.RS485_2);
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                manager.PortName = _configuration["Channel2:windows"];
            }
            else
            {
                manager.PortName = _configuration["Channel2:linux"];
            }
            if (manager.PortName != "") CardsManager.Managers.Add(manager);

            manager = new CardsManager(Common.CHANNELS.RS485_3);
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                manager.PortName = _configuration["Channel3:windows"];
            }
            else
            {
                manager.PortName = _configuration["Channel3:linux"];
            }
            if (manager.PortName != "") CardsManager.Managers.Add(manager);

            manager = new CardsManager(Common.CHANNELS.RS485_4);
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                manager.PortName = _configuration["Channel4:windows"];
            }
            else
            {
                manager.PortName = _configuration["Channel4:linux"];
            }
            if (manager.PortName != "") CardsManager.Managers.Add(manager);
        }

        /// <summary>
        /// Startup for a master installation. It shares the logger, database and firmware setup
        /// with GalroroUp, but it loads card managers before migrating and sets DbIntegrity after
        /// the migration. It loads a MasterInstallation instead of an Installation and skips the
        /// static CPTunning and BalancerTunning values, tickets, telnet and the STM update.
        /// </summary>
        private void MasterGalroroUp()
        {
            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                LoggerManager.Start(_configuration["Logger:windows"], _configuration["Logger:level"], _configuration["Logger:ip"], _configuration["Logger:port"]);
                puntsContext.SqliteConnectionString = _configuration["DbConnectionString:windows"];
                Settings.FirmwarePath = _configuration["FirmwarePath:windows"];
            }
            else
            {
                LoggerManager.Start(_configuration["Logger:linux"], _configuration["Logger:level"], _configuration["Logger:ip"], _configuration["Logger:port"]);
                puntsContext.SqliteConnectionString = _configuration["DbConnectionString:linux"];
                Settings.FirmwarePath = _configuration["FirmwarePath:linux"];
            }
            Settings.MaxUploadFileSize =uint.Parse(_configuration["FirmwarePath:MaxUploadFileSize"]);
            Common.Log.Warn(string.Format("Starting Master GalroRo Service {0}", Assembly.GetEntryAssembly().GetName().Version));
            LoadCardManagers();

            DbMigrations dbMigration = new DbMigrations();
            dbMigration.Migrate();
            int installationId = int.Parse(_configuration["appSettings:installationId"]);
            DbIntegrity.InstallationId = installationId;
            UserSetups setups = UserSettingsManager.GetSettingsFromDB();

            // LoadMaster must come before the MasterInstallations lookups below.
            InstallationsManager.LoadMaster(installationId);
            InstallationsManager.MasterInstallations[installationId].PersistenceDataDays = int.Parse(_configuration["appSettings:persistenceDataDays"]);
            InstallationsManager.MasterInstallations[installationId].MasterToSlaveInterval = int.Parse(_configuration["MasterSlave:MasterToSlave"]);
            InstallationsManager.MasterInstallations[installationId].SimulateBuildingPower = Boolean.Parse(_configuration["BalancerTunning:SimulateBuildingPower"]);
            // The slave timeout is three of the slaves' send intervals, so SlaveToMaster 5 gives
            // 15.
            InstallationsManager.MasterInstallations[installationId].SlaveTimeoutInterval = int.Parse(_configuration["MasterSlave:SlaveToMaster"]) * 3;
            SPLMaster.SPLModbusWord = int.Parse(_configuration["MasterSlave:ModbusWord"]);

            Common.Log.Info("App Setup Loaded");
            LoggerManager.Clear();
            InstallationsManager.MasterInstallations[installationId].CleanDB();
            Clock.Start();

       

            CardsManager.StartActiveManagers();
            InstallationsManager.StartMaster();
        }
    }
}

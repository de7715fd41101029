/*
 * Copies the UserSetups row of DbIntegrity.InstallationId onto the current Installation (network
 * addresses, master link, daily report) and onto StatisticsManager's static SFTP settings. Nothing
 * is written back and nothing is merged: each target takes the stored value, nulls included.
 */
using BriroRo;
using DataStore.Models;

namespace GalroroWeb
{
    /// <summary>
    /// Applies the user settings stored for this installation (UserSetups) to the running
    /// installation and the statistics report.
    /// </summary>
    public static class UserSettingsManager
    {
        public static UserSetups GetSettingsFromDB()
        {
            using var db = new puntsContext();
            // Find matches the primary key and gives null when no row has it.
            return db.UserSetups.Find(DbIntegrity.InstallationId);
        }

        public static void ApplySettings()
        {
            UserSetups setups = GetSettingsFromDB();
            // A missing row leaves the installation and the statistics settings exactly as they
            // were.
            if (setups == null) return;
            Installation installation = InstallationsManager.Installations[InstallationsManager.CurrentInstallation];
            installation.Setup.Ip = setups.Ip;
            installation.Setup.NetWorkMask = setups.NetworkMask;
            installation.Setup.Gateway = setups.Gateway;
            installation.IsSlave = setups.IsSlave;
            installation.MasterIp = setups.MasterIp;
            installation.MasterPort = setups.MasterPort;
            installation.ReportDailyTime = setups.ReportDailyTime;
            installation.ReportDaysSummary = setups.ReportDaysSummary;
            StatisticsManager.Host = setups.SftpHost;
            StatisticsManager.Port = setups.SftpPort;
            StatisticsManager.User = setups.SftpUser;
            StatisticsManager.Password = setups.SftpPassword;
        }
    }
}

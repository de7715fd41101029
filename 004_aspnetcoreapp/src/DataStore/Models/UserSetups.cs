/*
 * Row keyed by a caller-supplied InstallationId; DbIntegrity.Ensure inserts just the key when it
 * is missing, and UserSettingsManager copies the other columns into the running installation and
 * StatisticsManager.
 */
namespace DataStore.Models
{
    public partial class UserSetups
    {
        public int InstallationId { get; set; }
        public string Ip { get; set; }
        public string NetworkMask { get; set; }
        public string Gateway { get; set; }
        public bool IsSlave { get; set; }
        public string MasterIp { get; set; }
        public int MasterPort { get; set; }
        public string ReportDailyTime { get; set; }
        public int ReportDaysSummary { get; set; }
        public string SftpHost { get; set; }
        public int SftpPort { get; set; }
        public string SftpUser { get; set; }
        public string SftpPassword { get; set; }
    }
}

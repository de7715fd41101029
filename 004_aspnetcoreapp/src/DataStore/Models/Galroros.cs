/*
 * Row keyed by InstallationId plus Ip, so one installation may hold several Ips.
 */
namespace DataStore.Models
{
    public partial class Galroros
    {
        public int InstallationId { get; set; }
        public string Ip { get; set; }
        public int Port { get; set; }
        public float MaxPower { get; set; }
        public float MinFixedPower { get; set; }
    }
}

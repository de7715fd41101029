/*
 * Row keyed by a caller-supplied InstallationId; of its numbers, only LimitPower may be null.
 */
namespace DataStore.Models
{
    public partial class Installations
    {
        public int InstallationId { get; set; }
        public string Name { get; set; }
        public int Power { get; set; }
        public int? LimitPower { get; set; }
        public int MinFixedPower { get; set; }
        public string Connection { get; set; }
        public int MaxPowerFactor { get; set; }
        public int MinPowerFactor { get; set; }
    }
}

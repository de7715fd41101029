/*
 * Row whose Id is never generated; DbStore lists these per InstallationId ordered by Id,
 * optionally matching one Type exactly.
 */
namespace DataStore.Models
{
    public partial class EnergyAnalyzers
    {
        public int Id { get; set; }
        public int InstallationId { get; set; }
        public string Name { get; set; }
        public string Type { get; set; }
        public int Channel { get; set; }
        public int Address { get; set; }
        public string IpAddress { get; set; }
        public string Protocol { get; set; }
        public int PollingInterval { get; set; }
        public string Connection { get; set; }
    }
}

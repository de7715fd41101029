/*
 * Row with a caller-supplied Id and a unique BoxId; DbStore reads points per InstallationId
 * ordered by Id and sets Firmware by BoxId, which the unique index narrows to one row at most.
 */
namespace DataStore.Models
{
    public partial class Points
    {
        public int Id { get; set; }
        public string BoxId { get; set; }
        public int InstallationId { get; set; }
        public int Address { get; set; }
        public int Channel { get; set; }
        public string IpAddress { get; set; }
        public string Protocol { get; set; }
        public string ServerUri { get; set; }
        public string VendorName { get; set; }
        public string VendorModel { get; set; }
        public int PollingInterval { get; set; }
        public int MaxBoxCurrent { get; set; }
        public string Firmware { get; set; }
        public bool Enabled { get; set; }
    }
}

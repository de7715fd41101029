/*
 * Row shape of the keyless ConnectorStatus view that DbStore reads, ordered by BoxId and then
 * Connector.
 */
namespace DataStore.Models
{
    public partial class ConnectorStatus
    {
        public string BoxId { get; set; }
        public int Connector { get; set; }
        public string Name { get; set; }
        public int Channel { get; set; }
        public string Status { get; set; }
        public string ErrorCode { get; set; }
        public string Timestamp { get; set; }
    }
}

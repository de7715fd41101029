/*
 * Row keyed by EventId, which is never generated, so callers supply it; ClearBefore deletes it
 * along with its event.
 */
namespace DataStore.Models
{
    public partial class ConnectorsState
    {
        public int EventId { get; set; }
        public string BoxId { get; set; }
        public int Connector { get; set; }
        public string Status { get; set; }
        public string ErrorCode { get; set; }
    }
}

/*
 * Row keyed by its event's EventId, never generated; TransactionId ties it to a transaction for
 * listing and cleanup.
 */
namespace DataStore.Models
{
    public partial class MeterValues
    {
        public int EventId { get; set; }
        public string BoxId { get; set; }
        public int Connector { get; set; }
        public int TransactionId { get; set; }
        public float Power { get; set; }
        public int Energy { get; set; }
        public string Timestamp { get; set; }
    }
}

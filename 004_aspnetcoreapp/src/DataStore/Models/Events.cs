/*
 * Row whose Id is assigned on insert; SetEvent writes Timestamp as local yyyy-MM-dd HH:mm:ss text.
 */
namespace DataStore.Models
{
    public partial class Events
    {
        public int Id { get; set; }
        public string BoxId { get; set; }
        public string Event { get; set; }
        public int Connector { get; set; }
        public string Timestamp { get; set; }
    }
}

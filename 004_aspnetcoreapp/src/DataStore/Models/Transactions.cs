/*
 * Row keyed by TransactionId plus BoxId; From and To are text compared as times, and cleanup goes
 * by From whenever To is null.
 */
namespace DataStore.Models
{
    public partial class Transactions
    {
        public int TransactionId { get; set; }
        public string BoxId { get; set; }
        public int Connector { get; set; }
        public string Tag { get; set; }
        public string From { get; set; }
        public string To { get; set; }
        public int Energy { get; set; }
    }
}

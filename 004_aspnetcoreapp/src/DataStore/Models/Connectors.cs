/*
 * Row keyed by BoxId plus ConnectorId; DbStore writes Toroidal as 1 or 0 and counts the rows where
 * it is 1.
 */
namespace DataStore.Models
{
    public partial class Connectors
    {
        public string BoxId { get; set; }
        public int ConnectorId { get; set; }
        public string Name { get; set; }
        public string Connection { get; set; }
        public int MinCurrentSetpoint { get; set; }
        public int MaxCurrentSetpoint { get; set; }
        public int Toroidal { get; set; }
    }
}

using System;
using System.Globalization;
using System.Linq;
using Microsoft.EntityFrameworkCore;

namespace DataStore.Models
{
    public class DbManteinance
    {
        // Deletes the events older than t with their meter values and connector states, and the
        // transactions that ended (or, not ended, started) before t.
        public void ClearBefore(DateTime t)
        {
            string before = t.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            using (var db = new puntsContext())
            using (var tx = db.Database.BeginTransaction())
            {
                var oldEvents = db.Events.Where(e => string.Compare(e.Timestamp, before) < 0).Select(e => e.Id);
                db.MeterValues.Where(m => oldEvents.Contains(m.EventId)).ExecuteDelete();
                db.ConnectorsState.Where(s => oldEvents.Contains(s.EventId)).ExecuteDelete();
                db.Events.Where(e => string.Compare(e.Timestamp, before) < 0).ExecuteDelete();
                db.Transactions.Where(x => string.Compare(x.To ?? x.From, before) < 0).ExecuteDelete();
                tx.Commit();
            }
        }

        // On a new start at this box and connector: drops the meter values of its last transaction
        // when that one never ended (a finished one has the meter row of its STOP_TRANSACTION event).
        public void DeleteLastTransactionMonitorData(string boxId, int connector)
        {
            using (var db = new puntsContext())
            {
                var last = db.Transactions.Where(x => x.BoxId == boxId && x.Connector == connector)
                    .OrderByDescending(x => x.From).Select(x => (int?)x.TransactionId).FirstOrDefault();
                if (last == null || db.MeterValues.Any(m => m.BoxId == boxId && m.TransactionId == last
                    && db.Events.Any(e => e.Id == m.EventId && e.Event == "STOP_TRANSACTION"))) return;
                db.MeterValues.Where(m => m.BoxId == boxId && m.Connector == connector && m.TransactionId == last).ExecuteDelete();
            }
        }
    }
}

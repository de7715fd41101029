/*
 * Report queries over transactions and meter rows, each opening its own context and reading
 * untracked entities. One picks transactions by the text of their start time, and the other
 * returns one transaction's meter rows in time order.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.EntityFrameworkCore;

namespace DataStore.Models
{
    public class DbStatistics
    {
        // Transactions started between from and to.
        public List<Transactions> GetTransactions(DateTime from, DateTime to)
        {
            // Same fixed-width invariant text as the stored times, so string comparison orders by
            // time; both ends are inclusive, so a start stored exactly at the to value is kept.
            string f = from.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            string t = to.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            using (var db = new puntsContext())
            {
                return db.Transactions.AsNoTracking()
                    .Where(x => string.Compare(x.From, f) >= 0 && string.Compare(x.From, t) <= 0)
                    .OrderBy(x => x.From).ToList();
            }
        }

        public List<MeterValues> GetTransactionMeterValues(int transactionId)
        {
            using (var db = new puntsContext())
            {
                // EventId breaks ties between rows that share the same Timestamp text.
                return db.MeterValues.AsNoTracking().Where(m => m.TransactionId == transactionId)
                    .OrderBy(m => m.Timestamp).ThenBy(m => m.EventId).ToList();
            }
        }
    }
}

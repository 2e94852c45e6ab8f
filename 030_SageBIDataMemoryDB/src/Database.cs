/*
 * Holds named in-memory tables and keeps a usage queue of their indexes so memory can be
 * reclaimed. AddTable wires each table's index-create and index-access events to this class.
 * Before an index is built, unprotected queued indexes are dropped while RAM use exceeds the
 * reclaim threshold. After it is built, the warning event fires above the max threshold and the
 * index joins the queue, and every access re-queues it. Queries start from the SELECT property,
 * and table lookups ignore case because names are stored upper-cased.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Sage.BI.Diagnostics;

namespace Sage.BI.Data.MemoryDB
{
    public class Database
    {
        private IMemoryInfo _mem;

        public delegate void AboveThresholdWarningEventHandler();
        public event AboveThresholdWarningEventHandler AboveThresholdWarning;

        public Database(IMemoryInfo memoryInfo)
        {
            _mem = memoryInfo;

            // The "DroppedIndex" slot of the current AppDomain starts at 0 here and is set to 1
            // once the reclaimer has dropped any index.
            AppDomain.CurrentDomain.SetData("DroppedIndex", 0);
        }

        public long GetMemInfo()
        {
            return _mem.GetPercentageOfMaxRamUsed();
        }

        /// <summary>
        /// Keeps names in the casing and order they were added, unlike the upper-cased keys of
        /// _tables.
        /// </summary>
        private List<string> _tablenames = new List<string>();
        private Dictionary<string, ITable> _tables = new Dictionary<string, ITable>();

        # region Memory Reclaimer

        /// <summary>
        /// Both thresholds are percentages compared with strict greater-than: at the default 50, a
        /// reading of 50 does not trigger reclaiming, but 51 does.
        /// </summary>
        private long MEMORYRECLAIM_THRESHOLD_PERCENTAGE = 50;
        private long MAXMEMORY_THRESHOLD_PERCENTAGE = 70;

        void Database_IndexBeforeCreate(string tableName, string indexKey)
        {
            // Runs before the new index exists and is queued, so the index being created is never
            // a candidate for dropping here.
            if (IsMemoryAboveThreshold() )
            {
                TryReleaseSomeMemoryByDroppingLRUIndexes();
            }
        }

        void Database_IndexAfterCreate(string tableName, string indexKey)
        {
            // The event is raised only when a handler is subscribed; either way the new index is
            // still queued below.
            if (IsMemoryAboveMaxThreshold() && AboveThresholdWarning != null)
            {
                AboveThresholdWarning();
            }

            AddIndexToQueue(tableName, indexKey);
        }

        /// <summary>
        /// Example: table "Orders" and index key "Id" give "Orders&lt;---&gt;Id".
        /// </summary>
        private string GetUsageOrderQueueKey(string tableName, string indexKey)
        {
            return tableName + "<--->" + indexKey;
        }

        private void AddIndexToQueue(string tableName, string indexKey)
        {
            string key = GetUsageOrderQueueKey(tableName, indexKey);

            // Dictionary.Add throws ArgumentException if the same table and index key pair is
            // already queued.
            _indexusageorderqueue.Add(key, new KeyValuePair<string, string>(tableName, indexKey));
        }

        private bool IsQueueEmpty()
        {
            return (_indexusageorderqueue.Count == 0);
        }

        private bool IsMemoryAboveThreshold()
        {
            return (_mem.GetPercentageOfMaxRamUsed() > MEMORYRECLAIM_THRESHOLD_PERCENTAGE);
        }

        private bool IsMemoryAboveMaxThreshold()
        {
            return (_mem.GetPercentageOfMaxRamUsed() > MAXMEMORY_THRESHOLD_PERCENTAGE);
        }

        private void TryReleaseSomeMemoryByDroppingLRUIndexes()
        {
            bool MemoryCleanupPerformed = true;
            // Stops when the queue is empty, when usage is at or below the reclaim threshold, or
            // when a full pass dropped nothing because every queued index is protected.
            while ( !IsQueueEmpty() && IsMemoryAboveThreshold() && MemoryCleanupPerformed)
            {
                // Reset on each pass; only a drop sets it back to true, so a pass that finds only
                // protected indexes ends the while loop.
                MemoryCleanupPerformed = false;

                // Iterate through all the keys
                foreach (string Key in _indexusageorderqueue.Keys)
                {
                    // Get the value
                    KeyValuePair<string, string> KVP = _indexusageorderqueue[Key];

                    // Get the key values
                    string TableName = KVP.Key;
                    string IndexKey = KVP.Value;

                    // Get the actual instance of the table
                    ITableInternals Table = (ITableInternals)GetTable(TableName);

                    // Get the actual instance of the index
                    IndexTree Index = Table.GetIndexByKey(IndexKey);

                    // Don't drop if this index is protected
                    if (Index.Protected == false)
                    {
                        // Prepare to clean up, remove it from the queue, and mark the memory cleanup as true
                        Table.DropIndex(IndexKey);
                        // Removing the entry from the queue keeps it in step with the table, which
                        // no longer has this index.
                        _indexusageorderqueue.Remove(Key);
                        MemoryCleanupPerformed = true;

                        AppDomain.CurrentDomain.SetData("DroppedIndex", 1);

                        // Leaving the foreach right after Remove is required, because changing the
                        // dictionary while enumerating its Keys would make the next enumeration
                        // step throw InvalidOperationException.
                        break;  // Exit out of the foreach key loop
                    }
                }
            }

            // Runs after every reclaim attempt, including attempts that dropped nothing.
            GC.Collect();
        }

        private void Database_IndexAccessed(string tableName, string indexKey)
        {
            MoveIndexToBackOfUsageOrderQueue(tableName, indexKey);
        }

        /// <summary>
        /// Takes the entry out and adds it again under the same key. The key must already be
        /// queued, because the indexer throws KeyNotFoundException for an index that was never
        /// queued or has been dropped.
        /// </summary>
        private void MoveIndexToBackOfUsageOrderQueue(string tableName, string indexKey)
        {
            string key = GetUsageOrderQueueKey(tableName, indexKey);

            KeyValuePair<string, string> KVP = _indexusageorderqueue[key];

            _indexusageorderqueue.Remove(key);
            _indexusageorderqueue.Add(key, KVP);
        }

        /// <summary>
        /// Maps "table&lt;---&gt;index" keys to the table name and index key pair, so an entry can
        /// be found by its key and still be split into its parts when it is dropped.
        /// </summary>
        private Dictionary<string, KeyValuePair<string, string>> _indexusageorderqueue = new Dictionary<string, KeyValuePair<string, string>>();
        
        #endregion

        /// <summary>
        /// Creates the table, wires its three index events to the reclaimer handlers, sets its
        /// columns, then registers it.
        /// </summary>
        public ITable AddTable(string tableName, string[] columnNames, Type[] columnTypes)
        {
            ITable result = new Table(tableName);

            (result as Table).IndexBeforeCreate += new Table.IndexBeforeCreateEventHandler(Database_IndexBeforeCreate);
            (result as Table).IndexAfterCreate += new Table.IndexAfterCreateEventHandler(Database_IndexAfterCreate);
            (result as Table).IndexAccessed += new Table.IndexAccessedEventHandler(Database_IndexAccessed);

            result.SetColumns(columnNames, columnTypes);

            // The key is upper-cased, so Dictionary.Add throws for a name already present in any
            // casing, for example "orders" after "Orders".
            _tables.Add(tableName.ToUpper(), result);
            _tablenames.Add(tableName);

            return result;
        }

        public ITable GetTable(string tableName)
        {
            // Null and empty names are rejected before the upper-casing below.
            if ( String.IsNullOrEmpty(tableName) )
            {
                throw new Exception("Table name can't be blank");
            }

            string key = tableName.ToUpper();

            if ( _tables.ContainsKey(key) )
            {
                return _tables[key];
            }

            // The message lists the stored upper-cased keys joined by commas, for example
            // "ORDERS,CUSTOMERS".
            throw new Exception("Table [" + tableName + "] doesn't exist\r\n Tables: " + String.Join(",", _tables.Select(t => t.Key).ToArray()));
        }

        /// <summary>
        /// Each read creates a new SELECT builder over this database, so separate queries do not
        /// share builder state.
        /// </summary>
        public ISELECT SELECT
        {
            get
            {
                ISELECT result = new MemoryDB.SELECT(this);

                return result;
            }
        }

        /// <summary>
        /// Returns the internal list itself, so a caller that changes it changes the database's
        /// list.
        /// </summary>
        public List<string> TableNames()
        {
            return _tablenames;
        }

        /// <summary>
        /// Read on the next index creation and inside the reclaim loop.
        /// </summary>
        public void SetMemoryReclaimThreshold(long percentage)
        {
            MEMORYRECLAIM_THRESHOLD_PERCENTAGE = percentage;
        }

        public void SetMaxMemoryReclaimThreshold(long percentage)
        {
            MAXMEMORY_THRESHOLD_PERCENTAGE = percentage;
        }
    }
}

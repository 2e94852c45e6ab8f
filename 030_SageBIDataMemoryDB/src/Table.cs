/*
 * Stores a table column by column in memory and answers filtered lookups and sums through
 * string-keyed indexes built on demand. Rows are appended positionally after SetColumns. Each
 * index covers a set of filter columns ordered from fewest to most distinct values and is keyed by
 * their upper-case names joined with ^. Filter methods reorder the caller's columns and value
 * arrays the same way, turn every combination of requested values into an index key, gather the
 * matching row numbers and, when given an extra row list, intersect with it through bitmaps. SUM
 * adds a measure column over those rows; other methods return column values for all or filtered
 * rows.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Sage.BI.Data.MemoryDB
{
  internal class Table : ITable, ITableInternals
  {        
        private string _name;
        /// <summary>
        /// Row count shared by all columns; AddRow adds one per call.
        /// </summary>
        private int _rowcount;
        /// <summary>
        /// Set once the cardinality order has been computed and never reset, so rows added later do
        /// not change that order.
        /// </summary>
        private bool _areColumnsSorted;
        private string[] _columnnames;

        /// <summary>
        /// These events carry the table name and the ^-joined upper-case key: IndexAccessed fires
        /// when GetIndex finds an index, the other two fire around building a new one.
        /// </summary>
        public delegate void IndexBeforeCreateEventHandler(string tableName, string indexKey);
        public event IndexBeforeCreateEventHandler IndexBeforeCreate;

        public delegate void IndexAfterCreateEventHandler(string tableName, string indexKey);
        public event IndexAfterCreateEventHandler IndexAfterCreate;

        public delegate void IndexAccessedEventHandler(string tableName, string indexKey);
        public event IndexAccessedEventHandler IndexAccessed;
 
        /// <summary>
        /// Built indexes by key; DropIndex removes one so the next GetIndex rebuilds it from the
        /// current rows.
        /// </summary>
        private Dictionary<string, IndexTree> _indexes = new Dictionary<string, IndexTree>();
        private Dictionary<string, System.DateTime> _timestampedIndexes = new Dictionary<string, DateTime>();
        private Dictionary<string, Dictionary<string, List<int>>> _lookupindexes = new Dictionary<string, Dictionary<string, List<int>>>();

        private List<Type> _columntypes = new List<Type>();
        /// <summary>
        /// _columns and _columnsbyindex hold the same List objects, one reached by exact name and
        /// one by position, so an append through either is seen by both.
        /// </summary>
        private Dictionary<string, List<object>> _columns = new Dictionary<string, List<object>>();
        private List<List<object>> _columnsbyindex = new List<List<object>>();

        /// <summary>
        /// Cache from a caller's spelling to the stored column name, filled by GetColumnKey.
        /// </summary>
        private Dictionary<string, string> _columnkeylookup = new Dictionary<string, string>();
        /// <summary>
        /// Column names from fewest to most distinct values, used to order the columns of every
        /// index key.
        /// </summary>
        private List<string> _smallToLargeColumnCardinality = new List<string>();


        internal Table(string name)
        {
            _name = name;
        }

        public string Name
        {
            get { return _name; }
        }

        public string[] ColumnNames
        {
            get { return _columnnames; }
        }

        public Type[] ColumnTypes
        {
            get { return _columntypes.ToArray(); }
        }

        /// <summary>
        /// Each name gets one empty list stored in both column maps, with its type taken by
        /// position, so types needs at least as many entries as columnNames; a repeated name makes
        /// Dictionary.Add throw.
        /// </summary>
        public void SetColumns(string[] columnNames, Type[] types)
        {
            _columnnames = columnNames;
            for (int i = 0; i < columnNames.Length; i++)
            {
                List<object> column = new List<object>();
                _columns.Add(columnNames[i], column);
                _columnsbyindex.Add(column);
                _columntypes.Add(types[i]);
            }
        }

        /// <summary>
        /// Matches case-insensitively, so "region" resolves to a stored "Region", and caches the
        /// match; a name with no match returns null and is not cached, so it is searched again on
        /// the next call.
        /// </summary>
        private string GetColumnKey(string columnName)
        {
            if (columnName == null)
            {
                return null;
            }

            string key = null;

            if (!_columnkeylookup.TryGetValue(columnName, out key))
            {
                foreach (string c in _columnnames)
                {
                    if (string.Compare(c, columnName, true) == 0)
                    {
                        key = c;
                        _columnkeylookup.Add(columnName, key);
                        break;
                    }
                }
            }

            return key;
        }

        /// <summary>
        /// Values go to columns by position in SetColumns order, one value per column per call.
        /// </summary>
        public void AddRow(object[] columnValues)
        {
            for (int i = 0; i <= columnValues.Length - 1; i++)
            {
                _columnsbyindex[i].Add(columnValues[i]);
            }
            _rowcount += 1;
        }

        public long RowCount
        {
            get { return _rowcount; }
        }

        public void DropIndex(string indexKey)
        {
            _indexes.Remove(indexKey);
        }

        /// <summary>
        /// Takes the exact key that GetIndex builds; the dictionary indexer throws
        /// KeyNotFoundException for an absent key.
        /// </summary>
        public IndexTree GetIndexByKey(string indexKey)
        {
            return _indexes[indexKey];
        }

        /// <summary>
        /// GetIndex builds a missing index, while GetIndexIfExists returns null instead.
        /// </summary>
        public IndexTree GetIndex(string[] columnNames) 
        {
            return GetIndex(columnNames, true);
        }

        public IndexTree GetIndexIfExists(string[] columnNames)
        {
            return GetIndex(columnNames, false);
        }

        /// <summary>
        /// Counts distinct values per column and orders the names ascending, e.g. Region with 3
        /// distinct values before Product with 50. Runs only once per table because of
        /// _areColumnsSorted.
        /// </summary>
        private void SortCardinalityOfColumns()
        {
            if (!_areColumnsSorted)
            {         
                Dictionary<string, int> colVals = new Dictionary<string, int>();
                int cnt;
                foreach (KeyValuePair<string, List<object>> kvp in _columns)
                {
                    cnt = kvp.Value.Select(i => i).Distinct().Count();
                    colVals.Add(kvp.Key, cnt);
                }

                var k = colVals.OrderBy(x => x.Value).Select(y => y.Key); ;
                _smallToLargeColumnCardinality.AddRange(k);
                _areColumnsSorted = true;
            }
        }

        private IndexTree GetIndex(string[] columnNames, bool createIfNotExists)
        {
            // A null or empty column list yields null without touching the index store.
            if (columnNames == null)
            {
                return null;
            }

            if (columnNames.Length == 0)
            {
                return null;
            }

            SortCardinalityOfColumns();

            // Enumerable.Join keeps the outer sequence's order, so the requested names come out in
            // ascending cardinality and names not spelled exactly as stored drop out. For example,
            // {"Product","Region"} becomes {"Region","Product"} with key "REGION^PRODUCT", the
            // same key either input order gives.
            var joinquery = _smallToLargeColumnCardinality.Join(columnNames, s => s, c => c, (s, c) => c);

            columnNames = joinquery.ToArray();

            string indexKey = string.Join("^", columnNames).ToUpper();
            IndexTree index = null;

            List<List<object>> cols = new List<List<object>>();
            List<string> vvalarr = new List<string>();
       

            // An existing index is returned without rebuilding; it reflects the rows present when
            // it was built, and DropIndex forces a rebuild.
            if (_indexes.TryGetValue(indexKey, out index))
            {
                if (IndexAccessed != null)
                {
                    IndexAccessed(_name, indexKey);
                }
                return index;
            }
            else
            {
                if (!createIfNotExists)
                {
                    return null;
                }

                if (IndexBeforeCreate != null)
                {
                    IndexBeforeCreate(_name, indexKey);
                }

                index = new IndexTree(columnNames.Length);

                foreach (string columnName in columnNames)
                {
                    cols.Add(_columns[columnName]);
                }

                // Each row becomes one entry mapped to its row number, keyed by its cell values as
                // strings in the ordered column order, with null stored as an empty string.
                for (int rowCntr = 0; rowCntr <= _rowcount - 1; rowCntr++)
                {
                    vvalarr.Clear();
                    foreach (List<object> col in cols)
                    {

                        vvalarr.Add(col[rowCntr] == null ? "" : col[rowCntr].ToString());
                    }
                    index.AddEntry(vvalarr.ToArray(), rowCntr); // Add to index
                }

                _indexes.Add(indexKey, index);

                if (IndexAfterCreate != null)
                {
                    IndexAfterCreate(_name, indexKey);
                }

                return index; 
            }
              
        }  
       
        /// <summary>
        /// Returns positions within the given array, not table column positions, sorted by
        /// ascending cardinality: for {"Product","Region"} with Region less varied the result is
        /// {1,0}. Names not found are left out, so the result can be shorter than the input.
        /// </summary>
        public int[] GetColumnArrayIndexesOrderedByColumnCardinality(string[] columnNames)
        {
            if (columnNames == null)
            { return null; }

            int[] columnIndexes = null;
               
              
            
            SortCardinalityOfColumns();

                        
            var joinquery = _smallToLargeColumnCardinality.Join(Enumerable.Range(0, columnNames.Length).Select(idx => new { columnIndex = idx, columnName = columnNames[idx] }), s => s, c => c.columnName, (s, c) => c.columnIndex);
           
            columnIndexes = joinquery.ToArray();

            return columnIndexes;
        }

        /// <summary>
        /// Goes through GetColumnKey, so the name is case-insensitive here, unlike the other
        /// methods, which index _columns by exact name.
        /// </summary>
        public object GetColumnValueAt(string columnName, int rowNumber)
        {
            object value = null;

            value =  _columns[GetColumnKey(columnName)][rowNumber];
            return value;
        }

        public double SUM(string columnName, string[] filterColumns, object[][] filterColumnValues)
        {
            return SUM(columnName, filterColumns, filterColumnValues, null);
        }
       
        /// <summary>
        /// Adds up the measure column over the rows that match any combination of the filter
        /// values, one value taken from each filter column.
        /// </summary>
        public double SUM(string columnName, string[] filterColumns, object[][] filterColumnValues, int[] additionalRowNumbersToFilter)
        {
            double result = 0.0d;
            IndexTree index = null;
            List<object> meaColumn = null;
            List<int> rownumbers = null;   
            List<int> trowNumbers = new List<int>();
            meaColumn = _columns[columnName];
            // The index is over the same cardinality order as the values after reordering below,
            // so key parts line up with index levels.
            index = GetIndex(filterColumns);
            List<string> indxEntry = new List<string>();

            // Names and their value arrays are reordered by the same positions so each array stays
            // paired with its column.
            int[] columnIndexes = GetColumnArrayIndexesOrderedByColumnCardinality(filterColumns);

            List<string> reorderedFilterColumns = new List<string>();
            List<object[]> reorderedFilterColumnValues = new List<object[]>();

            for (int i = 0; i < columnIndexes.Length; i++)
            {
                int colidx = columnIndexes[i];
                reorderedFilterColumns.Add(filterColumns[colidx]);
                reorderedFilterColumnValues.Add(filterColumnValues[colidx]);
            }

            filterColumns = reorderedFilterColumns.ToArray();

             filterColumnValues = reorderedFilterColumnValues.ToArray();

            // One cursor per filter column, holding {value count, current position}; together they
            // step like an odometer over all value combinations.
            List<int[]> cursors = new List<int[]>();

            for (int i = 0; i < filterColumnValues.Length; i++) 
            {
                cursors.Add(new int[] { filterColumnValues[i].Length, 0 });
            }

            // No filter columns means no cursors, so every row is taken without using the index.
            bool cursorLooped = cursors.Count == 0;
            if (cursorLooped)
            {
                trowNumbers.AddRange(Enumerable.Range(0, _rowcount));
            }
            while (!cursorLooped)
            {
                #region filter tree
                // The inner loop walks every value of the last column while earlier columns stay
                // at their cursor positions; for {A,B} and {X,Y,Z} the first pass looks up A+X,
                // A+Y, A+Z.
                for (int onselectValuesArrayLoopCntr = 0;
                    onselectValuesArrayLoopCntr < cursors[cursors.Count - 1][0];
                    onselectValuesArrayLoopCntr++)
                {

                    #region Construct current combination index
                    indxEntry.Clear();
                    for (int i = 0; i < cursors.Count - 1; i++)
                    {
                        // An empty value array for a column before the last puts a null key part
                        // in its place.
                        if (filterColumnValues[i].Length == 0)
                        {
                            indxEntry.Add(null);                        
                        }
                        else
                        {
                            indxEntry.Add(filterColumnValues[i][cursors[i][1]].ToString());
                        }
                    }

                    // Values become strings through ToString to match the index keys; null cells
                    // were stored as "", so a filter value of "" matches them.
                    indxEntry.Add(filterColumnValues[filterColumnValues.Length - 1][onselectValuesArrayLoopCntr].ToString());

                    #endregion

                    rownumbers = index.Find(indxEntry);
                    trowNumbers.AddRange(rownumbers);
                }
                // With a single filter column the inner loop has already covered all its values.
                if (cursors.Count == 1)
                {
                    break;
                }
                // Advances the earlier cursors right to left: the rightmost steps forward, and on
                // passing its count the next one left steps while the overflowed one is reset on
                // the following round. Continuing the example, after A+Z the first cursor moves to
                // B, giving B+X, B+Y, B+Z, and its next step past 2 ends the loop.
                for (int idx = cursors.Count - 2; idx >= 0; idx--)
                {
                    cursors[idx][1] += 1;
                    if (cursors[idx + 1][1] >= cursors[idx + 1][0])
                    {
                        cursors[idx + 1][1] = 0;
                    }
                    if (cursors[idx][1] >= cursors[idx][0])
                    {
                        if (idx == 0)
                        {
                            cursorLooped = true;
                            break;
                        }
                        continue;
                    }

                    cursors[idx + 1][1] = 0;
                    break;

                }

                #endregion
            }

            // Intersecting through the bitmap also leaves the rows in ascending order with
            // duplicates removed.
            if (additionalRowNumbersToFilter != null)
            {
                var bm = GetCommonRowNumbersBitMap(trowNumbers.ToArray(), additionalRowNumbersToFilter);
                List<int> truerwNumbers = new List<int>();
                for (int i = 0; i < _rowcount; i++)
                {
                    if (bm.Get(i))
                    {
                        truerwNumbers.Add(i);
                    }
                }

                trowNumbers = truerwNumbers;

            }

            // Each value is unboxed to double, so the measure column must hold boxed doubles; an
            // int or decimal cell throws InvalidCastException.
            foreach (int i in trowNumbers)
            {
                result += (double)meaColumn[i];
            }

            return result;          
        }

        /// <summary>
        /// Marks each row number from both lists in bitmaps sized to the row count and ANDs them;
        /// BitArray.And changes rowFilter in place and returns it. Row numbers must be from 0 to
        /// the row count minus one, or Set throws.
        /// </summary>
        private BitArray GetCommonRowNumbersBitMap(IEnumerable<int> LHS, IEnumerable<int> RHS)
        {
            BitArray rowFilter = new BitArray(_rowcount);
            rowFilter.SetAll(false);

            foreach (int r in LHS)
            {
                rowFilter.Set(r, true);
            }

            BitArray tempRowFilter = new BitArray(_rowcount);
            tempRowFilter.SetAll(false);

            foreach (int r in RHS)
            {
                tempRowFilter.Set(r, true);
            }
          
            var commonRowNumbersAsBitMap = rowFilter.And(tempRowFilter);



            return commonRowNumbersAsBitMap;
        }

        


        /// <summary>
        /// Starts a fluent TableSumQuery bound to this table and measure.
        /// </summary>
        public ITableSumQuery SUM(string measureName)
        {
            TableSumQuery q = new TableSumQuery(this, measureName);
            return q;
        }

        /// <summary>
        /// Returns one new list per requested column holding every row's value, giving column-major
        /// copies of the stored lists.
        /// </summary>
        public List<List<object>> GetColumnsValueList(string[] columnNamesToReturnValues)
        {
            List<List<object>> returnValuesSet = new List<List<object>>();

            List<List<object>> returnColumns = new List<List<object>>();

            foreach (string colName in columnNamesToReturnValues)
            {
                returnColumns.Add(_columns[colName]);
                returnValuesSet.Add(new List<object>());
            }


            for (int i = 0; i < _rowcount; i++)
            {
                for (int j = 0; j < columnNamesToReturnValues.Length; j++)
                {
                    returnValuesSet[j].Add(returnColumns[j][i]);
                }
            }

            return returnValuesSet;


        }
  
        public List<List<object>> FilterAndGetColumnsValueList(string[] filterColumnNames, object[][] filterColumnValues, string[] columnNamesToReturnValues)
        {

                return FilterAndGetColumnsValueList(filterColumnNames, filterColumnValues, columnNamesToReturnValues, null);
           

        }

        /// <summary>
        /// Collects row numbers first, then reads the requested columns in that row order, so each
        /// returned list has one entry per matched row.
        /// </summary>
        public List<List<object>> FilterAndGetColumnsValueList(string[] filterColumnNames, object[][] filterColumnValues, string[] columnNamesToReturnValues, int[] additionalRowNumbersToFilter)
        {

            List<int> rowNumbers = FilterAndGetRowNumbersList(filterColumnNames, filterColumnValues, additionalRowNumbersToFilter);

          

            List<List<object>> returnColumns = new List<List<object>>();


            List<List<object>> returnValuesSet = new List<List<object>>();

            foreach (string colName in columnNamesToReturnValues)
            {
                returnColumns.Add(_columns[colName]);
                returnValuesSet.Add(new List<object>());
            }

            int k;
            foreach (int i in rowNumbers)
            {
                for (k = 0; k < columnNamesToReturnValues.Length; k++)
                {
                    returnValuesSet[k].Add(returnColumns[k][i]);
                }
            }

            return returnValuesSet;

        }

        public List<int> FilterAndGetRowNumbersList(string[] filterColumnNames, object[][] filterColumnValues)
        {
            return FilterAndGetRowNumbersList(filterColumnNames, filterColumnValues, null);
        }

        /// <summary>
        /// With no filter names or values every row is taken; otherwise the index over the
        /// cardinality-ordered filter columns is used.
        /// </summary>
        public List<int> FilterAndGetRowNumbersList(string[] filterColumnNames, object[][] filterColumnValues, int[] additionalRowNumbersToFilter)
        {
            IndexTree index = null;


            List<List<string>> filters = new List<List<string>>();
            List<List<string>> tfilters = new List<List<string>>();

            List<int> rownums = null;
            List<List<object>> returnColumns = new List<List<object>>();

            List<int> finalrowNumbers = new List<int>();

            if (filterColumnNames == null || filterColumnValues == null || filterColumnNames.Length == 0 || filterColumnValues.Length == 0)
            {
                finalrowNumbers = Enumerable.Range(0, _rowcount).ToList();
            }
            else
            {
                index = GetIndex(filterColumnNames);

                #region filter tree

                // Starts from one empty combination, which each filter column then extends.
                filters.Add(new List<string>());

                int[] columnIndexes = GetColumnArrayIndexesOrderedByColumnCardinality(filterColumnNames);

                List<string> reorderedFilterColumns = new List<string>();
                List<object[]> reorderedFilterColumnValues = new List<object[]>();

                for (int i = 0; i < columnIndexes.Length; i++)
                {
                    int colidx = columnIndexes[i];
                    reorderedFilterColumns.Add(filterColumnNames[colidx]);
                    reorderedFilterColumnValues.Add(filterColumnValues[colidx]);
                }

                filterColumnNames = reorderedFilterColumns.ToArray();

                filterColumnValues = reorderedFilterColumnValues.ToArray();

                // Builds the cross product of filter values column by column: for {A,B} then {X,Y}
                // the combinations become [A],[B] and then [A,X],[B,X],[A,Y],[B,Y]. A column with
                // an empty value array leaves no combinations and so no rows.
                foreach (object[] colValues in filterColumnValues)
                {
                    tfilters.Clear();
                    // The foreach casts each value to string, so filter values here must be
                    // strings or null; other types throw InvalidCastException, unlike SUM, which
                    // calls ToString.
                    foreach (string colval in colValues)
                    {
                        foreach (List<string> indxEntry in filters)
                        {
                            List<string> indxEntryForFilterCombination = indxEntry.ToList();
                            indxEntryForFilterCombination.Add(colval);
                            tfilters.Add(indxEntryForFilterCombination);
                        }
                    }
                    filters.Clear();
                    filters.AddRange(tfilters);
                }

                // Rows from all combinations are appended in combination order, not sorted.
                for (int i = 0; i <= filters.Count - 1; i++)
                {
                    rownums = index.Find(filters[i]);
                    foreach (int k in rownums)
                    {
                        finalrowNumbers.Add(k);
                    }
                }

                #endregion
            }

            // An empty result is returned as is; the extra row list is only intersected when some
            // rows matched, which yields sorted, distinct row numbers.
            if (finalrowNumbers != null)
            {
                if (finalrowNumbers.Count > 0)
                {
                    if (additionalRowNumbersToFilter != null)
                    {

                        var bm = GetCommonRowNumbersBitMap(finalrowNumbers.ToArray(), additionalRowNumbersToFilter);
                        List<int> truerowNumbers = new List<int>();
                        for (int i = 0; i < _rowcount; i++)
                        {
                            if (bm.Get(i))
                            {
                                truerowNumbers.Add(i);
                            }
                        }

                        finalrowNumbers = truerowNumbers;

                    }

               
                }
            }

            return finalrowNumbers;

        }

    }
}

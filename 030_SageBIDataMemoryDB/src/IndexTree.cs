/*
 * Indexes rows by the values of a fixed number of columns. It builds a tree of dictionaries, one
 * level per column, and stores row numbers on the node reached by the last column. Keys are
 * upper-cased, so matching ignores case, and null or empty values share one sentinel key. The
 * database's memory reclaimer skips an index whose Protected flag is set.
 */
using System;
using System.Collections.Generic;

namespace Sage.BI.Data.MemoryDB
{
    internal class IndexTree
    {
        private int _numberOfColumns;
        private Dictionary<string, IndexTreeNode> _nodes = new Dictionary<string, IndexTreeNode>();

        private bool _protected;

        public IndexTree(int numberOfColumns)
        {
            _numberOfColumns = numberOfColumns;
            _protected = false;
        }

        /// <summary>
        /// Null and "" map to the same key, so the index cannot tell them apart; any other value is
        /// upper-cased, so "abc" and "ABC" share one node.
        /// </summary>
        private string GetKey(string  value)
        {
            if (String.IsNullOrEmpty(value))
            {
                return "&*%NULL%*&";
            }

            return value.ToUpper();
        }

        /// <summary>
        /// Only the first _numberOfColumns values are read. Example with two columns:
        /// AddEntry({"uk","London"}, 5) creates or reuses "UK" at the top level and "LONDON" below
        /// it, marks the second node as the last level, then adds row 5 to it.
        /// </summary>
        public void AddEntry(string[] columnValues, int rowNumber)
        {
            Dictionary<string, IndexTreeNode> nodes = _nodes;

            IndexTreeNode node = null;
            string key = null;

            for (int c = 0; c <= _numberOfColumns - 1; c++)
            {
                key = GetKey(columnValues[c]);

                if (!nodes.TryGetValue(key, out node))
                {
                    node = new IndexTreeNode( c == _numberOfColumns - 1 );

                    nodes.Add(key, node);
                }

                nodes = node.Nodes;
            }

            // After the loop, node is the node for the last column.
            node.AddRow(rowNumber);
        }

        /// <summary>
        /// Returns an empty list as soon as a level has no matching key; otherwise it returns the
        /// RowNumbers of the last-level node. Continuing the example, Find({"Uk","london"}) reaches
        /// the node holding row 5.
        /// </summary>
        public List<int> Find(List<string> columnValues)
        {
            List<int> result = new List<int>();

            Dictionary<string, IndexTreeNode> nodes = _nodes;
            IndexTreeNode node = null;
            string key = null;

            for (int c = 0; c <= _numberOfColumns - 1; c++)
            {
                key = GetKey(columnValues[c]);

                if ( ! nodes.TryGetValue(key, out node))
                {
                    return result;
                }

                nodes = node.Nodes;
            }

            result = node.RowNumbers;

            return result;
        }

        public bool Protected
        {
            get
            {
                return _protected;
            }
            set
            {
                _protected = value;
            }
        }
    }
}

/*
 * Holds one node of an index tree: a string-keyed map of child nodes and a list of row numbers,
 * with the leaf flag fixed when the node is built.
 */
using System;
using System.Collections.Generic;

namespace Sage.BI.Data.MemoryDB
{
  internal class IndexTreeNode
  {
    private bool _isleaf = false;


    private Dictionary<String, IndexTreeNode> _nodes = new Dictionary<string, IndexTreeNode>();

    private List<Int32> _rownumbers = new List<int>();

    public IndexTreeNode(bool isLeaf)
    {
      this._isleaf = isLeaf;
    }

    public bool IsLeaf
    {
      get
      {
        return this._isleaf;
      }
    }

    /// <summary>
    /// Returns the node's own list, so changes made by callers alter this node.
    /// </summary>
    public List<Int32> RowNumbers
    {
      get
      {
        return this._rownumbers;
      }
    }

    public void AddRow(Int32 rowNumber)
    {
      this._rownumbers.Add(rowNumber);
    }

    public Dictionary<String, IndexTreeNode> Nodes
    {
      get
      {
        return this._nodes;
      }
    }

  }
}

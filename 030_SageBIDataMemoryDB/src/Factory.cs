/*
 * Creates empty result sets with their column names already set.
 */
namespace Sage.BI.Data.MemoryDB
{
	public class Factory
	{
		public IResultSet NewResultSet(string[] columnNames)
		{
			var rv = new ResultSet();
			rv.SetColumns(columnNames);
			return rv;
		}
	}
}

/*
 * Shared base of GROUP BY and ORDER BY: it keeps a keyword and the item list and renders them as
 * one clause. FieldsInvolved gathers every item's fields, duplicates included, and SQLExecuter
 * adds them to the fields it copies to the worker database.
 */
using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace SQL_Planner.SELECTStatement
{
    /// <summary>
    /// A clause that is a keyword and a comma-separated list of items in order (GROUP BY, ORDER BY).
    /// </summary>
    public abstract class ItemListClause
    {
        List<ISQLPatternEater> _parts;
        readonly string _keyword;

        protected ItemListClause(string keyword, List<ISQLPatternEater> parts)
        {
            _keyword = keyword;
            _parts = parts;
        }

        public List<ISQLPatternEater> Items
        {
            get { return _parts; }
        }

        public List<TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get
            {
                List<TABLEFIELDSPECIFIER> fields = new List<TABLEFIELDSPECIFIER>();
                foreach (ISQLPatternEater part in _parts)
                    fields.AddRange(part.FieldsInvolved);
                return fields;
            }
        }

        public override string ToString()
        {
            return ToString(null);
        }

        public string ToString(Utilities.Renamer renamer)
        {
            List<string> items = new List<string>();
            foreach (object o in _parts)
                items.Add(Utilities.GetCorrectToString(o, renamer));
            // Example: keyword "GROUP BY" with items a.Code and b.Kind gives " GROUP BY a.Code,
            // b.Kind"; the leading space lets it follow the previous clause directly, and no items
            // give "".
            return items.Count == 0 ? "" : " " + _keyword + " " + string.Join(", ", items);
        }
    }
}

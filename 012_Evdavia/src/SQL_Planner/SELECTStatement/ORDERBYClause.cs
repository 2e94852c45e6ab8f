using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace SQL_Planner.SELECTStatement
{
    /// <summary>
    /// The ORDER BY clause: its items in order.
    /// </summary>
    public class ORDERBYClause
    {
        List<ISQLPatternEater> _parts;

        public ORDERBYClause(List<ISQLPatternEater> parts)
        {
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
            return items.Count == 0 ? "" : " ORDER BY " + string.Join(", ", items);
        }
    }
}

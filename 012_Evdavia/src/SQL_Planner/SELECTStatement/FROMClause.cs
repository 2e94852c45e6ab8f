/*
 * Holds the parsed parts of a FROM clause in written order and derives views from them: the
 * tables, the fields that joins use, and the clause rendered as SQL. SQLExecuter reads Items to
 * count LEFT JOINs, Tables to pick the tables to copy, and ToString(renamer) to write the query
 * for either database. The constructor keeps the given list itself, so later changes to it show
 * through every property.
 */
using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace SQL_Planner.SELECTStatement
{
    /// <summary>
    /// The FROM clause: its first table and joins.
    /// </summary>
    public class FROMClause
    {
        List<ISQLPatternEater> _FROMparts;

        public FROMClause(List<ISQLPatternEater> FROMParts)
        {
            _FROMparts = FROMParts;
        }

        public List<ISQLPatternEater> Items
        {
            get { return _FROMparts; }
        }

        /// <summary>
        /// Every table of the clause in order: the first table, then each joined one.
        /// </summary>
        public List<TABLESPECIFIER> Tables
        {
            get
            {
                List<TABLESPECIFIER> tables = new List<TABLESPECIFIER>();
                foreach (ISQLPatternEater part in _FROMparts)
                {
                    // A table joined twice appears twice; parts that are neither FIRSTTABLE nor
                    // IJOIN add nothing.
                    if (part is FIRSTTABLE)
                        tables.Add(((FIRSTTABLE)part).Table);
                    else if (part is IJOIN)
                        tables.Add(((IJOIN)part).Table);
                }
                return tables;
            }
        }

        public List<TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get
            {
                List<TABLEFIELDSPECIFIER> fields = new List<TABLEFIELDSPECIFIER>();
                foreach (ISQLPatternEater part in _FROMparts)
                {
                    // Only IJOIN parts add fields, through modJOIN.FieldsInvolved; the first table
                    // adds none here.
                    if (part is IJOIN)
                        fields.AddRange(modJOIN.FieldsInvolved((IJOIN)part));
                }
                return fields;
            }
        }

        public override string ToString()
        {
            return ToString(null);
        }

        public string ToString(Utilities.Renamer renamer)
        {
            string toReturn = "";
            foreach (object o in _FROMparts)
                toReturn += Utilities.GetCorrectToString(o, renamer);
            // Parts are joined with no separator, so each part's text must carry its own spacing;
            // an empty clause gives "" with no keyword, otherwise the text begins with " FROM ",
            // which Render strips again for the ODBC form.
            return toReturn == "" ? "" : " FROM " + toReturn;
        }
    }
}

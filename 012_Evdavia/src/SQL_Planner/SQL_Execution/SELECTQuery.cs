/*
 * Holds a SELECT statement as six lists of pattern eaters, one per clause, and wraps each list in
 * its clause object in the constructor. The clause objects are exposed through getters only.
 * FieldsInvolved merges the table/field specifiers reported by the SELECT, FROM and WHERE clauses
 * into one list with no duplicates. TableFieldsInvolved narrows that merge to a single table.
 * GROUP BY, HAVING and ORDER BY are stored, but they add nothing to either field list.
 */
using System;
using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SELECTStatement;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace SQL_Planner.SQL_Execution
{
    public class SELECTQuery
    {
        /// <summary>
        /// These are the raw pattern lists as passed to the constructor; each one is also the
        /// argument used to build its clause object.
        /// </summary>
        private List<ISQLPatternEater> _SELECT;
        private List<ISQLPatternEater> _FROM;
        private List<ISQLPatternEater> _WHERE;
        private List<ISQLPatternEater> _GROUPBY;
        private List<ISQLPatternEater> _HAVING;
        private List<ISQLPatternEater> _ORDERBY;

        /// <summary>
        /// Assigned only in the constructor and returned by the read-only properties below.
        /// </summary>
        private SELECTClause _SELECTClause;
        private FROMClause _FROMClause;
        private WHEREClause _WHEREClause;
        private GROUPBYClause _GROUPBYClause;
        private HAVINGClause _HAVINGClause;
        private ORDERBYClause _ORDERBYClause;

        public SELECTClause SELECT
        {
            get
            {
                return _SELECTClause;
            }
        }

        public FROMClause FROM
        {
            get
            {
                return _FROMClause;
            }
        }

        public WHEREClause WHERE
        {
            get
            {
                return _WHEREClause;
            }
        }

        public GROUPBYClause GROUPBY
        {
            get
            {
                return _GROUPBYClause;
            }
        }

        public HAVINGClause HAVING
        {
            get
            {
                return _HAVINGClause;
            }
        }

        public ORDERBYClause ORDERBY
        {
            get
            {
                return _ORDERBYClause;
            }
        }



        /// <summary>
        /// Rebuilt on every read by querying the three clauses again, so a caller that reads it
        /// repeatedly pays the full merge cost each time.
        /// </summary>
        public List<TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get
            {
                // The order is preserved: SELECT fields first, then FROM fields not yet seen, then
                // WHERE fields not yet seen. A duplicate keeps its first occurrence.
                List<TABLEFIELDSPECIFIER> uniqueResult = new List<TABLEFIELDSPECIFIER>();

                //Enumerate the set of involved fields
                bool existsAlready = false;
                //SELECT fields (underlying; not emitted -- e.g. aggregates)
                foreach (TABLEFIELDSPECIFIER selTablFieldSpec in this.SELECT.FieldsInvolved)
                {
                    existsAlready = false;
                    foreach (TABLEFIELDSPECIFIER cmpTablFieldSpec in uniqueResult)
                    {
                        // Two specifiers count as equal when both table and field names match
                        // ignoring case, so "Orders.Id" and "ORDERS.ID" collapse into the first
                        // one seen. Each check scans the whole list built so far.
                        if (cmpTablFieldSpec.TableName.ToUpper() == selTablFieldSpec.TableName.ToUpper() &&
                            cmpTablFieldSpec.FieldName.ToUpper() == selTablFieldSpec.FieldName.ToUpper())
                        {
                            existsAlready = true;
                            break;
                        }
                    }
                    if (!existsAlready)
                    {
                        uniqueResult.Add(selTablFieldSpec);
                    }
                }
                //FROM fields
                foreach (TABLEFIELDSPECIFIER selTablFieldSpec in this.FROM.FieldsInvolved)
                {
                    // This is the same linear duplicate test as for SELECT fields, run against
                    // everything collected so far.
                    existsAlready = false;
                    foreach (TABLEFIELDSPECIFIER cmpTablFieldSpec in uniqueResult)
                    {
                        if (cmpTablFieldSpec.TableName.ToUpper() == selTablFieldSpec.TableName.ToUpper() &&
                            cmpTablFieldSpec.FieldName.ToUpper() == selTablFieldSpec.FieldName.ToUpper())
                        {
                            existsAlready = true;
                            break;
                        }
                    }
                    if (!existsAlready)
                    {
                        uniqueResult.Add(selTablFieldSpec);
                    }
                }
                //WHERE fields
                foreach (TABLEFIELDSPECIFIER selTablFieldSpec in this.WHERE.FieldsInvolved)
                {
                    // WHERE fields are checked last, against the SELECT and FROM fields already
                    // gathered.
                    existsAlready = false;
                    foreach (TABLEFIELDSPECIFIER cmpTablFieldSpec in uniqueResult)
                    {
                        if (cmpTablFieldSpec.TableName.ToUpper() == selTablFieldSpec.TableName.ToUpper() &&
                            cmpTablFieldSpec.FieldName.ToUpper() == selTablFieldSpec.FieldName.ToUpper())
                        {
                            existsAlready = true;
                            break;
                        }
                    }
                    if (!existsAlready)
                    {
                        uniqueResult.Add(selTablFieldSpec);
                    }
                }

                return uniqueResult;
            }
        }

        /// <summary>
        /// For a given ZENTAZA name, what fields are involved, pertaining only to its underlying DB
        /// </summary>
        /// <param name="tableName">ZENTAZA name of the table</param>
        /// <returns></returns>
        public List<TABLEFIELDSPECIFIER> TableFieldsInvolved(string tableName)
        {
            // The table name is compared ignoring case, so a table with no involved fields gives
            // an empty list rather than null.
            List<TABLEFIELDSPECIFIER> toRet = new List<TABLEFIELDSPECIFIER>();
            // FieldsInvolved is read once per call. For example, with a.X, A.y and b.Z merged,
            // asking for "A" returns a.X and A.y.
            foreach (TABLEFIELDSPECIFIER tabFieldInvolved in this.FieldsInvolved)
            {
                if (tabFieldInvolved.TableName.ToUpper() == tableName.ToUpper())
                {
                    toRet.Add(tabFieldInvolved);
                }
            }
            return toRet;
        }

        /// <summary>
        /// No argument is checked or copied here; each list goes straight to its clause
        /// constructor.
        /// </summary>
        public SELECTQuery(List<ISQLPatternEater> SELECT, List<ISQLPatternEater> FROM, List<ISQLPatternEater> WHERE, List<ISQLPatternEater> GROUPBY, List<ISQLPatternEater> HAVING, List<ISQLPatternEater> ORDERBY)
        {
            _SELECT = SELECT;
            _FROM = FROM;
            _WHERE = WHERE;
            _GROUPBY = GROUPBY;
            _HAVING = HAVING;
            _ORDERBY = ORDERBY;

            _SELECTClause = new SELECTClause(_SELECT);
            _FROMClause = new FROMClause(_FROM);
            _WHEREClause = new WHEREClause(_WHERE);
            _GROUPBYClause = new GROUPBYClause(_GROUPBY);
            _HAVINGClause = new HAVINGClause(_HAVING);
            _ORDERBYClause = new ORDERBYClause(_ORDERBY);
        }
    }
}

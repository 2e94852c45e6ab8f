/*
 * Wraps the list of patterns found between SELECT and FROM and answers questions about it by
 * scanning that list on each property access. TOP, DISTINCT and ALLFIELDS return the first item
 * whose runtime type is exactly the requested pattern, or null if there is none. FieldsInvolved
 * merges the table fields reported by every item. DistinctItems copies the items while dropping
 * repeated table-field specifiers. Both build new lists and keep items in first-seen order.
 */
namespace SQL_Planner.SELECTStatement
{

    /// <summary>
    /// Holds SELECT component (all SELECT components are optional)
    /// </summary>
    public class SELECTClause
    {
        /// <summary>
        /// This is the caller's list itself, not a copy. Items hands back this same list, so
        /// changes made through either side are visible to the other.
        /// </summary>
        private System.Collections.Generic.List<SQL_Planner.Interfaces.ISQLPatternEater> _SELECTparts;

        public SELECTClause(System.Collections.Generic.List<SQL_Planner.Interfaces.ISQLPatternEater> SELECTParts)
        {
            _SELECTparts = SELECTParts;
        }

        /// <summary>
        /// Use this property to get to it when parsing SELECTClause
        /// </summary>
        public Evdavia.UNISQL.SQL_Patterns.SELECTPatterns.TOP_N TOP
        {
            get
            {
                // A linear scan runs on every access and nothing is cached, so later changes to
                // the list are seen.
                for (int ctr = 0; ctr < _SELECTparts.Count; ctr++)
                {
                    // This is an exact type comparison, so an item whose type derives from TOP_N
                    // is not matched, unlike with an 'is' test.
                    if (_SELECTparts[ctr].GetType() == typeof(Evdavia.UNISQL.SQL_Patterns.SELECTPatterns.TOP_N))
                    {
                        return (Evdavia.UNISQL.SQL_Patterns.SELECTPatterns.TOP_N)_SELECTparts[ctr];
                    }
                }
                // Null signals that no item of exactly this type is in the list.
                return null;
            }
        }

        /// <summary>
        /// Use this property to get to it when parsing SELECTClause
        /// </summary>
        public Evdavia.UNISQL.SQL_Patterns.SELECTPatterns.DISTINCT DISTINCT
        {
            get
            {
                for (int ctr = 0; ctr < _SELECTparts.Count; ctr++)
                {
                    if (_SELECTparts[ctr].GetType() == typeof(Evdavia.UNISQL.SQL_Patterns.SELECTPatterns.DISTINCT))
                    {
                        return (Evdavia.UNISQL.SQL_Patterns.SELECTPatterns.DISTINCT)_SELECTparts[ctr];
                    }
                }
                return null;
            }
        }

        public Evdavia.UNISQL.SQL_Patterns.DatabasePatterns.ALLFIELDS ALLFIELDS
        {
            get
            {
                // Same first-match scan as above. The 'as' cast cannot yield null here because the
                // type was just confirmed.
                for (int ctr = 0; ctr < _SELECTparts.Count; ctr++)
                {
                    if (_SELECTparts[ctr].GetType() == typeof(Evdavia.UNISQL.SQL_Patterns.DatabasePatterns.ALLFIELDS))
                    {
                        return ((_SELECTparts[ctr] as Evdavia.UNISQL.SQL_Patterns.DatabasePatterns.ALLFIELDS));
                    }
                }
                return null;
            }
        }


        /// <summary>
        /// You can use this to enumerate the IPatterns between SELECT and FROM
        /// </summary>
        public System.Collections.Generic.List<SQL_Planner.Interfaces.ISQLPatternEater> Items
        {
            get { return _SELECTparts; }
        }

        public System.Collections.Generic.List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get
            {
                System.Collections.Generic.List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER> allFields = new System.Collections.Generic.List<SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER>();
                bool add;
                foreach (SQL_Planner.Interfaces.ISQLPatternEater p in this.Items)
                {
                    // Each item's FieldsInvolved list is read in order. A field is added only if
                    // no earlier entry has the same table and field name.
                    foreach (SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER fi in p.FieldsInvolved)
                    {
                        add = true;
                        foreach (SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER existing in allFields)
                        {
                            // The comparison is case-insensitive through ToUpper. For example,
                            // fields t.a, T.A and t.b from any items give a result of t.a and t.b.
                            if (fi.TableName.ToUpper() == existing.TableName.ToUpper() && fi.FieldName.ToUpper() == existing.FieldName.ToUpper())
                            {
                                add = false;
                                break;
                            }
                        }
                        if (add)
                        {
                            allFields.Add(fi);
                        }
                    }
                }
                return allFields;
            }
        }

        /// <summary>
        /// Unlike FieldsInvolved, this returns the items themselves rather than their fields,
        /// keeping the original order.
        /// </summary>
        public System.Collections.Generic.List<SQL_Planner.Interfaces.ISQLPatternEater> DistinctItems
        {
            get
            {
                System.Collections.Generic.List<SQL_Planner.Interfaces.ISQLPatternEater> res = new System.Collections.Generic.List<SQL_Planner.Interfaces.ISQLPatternEater>();
                System.Collections.Generic.List<SQL_Planner.Interfaces.ISQLPatternEater> objs = this.Items;
                for (int ctr = 0; ctr < objs.Count; ctr++)
                {
                    SQL_Planner.Interfaces.ISQLPatternEater obj = objs[ctr];
                    // Any item that is not exactly a TABLEFIELDSPECIFIER is kept, even if an equal
                    // item appeared before it.
                    if (objs[ctr].GetType() != typeof(SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER))
                    {
                        res.Add(obj);
                    }
                    else
                    {
                        SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER add = (SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER)objs[ctr];
                        bool alreadyExists = false;
                        // Only specifiers already in the result are checked, so the first
                        // occurrence wins and keeps its position.
                        for (int ctr2 = 0; ctr2 < res.Count; ctr2++)
                        {
                            if (res[ctr2].GetType() == typeof(SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER))
                            {
                                SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER exists = ((SQL_Planner.SQL_Patterns.DatabasePatterns.TABLEFIELDSPECIFIER)res[ctr2]);
                                // Matches on the uppercased table name followed by the uppercased
                                // field name, so Orders.Id and ORDERS.ID count as one entry.
                                if (add.TableName.ToUpper() + add.FieldName.ToUpper() == exists.TableName.ToUpper() + exists.FieldName.ToUpper())
                                {
                                    alreadyExists = true;
                                    break;
                                }
                            }
                        }
                        if (!alreadyExists)
                        {
                            res.Add(add);
                        }
                    }
                }
                return res;
            }
        }

    }
}

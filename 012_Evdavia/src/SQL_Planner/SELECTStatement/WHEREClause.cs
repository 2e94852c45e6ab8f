/*
 * Wraps the parsed pieces of a WHERE clause and reports which table fields it refers to. The
 * constructor keeps the caller's list itself, so Items returns that same list and changes made
 * through either are shared. FieldsInvolved reads fields from the first piece only, which it
 * treats as a CONDITIONCONTAINER, and removes repeats.
 */
using System;
using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace SQL_Planner.SELECTStatement
{
    public class WHEREClause
    {
        List<ISQLPatternEater> _WHEREparts;
        public WHEREClause(List<ISQLPatternEater> WHEREParts)
        {
            _WHEREparts = WHEREParts;
        }

        public List<ISQLPatternEater> Items
        {
            get { return _WHEREparts; }
        }

        public List<TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get
            {
                var fieldslist = new List<TABLEFIELDSPECIFIER>();

                // An empty clause yields an empty list instead of reading index 0.
                if (_WHEREparts.Count > 0)
                {
                    var where1stitem = (_WHEREparts[0] as CONDITIONCONTAINER);
                    foreach (var fl in where1stitem.FieldsInvolved)
                    {
                        var bAlreadyAdded = false;
                        // Each field is checked against the kept list by a linear scan. Two fields
                        // count as the same when table and field names match ignoring case, so
                        // t.Id and T.ID collapse to the first one seen, in its original casing.
                        foreach (var fli in fieldslist)
                        {
                            if (fli.TableName.ToUpper() == fl.TableName.ToUpper() &&
                                fli.FieldName.ToUpper() == fl.FieldName.ToUpper())
                            {
                                bAlreadyAdded = true;
                                break;
                            }
                        }
                        if (!bAlreadyAdded)
                            fieldslist.Add(fl);
                    }

                }

                return fieldslist;
            }
        }


    }
}

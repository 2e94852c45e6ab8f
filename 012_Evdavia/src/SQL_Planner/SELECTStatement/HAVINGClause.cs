/*
 * Holds the parts of a HAVING clause as pattern eaters and offers two views of them: the distinct
 * table fields they mention, and SQL text rebuilt from them with optional renaming of fields. The
 * list passed to the constructor is kept by reference, not copied, so later changes to it show
 * through both views.
 */
namespace SQL_Planner.SELECTStatement
{
	using SQL_Planner.Interfaces;
	using SQL_Planner;
	using System.Collections.Generic;
	using System;
	using System.Windows.Forms;
	using SQL_Planner.SQL_Patterns;
	using SQL_Planner.SQL_Patterns.DatabasePatterns;
	using SQL_Planner.SQL_Patterns.AGGREGATEPatterns;

	public class HAVINGClause
	{
    
        List<ISQLPatternEater> _HAVINGparts;

        public HAVINGClause(List<ISQLPatternEater> HAVINGParts)
        {
            _HAVINGparts = HAVINGParts;
        }
        public List<TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get
            {
                List<TABLEFIELDSPECIFIER> toReturn = new List<TABLEFIELDSPECIFIER>();
                foreach (ISQLPatternEater pat in _HAVINGparts)
                {
                    // Every part is taken to be a CONDITION; any other part leaves condi null and
                    // the member access below throws.
                    CONDITION condi = pat as CONDITION;
                    foreach (object o in new object[] { condi.LHS, condi.RHS })
                    {
                        TABLEFIELDSPECIFIER tFS = null;

                        // Exact type checks: an operand of a derived type is not collected.
                        if (o.GetType() == typeof(TABLEFIELDSPECIFIER))
                        {
                            tFS = (TABLEFIELDSPECIFIER)o;
                        }
                        else if (o.GetType() == typeof(AGGREGATE))
                        {
                            AGGREGATE ag = (AGGREGATE)o;
                            // An aggregate contributes only when its argument is itself a field
                            // specifier.
                            if (ag.Argument.GetType() == typeof(TABLEFIELDSPECIFIER))
                            {
                                tFS = (TABLEFIELDSPECIFIER)(object)ag.Argument;
                            }
                        }

                        if (tFS != null)
                        {
                            bool exist = false;
                            // Duplicates are judged by table and field name without case, so t.a
                            // and T.A give one entry, the first one seen.
                            foreach (TABLEFIELDSPECIFIER t in toReturn)
                            {
                                if (t.TableName.ToUpper() == tFS.TableName.ToUpper() && t.FieldName.ToUpper() == tFS.FieldName.ToUpper())
                                {
                                    exist = true;
                                }
                            }
                            if (!exist)
                            {
                                toReturn.Add(tFS);
                            }
                        }
                    }
                }
                return toReturn;
            }
        }
        public override string ToString()
        {
            
            return ToString(null);
        }

        public string ToString(Utilities.Renamer renamer)
        {
            string toReturn = "";
            foreach (object o in _HAVINGparts)
            {
                toReturn += Utilities.GetCorrectToString(o, renamer);
            }
            // An empty part list gives an empty string, with no HAVING keyword.
            if (toReturn != "")
            {
                toReturn = " HAVING " + toReturn;
            }
            return toReturn;
        }  
	}
}

/*
 * Recognises a qualified field reference in a token list, either table.field or
 * connection.table.field where the connection is a number literal, and keeps its parts on the
 * instance. TryEatTableField tests the shorter pattern first at the given start index. It fills
 * ConnectionID, TableName and FieldName from the matched tokens and splits the list into eaten,
 * remaining and original pieces. ToString renders the reference back to SQL, optionally through a
 * caller-supplied renamer, and FieldsInvolved reports the instance itself as its only field.
 */
using System;
using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Token_Types.Unknown;
using SQL_Planner.SQL_Token_Types.Literals;

namespace SQL_Planner.SQL_Patterns.DatabasePatterns
{
    public class TABLEFIELDSPECIFIER : ISQLPatternEater, IArgument, IOperand
    {
        public string ConnectionID { get; set; }
        public string TableName { get; set; }
        public string FieldName { get; set; }
        #region IArgument Members

        public string Alias { get; set; }

        #endregion

        #region ISQLPatternEater Members

        /// <summary>
        /// Works only from index itsp, and tokens before it never appear in the result. Example:
        /// tokens [orders, ., id, AS] with itsp 0 match the first pattern, giving TableName
        /// "orders", FieldName "id", AtePortion as the first three tokens and Remaining as [AS].
        /// </summary>
        public PatternEatResult TryEatTableField(List<ISQLEater> sqlParts, int itsp)
        {
            bool HasType1 = false;
            bool HasType2 = false;
            PatternEatResult _Result = new PatternEatResult();
             _Result.AteSomething=false;
            _Result.AtePortion=new List<ISQLEater>();
            _Result.OriginalBeforEat=new List<ISQLEater>();
            _Result.PatternEater = this;
            _Result.Remaining = new List<ISQLEater>();

            // TableName.FieldName
            Type[] PatternType1 =
            {
                typeof(UNKOWNWord),
                typeof(Period),
                typeof(UNKOWNWord)

            };
            HasType1 = Utilities.DoesSQLPatternMatch2(PatternType1, sqlParts, itsp);

            // ConnectionID.TableName.FieldName
            Type[] PatternType2 =
            {
                typeof(NumberLiteral),
                typeof(Period),
                typeof(UNKOWNWord),
                typeof(Period),
                typeof(UNKOWNWord)

            };
            // Because the three-token pattern is tried first, the five-token form is considered
            // only when table.field does not match at itsp.
            if (!HasType1)
            HasType2 = Utilities.DoesSQLPatternMatch2(PatternType2, sqlParts, itsp);

            if (HasType1 || HasType2)
            {
                int _cnt = 0;
                _Result.AteSomething = true;

                Type[] PatternTypeMatched = null;
                if (HasType1)
                {
                    PatternTypeMatched = PatternType1;
                    // Offsets 0, 2 and 4 skip the Period tokens, and each part is taken from that
                    // token's own AtePortion text.
                    this.TableName = sqlParts[itsp].AtePortion;
                    this.FieldName = sqlParts[2+itsp].AtePortion;
                }
                else if (HasType2)
                {
                    PatternTypeMatched = PatternType2;
                    this.ConnectionID = sqlParts[itsp].AtePortion;
                    this.TableName = sqlParts[2+itsp].AtePortion;
                    this.FieldName = sqlParts[4+itsp].AtePortion;
                }
                _cnt = 0;
                for (; _cnt<PatternTypeMatched.Length;_cnt++)
                    _Result.AtePortion.Add(sqlParts[_cnt+itsp]);
                _cnt = PatternTypeMatched.Length + itsp;
                 for (; _cnt<sqlParts.Count ;_cnt++)
                     _Result.Remaining.Add(sqlParts[_cnt]);
                 // OriginalBeforEat starts at itsp, not at zero, so it equals the eaten tokens
                 // followed by Remaining.
                 _cnt = itsp;
                 for (; _cnt < sqlParts.Count; _cnt++)
                     _Result.OriginalBeforEat.Add(sqlParts[_cnt]);
                this._AtePortion = _Result.AtePortion;

            }
            return _Result;
        }

        private List<ISQLEater> _AtePortion;
        public List<ISQLEater> AtePortion
        {
            get
            {
                return _AtePortion;
            }
            set { _AtePortion = value; }
        }
        public PatternEatResult TryEat(List<ISQLEater> sqlParts)
        {
            throw new NotImplementedException();
        }

        public override string ToString()
        {
            return ToString((Utilities.Renamer)null);
		}

        public string ToString(Utilities.Renamer renamer)
        {
			if (renamer != null)
				return renamer(this);
			else return Utilities.WrapSQLTableOrField(this.TableName) + "." + Utilities.WrapSQLTableOrField(this.FieldName) + ((!string.IsNullOrEmpty(this.Alias) && (Utilities.CurrentSQLExecutionContext != default(Utilities.SQLExecutionContext))) ? " AS " + this.Alias : "");
        }

        #endregion




        public List<object> TryEatMixed(List<object> tokensOrPatterns, object leftNeighbour, int itsp)
        {
            throw new NotImplementedException();
        }

        #region ISQLPatternEater Members


        public List<TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get
            {
                // A new one-element list is built on every read, so changes made to a returned
                // list do not persist.
                List<TABLEFIELDSPECIFIER> dummy = new List<TABLEFIELDSPECIFIER>();
                dummy.Add(this);
                return dummy;
            }
            set
            {
                throw new NotImplementedException();
            }
        }
        #endregion
    }
}

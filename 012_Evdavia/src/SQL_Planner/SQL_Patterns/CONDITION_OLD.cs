/*
 * Matches one comparison in a token list, shaped as a boolean-operator slot, an operand, a
 * comparator and another operand, and renders it back to SQL. TryEat hands the four type groups to
 * Utilities.TryEatMixedBag and, on a match, copies the four matched parts into fields by position;
 * ToString later reads those fields, so it only works after a successful TryEat. TryEatMixed and
 * FieldsInvolved throw NotSupportedException, so callers must not use them.
 */
namespace SQL_Planner.SQL_Patterns
{
	using SQL_Planner.Interfaces;
	using System.Collections.Generic;
	using System;
	using SQL_Planner;
	using SQL_Planner.SQL_Token_Types;
	using SQL_Planner.SQL_Token_Types.Keywords;
	using SQL_Planner.SQL_Token_Types.Literals;
	using System.Windows.Forms;
	using System.Data.SqlClient;
	using ADODB;
	using SQL_Planner.SQL_Patterns;
	using SQL_Planner.SQL_Patterns.DatabasePatterns;
	using SQL_Planner.SQL_Patterns.AGGREGATEPatterns;

	public class CONDITION_OLD : ISQLPatternEater, IConditionContainerOperand
	{
		private ISQLEater _booleanOperator;

		private object _LHS;

		private Comparator _comparator;

		private object _RHS;

		/// <summary>
		/// Set to the consumed list itself, while the returned result gets a copy.
		/// </summary>
		private List<ISQLEater> _atePortion;

        public ISQLEater BooleanOperator
        {
            get { return _booleanOperator; }
            set { _booleanOperator = value; }
        }

        public object LHS { get { return _LHS; } }

        public object RHS { get { return _RHS; } }

        public Comparator Comparator { get { return _comparator; } }

        public List<ISQLEater> AtePortion
        {
            get { return _atePortion; }
            set { _atePortion = value; }
        }

        public PatternEatResult TryEat(List<ISQLEater> sqlParts)
        {
            PatternEatResult PatternEatResult = new PatternEatResult();
            // These defaults are what a failed match returns: nothing eaten and empty lists; the
            // fields keep values from any earlier match.
            PatternEatResult.AteSomething = false;
            PatternEatResult.AtePortion = new List<ISQLEater>();
            PatternEatResult.OriginalBeforEat = new List<ISQLEater>();
            PatternEatResult.PatternEater = this;
            PatternEatResult.Remaining = new List<ISQLEater>(); ;

			// The null entry is passed to TryEatMixedBag as a third choice for the first slot;
			// ToString tolerates a null BooleanOperator.
			Type[] BoolOps = new Type[3] { typeof(AND), typeof(OR), null };
            // Operands may be an aggregate, a table field, a single-quoted string or a number;
            // both operand slots use this same group.
            Type[] Operandtypes = new Type[4] { typeof(AGGREGATE),typeof(TABLEFIELDSPECIFIER), typeof(SingleQuoteStringLiteral), typeof(NumberLiteral) };
            Type[] Comps = new Type[1] { typeof(Comparator) };

            Type[][] SQLTypesGroup =
           {
              BoolOps,Operandtypes, Comps, Operandtypes, 
            };

            Evdavia.UNISQL.MixedBagEatResult meResult = Utilities.TryEatMixedBag(SQLTypesGroup, sqlParts);

            if (meResult.IsMatch)
            {
                // MatchParts follows the order of SQLTypesGroup: boolean operator, left operand,
                // comparator, right operand.
                this.BooleanOperator = (ISQLEater)meResult.MatchParts[0];
                this._LHS = meResult.MatchParts[1];
                this._comparator = (Comparator)meResult.MatchParts[2];
                this._RHS = meResult.MatchParts[3];

                this.AtePortion = meResult.Consumed;
                PatternEatResult.AtePortion = Utilities.CopyListOfSQLEaters(meResult.Consumed);
                PatternEatResult.AteSomething = true;
                PatternEatResult.OriginalBeforEat = Utilities.CopyListOfSQLEaters(sqlParts);
                PatternEatResult.PatternEater = this;
                PatternEatResult.Remaining = meResult.Remaining;

            }
            return PatternEatResult;
        }

        #region IConditionContainerOperand Members

        public override string ToString()
        {

            return ToString(null);

        }

        public string ToString(Utilities.Renamer renamer)
        {
            string toReturn = "";
            toReturn = BooleanOperator != null ? BooleanOperator.ToString() + " " : "";

            // With a renamer, a field operand is replaced by the renamer's text and an aggregate
            // renders itself with it; otherwise, and for literals, the operand's own ToString is
            // used.
            if (LHS.GetType() == typeof(TABLEFIELDSPECIFIER)  && renamer != null)
            {
                toReturn += renamer((ISQLPatternEater)LHS);
            }
            else if (LHS.GetType() == typeof(AGGREGATE)  && renamer != null)
            {
                toReturn += ((AGGREGATE)LHS).ToString(renamer);
            }
            else
            {
                toReturn += LHS.ToString();
            }


            // Only the boolean operator gets a trailing space; operands and comparator are joined
            // directly, each with its own ToString text.
            toReturn += Comparator.ToString();

            if (RHS.GetType() == typeof(TABLEFIELDSPECIFIER) && renamer != null)
            {
                toReturn += renamer((ISQLPatternEater)RHS);
            }
            else if (RHS.GetType() == typeof(AGGREGATE) && renamer != null)
            {
                toReturn += ((AGGREGATE)RHS).ToString(renamer);
            }
            else
            {
                toReturn += RHS.ToString();
            }
            
            return toReturn;
        }

        #endregion

        public List<object> TryEatMixed(List<object> tokensOrPatterns, object leftNeighbour, int itsp)
        {
            throw new NotSupportedException();
        }



        public List<TABLEFIELDSPECIFIER> FieldsInvolved
        {
            get
            {
                throw new NotSupportedException();
            }
            set
            {
                throw new NotSupportedException();
            }
        }
    }
}

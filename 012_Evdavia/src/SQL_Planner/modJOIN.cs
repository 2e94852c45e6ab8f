/*
 * Static helpers for JOIN clauses of a SELECT: TryGetJoin matches the tokens at a given index
 * against four fixed JOIN shapes and fills the IJOIN with its table, optional connection id,
 * optional alias and condition container. ToString turns a filled IJOIN back into SQL text, and
 * FieldsInvolved gathers the fields named in its conditions. Each method reads or writes only the
 * IJOIN it is given, so TryGetJoin must have filled Table and JoinConditionContainer before the
 * other two are used.
 */
using System;
using System.Collections.Generic;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns;
using SQL_Planner.SQL_Token_Types.Keywords;
using SQL_Planner.SQL_Token_Types.Unknown;
using SQL_Planner.SQL_Token_Types.Literals;
using static SQL_Planner.Utilities;
using SQL_Planner.SQL_Patterns.DatabasePatterns;

namespace SQL_Planner
{
	/// <summary>
	/// This pattern add a JOIN to a sql SELECT 
	/// </summary>	
	internal class modJOIN
    {
		/// <summary>
		/// Return all the fields involved in this JOIN, it's used to build lists of fields checked against
		/// data by the ENGINE
		/// </summary>
        public static List<TABLEFIELDSPECIFIER> FieldsInvolved(IJOIN join)
        {
            List<TABLEFIELDSPECIFIER> retval = new List<TABLEFIELDSPECIFIER>();

            foreach (var sqlpart in join.JoinConditionContainer.Parts)
            {
                // The test is on the exact type, so only parts whose runtime type is CONDITION
                // itself are examined; parts of other types, subclasses included, add no fields.
                if (sqlpart.GetType() == typeof(CONDITION))
                {
                    CONDITION condition = (CONDITION)sqlpart;
                    // A side that does not implement ISQLPatternEater adds nothing, and the same
                    // field found on both sides or in several conditions is added each time.
                    if (condition.LHS is ISQLPatternEater)
                        retval.AddRange(((ISQLPatternEater)condition.LHS).FieldsInvolved);

                    if (condition.RHS is ISQLPatternEater)
                        retval.AddRange(((ISQLPatternEater)condition.RHS).FieldsInvolved);
                }
            }
            return retval;
        }

        public static string ToString(IJOIN join, Renamer renamer)
        {
            string retval = "";
            // Exact type comparison again: a class derived from one of these three join types
            // reaches the exception.
            if (join.GetType() == typeof(LEFTJOIN))
                retval = " LEFT";
            else if (join.GetType() == typeof(INNERJOIN))
                retval = " INNER";
            else if (join.GetType() == typeof(RIGHTJOIN))
                retval = " RIGHT";
            else throw new Exception($"Unhandled join type {join.GetType().ToString()}");

            // The alias is written only when non-empty, and ConnectionID is not written at all.
            // For example, table orders with alias o gives " LEFT JOIN " plus the wrapped orders,
            // " AS " plus the wrapped o, then " ON " and the rendered conditions.
            retval += " JOIN " + Utilities.WrapSQLTableOrField(join.Table.TableName) + ((String.IsNullOrEmpty(join.Table.AliasName)) ? "" : " AS " + Utilities.WrapSQLTableOrField(join.Table.AliasName)) + " ON ";
            retval += join.JoinConditionContainer.ToString(renamer);
            return retval;

        }

        /// <summary>
        /// check existence of, and extract join specific tokens 
        /// </summary>
        public static bool TryGetJoin(IJOIN patternEater, string JOINType,
            List<Object> tokensOrPatterns, Object leftNeighbour, int itsp)
        {
            List<Object> pParts = new List<object>();
            bool isFromOtherDB = false;
            bool isAlias = false;
            Type[] Variant1 = null;
            Type[] Variant2 = null;
            Type[] Variant3 = null;
            Type[] Variant4 = null;
            Type[] Variant5 = null;
            Type Inner_or_Left = null;
            // Only these three exact strings set the leading keyword type; any other value leaves
            // it null as the first entry of every variant.
            if (JOINType == "INNER")
                Inner_or_Left = typeof(INNER);
            if (JOINType == "LEFT")
                Inner_or_Left = typeof(LEFT);
            if (JOINType == "RIGHT")
                Inner_or_Left = typeof(RIGHT);
            // first look for "INNER JOIN WhiteSpace*word WhiteSpace+ AS WhiteSpace+ word WhiteSpace+ ON JOINEFLD"
            Variant1 = new Type[] { Inner_or_Left, typeof(WhiteSpaceSequence), typeof(JOIN), typeof(WhiteSpaceSequence),
                typeof(UNKOWNWord), typeof(WhiteSpaceSequence), typeof(AS),
                typeof(WhiteSpaceSequence), typeof(UNKOWNWord), typeof(WhiteSpaceSequence),
                typeof(ON), typeof(CONDITIONCONTAINER) };

            // then look for     "INNER JOIN WhiteSpace*word WhiteSpace+ ON JOINEFLD"
            Variant2 = new Type[] { Inner_or_Left, typeof(WhiteSpaceSequence), typeof(JOIN), typeof(WhiteSpaceSequence),
                typeof(UNKOWNWord), typeof(WhiteSpaceSequence), typeof(ON), typeof(CONDITIONCONTAINER) };

            // then look for "INNER JOIN WhiteSpace*NUMBER.word WhiteSpace+ wordAS WhiteSpace+ word WhiteSpace+ ON JOINEFLD"
            Variant3 = new Type[] { Inner_or_Left, typeof(WhiteSpaceSequence), typeof(JOIN), typeof(WhiteSpaceSequence), 
                typeof(NumberLiteral), typeof(Period), typeof(UNKOWNWord), typeof(WhiteSpaceSequence), typeof(AS),
                typeof(WhiteSpaceSequence), typeof(UNKOWNWord), typeof(WhiteSpaceSequence),
                typeof(ON), typeof(CONDITIONCONTAINER) };

            // then look for     "INNER JOIN WhiteSpace*NUMBER.word WhiteSpace+ ON JOINEFLD"
            Variant4 = new Type[] { Inner_or_Left, typeof(WhiteSpaceSequence), typeof(JOIN), typeof(WhiteSpaceSequence), 
                typeof(NumberLiteral), typeof(Period), typeof(UNKOWNWord), typeof(WhiteSpaceSequence), 
                typeof(ON), typeof(CONDITIONCONTAINER) };

            // Each matching variant sets the flags that the index arithmetic below relies on.
            // Variants 3 and 4 differ from 1 and 2 by a NumberLiteral and a Period before the
            // table name.
            if (Utilities.DoesMixedSQLPatternMatch(Variant1, tokensOrPatterns, itsp))
            {
                Variant5 = Variant1;
                isAlias = true;
            }
            else if (Utilities.DoesMixedSQLPatternMatch(Variant2, tokensOrPatterns, itsp))
                Variant5 = Variant2;
            else if (Utilities.DoesMixedSQLPatternMatch(Variant3, tokensOrPatterns, itsp))
            {
                isFromOtherDB = true;
                isAlias = true;
                Variant5 = Variant3;
            }
            else if (Utilities.DoesMixedSQLPatternMatch(Variant4, tokensOrPatterns, itsp))
            {
                isFromOtherDB = true;
                Variant5 = Variant4;
            }

            if (Variant5 != null)
            {
                // Every matched item, whitespace included, is recorded as consumed, while pParts
                // keeps only the meaningful tokens and patterns.
                for (int i = 0; i < Variant5.Length; i++)
                {
                    patternEater.ConsumedParts.Add(tokensOrPatterns[i + itsp]);
                    if (tokensOrPatterns[i + itsp].GetType() != typeof(WhiteSpaceSequence))
                        pParts.Add(tokensOrPatterns[i + itsp]);
                }
                patternEater.Table = new TABLESPECIFIER();
                // Positions are relative to itsp. For variant 2 the table is at 4 and the
                // condition at 7. For variant 1 the alias is at 8, offset becomes 4, and the
                // condition is at 11, its last element. For variant 3 the connection is at 4,
                // offset 2 puts the table at 6 and the alias at 10, offset 6 puts the condition at
                // 13. For variant 4 the table is at 6 and the condition at 9.
                int offset = 0; // seems clumsy but for now this fixes the other DB issue
                if (isFromOtherDB)
                {
                    patternEater.Table.ConnectionID = ((NumberLiteral)tokensOrPatterns[itsp + 4]).AtePortion;
                    offset = 2;
                }
                patternEater.Table.TableName = ((UNKOWNWord)tokensOrPatterns[itsp + 4 + offset]).AtePortion;
                if (isAlias)
                {
                    patternEater.Table.AliasName = ((UNKOWNWord)tokensOrPatterns[itsp + 8 + offset]).AtePortion;
                    offset += 4;
                }
                patternEater.JoinConditionContainer = (CONDITIONCONTAINER)tokensOrPatterns[itsp + 7 + offset];
            }
            // With no match pParts is empty, so Parts is replaced by an empty list, nothing is
            // consumed and the method returns false.
            patternEater.Parts = pParts;
            return pParts.Count > 0;
        }
    }
}

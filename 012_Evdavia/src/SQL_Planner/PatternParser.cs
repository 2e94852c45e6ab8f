using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Patterns.DatabasePatterns;
using System;
using System.Collections.Generic;
using System.Linq;
using SQL_Planner.SQL_Token_Types;
using Evdavia.UNISQL.SQL_Patterns.SELECTPatterns;
using SQL_Planner.SQL_Token_Types.Keywords;
using SQL_Planner.SQL_Patterns;
using Evdavia.UNISQL.Interfaces;
using SQL_Planner.SQL_Patterns._0Arg_Functions;
using SQL_Planner.SQL_Token_Types.Unknown;
using SQL_Planner.SQL_Token_Types.Literals;
using SQL_Planner.SQL_Patterns._1Arg_Functions;
using SQL_Planner.SQL_Patterns._2Arg_Functions;
using Evdavia.UNISQL.SQL_Patterns._3ArgFunctions;
using Evdavia.UNISQL.SQL_Patterns.ComplexPatterns;

namespace SQL_Planner
{
    /// <summary>
    /// Turns a token list into patterns and sorts them into six clause bins. Parse only appends to
    /// the bins, so a second call on the same instance adds to the first call's results.
    /// </summary>
    class PatternParser
    {
        string _originalSQLQuery;

        public List<ISQLPatternEater> SELECT { get; set; }
        public List<ISQLPatternEater> FROM { get; set; }
        public List<ISQLPatternEater> WHERE { get; set; }
        public List<ISQLPatternEater> GROUPBY { get; set; }
        public List<ISQLPatternEater> HAVING { get; set; }
        public List<ISQLPatternEater> ORDERBY { get; set; }

        



        public PatternParser(string originalSQLQuery)
        {
            _originalSQLQuery = originalSQLQuery;

            this.SELECT = new List<ISQLPatternEater>();
            this.FROM = new List<ISQLPatternEater>();
            this.WHERE = new List<ISQLPatternEater>();
            this.GROUPBY = new List<ISQLPatternEater>();
            this.HAVING = new List<ISQLPatternEater>();
            this.ORDERBY = new List<ISQLPatternEater>();
        }

        /// <summary>
        /// Repeats whole passes of one pattern type until a pass eats nothing, so patterns of that
        /// type can wrap patterns made in the previous pass. The list must not be empty, because
        /// the end check runs only after position 0 has been handled.
        /// </summary>
        private List<object> Refine(List<object> listToRefine, Type typeToRefine)
        {
            List<object> resultRefinedList = new List<object>();

            while (true)
            {
                int i = 0;
                bool isRefined = false;

                
                while (true) // cycling through the sqlParts
                {
                    // A fresh instance is needed at each position because a successful instance is
                    // itself stored in the result in place of the items it ate.
                    object objToEat = Activator.CreateInstance(typeToRefine);
                    object previousObj = null;
                    if (i > 0)
                    {
                        previousObj = listToRefine[i - 1];
                    }

                    // TryEatMixed gets the whole list, the item before position i (null at 0) and
                    // i itself, so a pattern can look both back and ahead.
                    List<object> eat = (List<object>)typeToRefine.InvokeMember("TryEatMixed",
                                  System.Reflection.BindingFlags.InvokeMethod |
                                  System.Reflection.BindingFlags.Public |
                                  System.Reflection.BindingFlags.Instance,
                                  null,
                                  objToEat,
                                  new object[] { listToRefine, previousObj, i });

                    if (eat.Count > 0)
                    {
                        if (resultRefinedList.Count == 0)
                        {
                            //Copy till i as there might be previous refined stuff already in resulting refined list.
                            for (int j = 0; j < i; j++)
                            {
                                resultRefinedList.Add(listToRefine[j]);
                            }
                        }
                        isRefined = true;
                        //We need to know how many items were consumed by the TryEat.
                        resultRefinedList.Add(objToEat);

                        //Get the Patterns that the pattern has eaten, and 
                        //add the counts to i, to make sure we dont re-add the already consumed object parts.

                        List<object> consumed = (List<object>)typeToRefine.InvokeMember("ConsumedParts",
                                  System.Reflection.BindingFlags.GetProperty |
                                  System.Reflection.BindingFlags.Public |
                                  System.Reflection.BindingFlags.Instance,
                                  null,
                                  objToEat,
                                  null);

                        // ConsumedParts must hold at least one item after a successful eat, or i
                        // never advances and this loop does not end.
                        i = i + consumed.Count;
                    }
                    else
                    {
                        resultRefinedList.Add(listToRefine[i]);
                        i = i + 1;
                    }

                    if (i >= listToRefine.Count)
                    {
                        break;
                    }
                }

                // A pass with no eats has copied every item unchanged, so the result list already
                // equals the input.
                if (isRefined == false)
                {
                    break; // No more refinement needed. Refine by TYPE has come to conclusion.
                }
                
                // Work on a copy because the result list is cleared for the next pass.
                listToRefine = Utilities.CopyList(resultRefinedList);
                resultRefinedList.Clear();
            }


            return resultRefinedList;
        }


        /// <summary>
        /// Parses tokens into Patterns. Put them into bins: SELECT, FROM, WHERE etc..
        /// </summary>
        /// <param name="sqlParts"></param>
        public void Parse(List<ISQLEater> sqlParts)
        {
            List<object> objectList = new List<object>();


            //TableFieldSpecifiers have higher precedence over Literal and Function patterns. Therefore eat them into tablefield patterns first.

            int i = 0;

            // Table-field tokens are grouped before any Refine pass, so later patterns see one
            // table-field object instead of its separate tokens.
            while (true) // cycling through the sqlParts
            {
                //Check if TableField pattern can eat one or more of the SQL Parts
                TABLEFIELDSPECIFIER tableField = new TABLEFIELDSPECIFIER();
                PatternEatResult eatResult = tableField.TryEatTableField(sqlParts, i);
                if (eatResult.AteSomething == true)
                {
                    if (objectList.Count == 0)
                    {
                        //Copy till i as there might be refined stuff already in resulting refined list.
                        for (int j = 0; j < i; j++)
                        {
                            objectList.Add(sqlParts[j]);
                        }
                    }
                    //We need to know how many items were consumed by the TryEat.
                    objectList.Add(tableField);
                    i = i + eatResult.AtePortion.Count;
                }
                else
                {
                    objectList.Add(sqlParts[i]);
                    i = i + 1;
                }

                if (i >= sqlParts.Count)
                {
                    break; //eaten everything in the SQL
                }
            }

            // The order of these passes matters, because each pass sees only the objects the
            // earlier passes produced.
            objectList = Refine(objectList, typeof(TOP_N));
            objectList = Refine(objectList, typeof(DISTINCT));
            objectList = Refine(objectList, typeof(Evdavia.UNISQL.SQL_Patterns.DatabasePatterns.ALLFIELDS));
            objectList = Refine(objectList, typeof(ALLTABLEFIELDS));
            objectList = Refine(objectList, typeof(CommaSeparatedValueList));

            int beforeRefineListCount;
            //These are complex typed patterns who may have been eaten in fragments - and remain fragmented.
            //Make sure all Fragments have been eaten into a complete pattern.
            while (true)
            {
                // The round ends when the list length stays the same. Eats that replace exactly
                // one item with one pattern do not change the length, so they alone do not cause
                // another round.
                beforeRefineListCount = objectList.Count;
                objectList = Refine(objectList, typeof(MathExpression));
                objectList = Refine(objectList, typeof(CONDITION));
                objectList = Refine(objectList, typeof(CONDITIONCONTAINER));
                objectList = Refine(objectList, typeof(SQL_Planner.SQL_Patterns._0Arg_Functions._0ArgFunction));
                objectList = Refine(objectList, typeof(SQL_Planner.SQL_Patterns._1Arg_Functions._1ArgFunction));
                objectList = Refine(objectList, typeof(SQL_Planner.SQL_Patterns._2Arg_Functions._2ArgFunction));
                objectList = Refine(objectList, typeof(_3ArgFunction));
                objectList = Refine(objectList, typeof(CASEStatement));

                if (objectList.Count == beforeRefineListCount)
                {
                    break; //That's it, refinement cycle finished.
                }

            }

            //----------------
            objectList = Refine(objectList, typeof(FIRSTTABLE));
            objectList = Refine(objectList, typeof(SQL_Planner.SQL_Patterns.INNERJOIN));
            objectList = Refine(objectList, typeof(SQL_Planner.SQL_Patterns.LEFTJOIN));
            objectList = Refine(objectList, typeof(SQL_Planner.SQL_Patterns.RIGHTJOIN));



            objectList = Refine(objectList, typeof(StringLiteralField));
            objectList = Refine(objectList, typeof(NumberLiteralField));





            //Relocate order by's in select part to order by's in order by part...
            List<object> listFromSELECTPartToORDERBY = new List<object>(); //list for collecting order by as extracted from SELECT's scope and put into the ORDERBY section
            List<object> listForSELECTPart = new List<object>();//the final - relocated - select part of the object list..
            List<object> referenceToListForTraverseSELECT = listForSELECTPart;

            // From the first ORDER token onward, every item goes to the ORDER BY side, and the
            // switch never turns back.
            foreach (Object item in objectList)
            {
                Object eatable = item;


                //Find the ORDER token, everything after this token should be placed in ORDERBY part. Copy that part into the ORDERBY bin.

                
                if (eatable.GetType() == typeof(ORDER))
                {
                    referenceToListForTraverseSELECT = listFromSELECTPartToORDERBY;
                }

                referenceToListForTraverseSELECT.Add(eatable);

            }

            // With no ORDER token, objectList is left unchanged and no ORDERBYItem pass runs.
            if (listFromSELECTPartToORDERBY.Count > 0)
            {
                listFromSELECTPartToORDERBY = Refine(listFromSELECTPartToORDERBY, typeof(ORDERBYItem));
                //Replace objectlist with new one that doesnt contain order by's.
                objectList.Clear();
                objectList.AddRange(listForSELECTPart);

                //Add order by's to the end of the objectlist (as they will be sorted into the ORDERBY list)
                objectList.AddRange(listFromSELECTPartToORDERBY);
            }






            //Alias resolution should happen before commas are stripped.

            //remove WhiteSpaceSequence from objectlist
            List<object> bl = new List<object>();
            // Whitespace is dropped before alias resolution, which relies on the alias being the
            // very next item. Commas must still be present at that point, because they mark where
            // an alias ends.
            foreach (Object item in objectList)
            {
                Object eatable = item;
                if (eatable.GetType() == typeof(WhiteSpaceSequence))
                {
                    //ignore it
                }
                else
                    bl.Add(eatable);
            }

            objectList = bl;



            // Aliases are resolved only between the first SELECT and the first FROM. isInFROM is
            // never reset, so a later SELECT does not get alias handling.
            bool isInSELECT = false;
            bool isInFROM = false;
            List<object> resultInPreparationForCommaStripping = new List<object>();



            //Assign alias to SELECTFields
            for (int index = 0; index < objectList.Count; index++)
            {

                Object eatable = objectList[index];

                if (eatable is SELECT)
                {
                    isInSELECT = true;
                    resultInPreparationForCommaStripping.Add(eatable);
                }
                else if (isInSELECT == true && isInFROM == false)
                {
                    if (eatable is FROM)
                    {
                        isInFROM = true;
                        resultInPreparationForCommaStripping.Add(eatable);
                    }
                    else if (eatable is IOperand || eatable is ILiteralSELECTField)
                    {
                        resultInPreparationForCommaStripping.Add(eatable);
                        //Peek to the future next part - is there a literal after this query part? if so, assign as alias.
                        //Peek future for second next part - is there a comma or FROM operator (only valid combinations)?

                        if (index + 2 < objectList.Count - 1)
                        {
                            // This matches "expr alias," and "expr alias FROM". The alias item is
                            // skipped by index++, so it does not reach the output.
                            if ((objectList[index + 1] is ILiteralSELECTField || objectList[index + 1] is UNKOWNWord) &&
                                (objectList[index + 2] is Comma || objectList[index + 2] is FROM))
                            {
                                if (eatable is IOperand)
                                {
                                    IOperand op = eatable as IOperand;
                                    op.Alias = objectList[index + 1].ToString();
                                }
                                if (eatable is ILiteralSELECTField)
                                {
                                    ILiteralSELECTField lit = eatable as ILiteralSELECTField;
                                    lit.Alias = objectList[index + 1].ToString();
                                }
                                index++;
                            }
                        }

                        // This matches "expr AS alias," and "expr AS alias FROM". Both AS and the
                        // alias are skipped.
                        if (index + 3 < objectList.Count - 1)
                        {
                            //This will handle Select a as [b11 m], where alias is inside []
                            if (objectList[index + 1] is AS &&
                                (objectList[index + 2] is ILiteralSELECTField || objectList[index + 2] is UNKOWNWord)
                                &&
                                    (objectList[index + 3] is Comma || objectList[index + 3] is FROM))
                            {
                                if (eatable is IOperand)
                                {
                                    IOperand op = eatable as IOperand;
                                    op.Alias = objectList[index + 2].ToString();
                                }
                                if (eatable is ILiteralSELECTField)
                                {
                                    ILiteralSELECTField lit = eatable as ILiteralSELECTField;
                                    lit.Alias = objectList[index + 2].ToString();
                                }
                                index = index + 2;
                            }
                        }

                    }
                    else
                    {
                        resultInPreparationForCommaStripping.Add(eatable);
                    }
                }
                else
                {
                    resultInPreparationForCommaStripping.Add(eatable);
                }

            }



            objectList = resultInPreparationForCommaStripping;



            //Comma stripping

            bl = new List<object>();
            // Commas are dropped only here, after alias resolution has used them.
            foreach (Object item in objectList)
            {
                Object eatable = item;
                if (eatable.GetType() == typeof(Comma))
                {
                    //ignore it
                }
                else
                    bl.Add(eatable);
            }


            //Make sure all brackets accounted for.

            objectList = bl;

            int open = 0;
            int close = 0;

            // Brackets are counted in every clause except FROM. Any of the other clause keywords
            // turns counting back on.
            bool skipBracketChecks = false;
            foreach (Object item in objectList)
            {
                Object eatable = item;
                if (eatable.GetType() == typeof(SELECT))
                {
                    skipBracketChecks = false;
                }
                if (eatable.GetType() == typeof(FROM))
                {
                    skipBracketChecks = true;
                }
                if (eatable.GetType() == typeof(WHERE))
                {
                    skipBracketChecks = false;
                }
                if (eatable.GetType() == typeof(GROUP))
                {
                    skipBracketChecks = false;
                }
                if (eatable.GetType() == typeof(BY))
                {
                    skipBracketChecks = false;
                }
                if (eatable.GetType() == typeof(HAVING))
                {
                    skipBracketChecks = false;
                }
                if (eatable.GetType() == typeof(ORDER))
                {
                    skipBracketChecks = false;
                }


                if (skipBracketChecks) continue;

                if (eatable.GetType() == typeof(OpenRoundBracket))
                {
                    open = open + 1;
                }
                if (eatable.GetType() == typeof(CloseRoundBracket))
                {
                    close = close + 1;
                }

            }

            // Only the total numbers of open and close brackets are compared, not the order they
            // appear in.
            if (close != open)
            {
                throw new Exception("Invalid sql query - extra/missing round brackets somewhere");
            }





            //Final check - is there something that cant interpreted?

            foreach (Object item in objectList)
            {

                Object eatable = item;

                if (eatable.GetType() == typeof(SELECT)) continue;
                if (eatable.GetType() == typeof(FROM)) continue;
                if (eatable.GetType() == typeof(WHERE)) continue;
                if (eatable.GetType() == typeof(SQL_Planner.SQL_Token_Types.Keywords.GROUP)) continue;
                if (eatable.GetType() == typeof(BY)) continue;
                if (eatable.GetType() == typeof(HAVING)) continue;
                if (eatable.GetType() == typeof(SQL_Planner.SQL_Token_Types.Keywords.ORDER)) continue;
                if (eatable.GetType() == typeof(OpenRoundBracket)) continue;
                if (eatable.GetType() == typeof(CloseRoundBracket)) continue;

                // Anything that is not a clause keyword, a bracket, a pattern or a bare string or
                // number literal causes the query to be rejected.
                if (eatable is ISQLPatternEater)
                {
                    //pattern eater - good
                    continue;
                }


                if (eatable is ISQLEater)
                {
                    if ((eatable.GetType() != typeof(SingleQuoteStringLiteral))
                        &&
                        (eatable.GetType() != typeof(NumberLiteral)))
                        throw new Exception("Invalid sql query near " + _originalSQLQuery.Substring(((eatable as ISQLEater).AteResult.OriginalBeforeEatPtr)));
                    
                }
                else
                {
                    // A non-token object is reported through its ToString only, because it has no
                    // recorded position in the query.
                    throw new Exception("Invalid sql query " + eatable.ToString());
                }

            }

            //Place items in SELECT, FROM, WHERE, GROUPBY etc bins.

            List<ISQLPatternEater> refCurrentList = null;
            for (int idx = 0; idx < objectList.Count; idx++)
            {

                Object item = objectList[idx];
                //Is it a FROM or Select or Where?

                if (item is ISQLEater)
                {
                    // Only a keyword switches the current bin. The keyword itself is never added,
                    // because it is not an ISQLPatternEater.
                    if (item.GetType() == typeof(SELECT))
                    {
                        refCurrentList = this.SELECT;
                    }
                    if (item.GetType() == typeof(FROM))
                    {
                        refCurrentList = this.FROM;
                    }
                    if (item.GetType() == typeof(WHERE))
                    {
                        refCurrentList = this.WHERE;
                    }
                    // GROUP switches to GROUPBY only when BY immediately follows it. Otherwise the
                    // current bin stays as it was.
                    if (item.GetType() == typeof(GROUP))
                    {
                        //** Might be a Group by or part of aggregate function and hence just use as it is..

                        bool isGroupBy = false;
                        if (idx + 1 < objectList.Count)
                        {
                            if (objectList[idx + 1].GetType() == typeof(BY))
                            {
                                isGroupBy = true;
                            }
                        }
                        if (isGroupBy == true)
                        {
                            refCurrentList = GROUPBY;
                        }
                        else
                        {
                            //ignore it, its some agg. function.
                        }


                    }
                    if (item.GetType() == typeof(HAVING))
                    {
                        refCurrentList = HAVING;
                    }
                    // ORDER is handled like GROUP: it switches to ORDERBY only when BY immediately
                    // follows.
                    if (item.GetType() == typeof(SQL_Planner.SQL_Token_Types.Keywords.ORDER))
                    {
                        bool isOrderBy = false;
                        if (idx + 1 < objectList.Count)
                        {
                            if (objectList[idx + 1].GetType() == typeof(BY))
                            {
                                isOrderBy = true;
                            }
                        }
                        if (isOrderBy == true)
                        {
                            refCurrentList = ORDERBY;
                        }
                        else
                        {
                            //ignore it, its some agg. function.
                        }
                    }
                }


                if (refCurrentList == null)
                {
                    // Patterns that come before the first clause keyword are dropped.
                    continue; // we dont start adding any objects until we have found a proper Context Item (SELECT, FROM or WHERE etc)
                }

                // Bare literals and brackets passed the final check but are not placed in any bin.
                if (!(item is ISQLPatternEater)) continue;

                refCurrentList.Add(item as ISQLPatternEater);

            }







        }

    }
}

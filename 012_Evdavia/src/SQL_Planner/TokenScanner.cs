/*
 * Turns a SQL text into a list of typed tokens in three passes. The first pass tries each
 * candidate eater, in a fixed order, against the start of the remaining text and keeps the first
 * one that matches; characters no eater takes are gathered into unknown words. The second pass
 * merges runs of single unknown characters and of whitespace, and turns square-bracketed and
 * double-quoted literals into bare unknown words. The third pass rewrites the first word inside
 * DATEPART( or DATEADD( as a date-part argument token when the matching argument eater accepts it.
 */
using SQL_Planner.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using SQL_Planner.SQL_Token_Types.Keywords;
using Evdavia.UNISQL.SQL_Token_Types.Keywords;
using SQL_Planner.SQL_Token_Types.Aggregate_Functions;
using Evdavia.UNISQL.SQL_Token_Types.Functions;
using Evdavia.UNISQL.SQL_Token_Types.NonSQLFunctions;
using Evdavia.UNISQL.SQL_Token_Types.DataTypes;
using Evdavia.UNISQL.SQL_Token_Types.Database;
using SQL_Planner.SQL_Token_Types.Literals;
using System.Diagnostics;
using SQL_Planner.SQL_Token_Types.Unknown;

namespace SQL_Planner
{
    class TokenScanner
    {
        /// <summary>
        /// Each pass reads the whole list built by the pass before it, so later passes see merged
        /// tokens rather than raw characters. A null argument scans as a single space, because
        /// string concatenation treats null as empty.
        /// </summary>
        public List<ISQLEater> Parse(string FROMClause)
        {
            List<ISQLEater> SQLFinal = new List<ISQLEater>();
            List<ISQLEater> SQLFinalPhase2 = new List<ISQLEater>();
            bool bEnablePerfTimers = false;

            // Order matters here: the scan stops at the first eater whose TryEat succeeds. When
            // two eaters could match the same start, such as the LEFT keyword and LEFTFn, the one
            // listed earlier wins.
            List<ISQLEater> Potentials = new List<ISQLEater>();
            Potentials.Add(new WhiteSpace());
            Potentials.Add(new Comma());
            Potentials.Add(new Comparator());
            Potentials.Add(new OpenRoundBracket());
            Potentials.Add(new CloseRoundBracket());
            Potentials.Add(new Period());
            Potentials.Add(new SELECT());
            Potentials.Add(new Evdavia.UNISQL.SQL_Token_Types.Keywords.TOP());
            Potentials.Add(new Evdavia.UNISQL.SQL_Token_Types.Keywords.DISTINCT());
            Potentials.Add(new Evdavia.UNISQL.SQL_Token_Types.Database.STAR());
            Potentials.Add(new FROM());
            Potentials.Add(new WHERE());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.GROUP());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.BY());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.HAVING());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.ORDER());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.ASC());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.DESC());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.AND());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.OR());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.FULL());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.INNER());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.OUTER());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.LEFT());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.RIGHT());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.JOIN());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.ON());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.AS());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.CASE());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.WHEN());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.THEN());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.ELSE());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Keywords.END());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Aggregate_Functions.SUM());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Aggregate_Functions.AVG());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Aggregate_Functions.MIN());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Aggregate_Functions.MAX());
            Potentials.Add(new SQL_Planner.SQL_Token_Types.Aggregate_Functions.COUNT());
            Potentials.Add(new SUBSTRING());
            Potentials.Add(new CONCAT());
            Potentials.Add(new COALESCE());
            Potentials.Add(new ISNULL());
            Potentials.Add(new LOWER());
            Potentials.Add(new UPPER());
            Potentials.Add(new LTRIM());
            Potentials.Add(new RTRIM());
            Potentials.Add(new TOLONG());
            Potentials.Add(new TOSTRING());
            Potentials.Add(new TODECIMAL());
            Potentials.Add(new DATEPART());
            Potentials.Add(new DATEADD());
            Potentials.Add(new ABS());
            Potentials.Add(new SIGN());
            Potentials.Add(new Evdavia.UNISQL.SQL_Token_Types.Functions.CAST());
            Potentials.Add(new YEAR());
            Potentials.Add(new MONTH());
            Potentials.Add(new DAY());
            Potentials.Add(new GETDATE());
            Potentials.Add(new ROUND());
            Potentials.Add(new LEN());
            Potentials.Add(new CHARINDEX());
            Potentials.Add(new PATINDEX());
            Potentials.Add(new REPLACE());
            Potentials.Add(new CBOOL());
            Potentials.Add(new CDATE());
            Potentials.Add(new CINT());
            Potentials.Add(new CLNG());
            Potentials.Add(new CSTR());
            Potentials.Add(new IIF());
            Potentials.Add(new LCASE());
            Potentials.Add(new LEFTFn());
            Potentials.Add(new MID());
            Potentials.Add(new NOW());
            Potentials.Add(new RIGHTFn());
            Potentials.Add(new UCASE());
            Potentials.Add(new INSTR());
            Potentials.Add(new BIGINT());
            Potentials.Add(new BIT());
            Potentials.Add(new CHAR());
            Potentials.Add(new DATETIME());
            Potentials.Add(new DECIMAL());
            Potentials.Add(new FLOAT());
            Potentials.Add(new INT());
            Potentials.Add(new MONEY());
            Potentials.Add(new NCHAR());
            Potentials.Add(new NUMERIC());
            Potentials.Add(new NVARCHAR());
            Potentials.Add(new REAL());
            Potentials.Add(new SMALLINT());
            Potentials.Add(new TINYINT());
            Potentials.Add(new VARCHAR());
            Potentials.Add(new Operator());
            Potentials.Add(new NumberLiteral());
            // These two literals take constructor arguments. The same arguments are passed again
            // when a matched instance is replaced further down, so the two places must stay in
            // step.
            Potentials.Add(new SingleQuoteStringLiteral("''"));
            Potentials.Add(new DoubleQuoteStringLiteral(""));
            Potentials.Add(new SquareBracketStringLiteral());
            Potentials.Add(new ODBCDateLiteral());
            Potentials.Add(new ODBCTimestampLiteral());
            Potentials.Add(new ACCESSDateLiteral());
            Potentials.Add(new NULL());


            // Holds one timing entry per eater, in the same order as Potentials, so an eater's
            // index is also the index of its entry. The flag above is false, so this block and the
            // other timing steps do nothing.
            List<KeyValuePair<Type, double>> ct = new List<KeyValuePair<Type, double>>();
            Stopwatch sw = new Stopwatch(); // new stopwatch instance
            if (bEnablePerfTimers)
            {
                sw = new Stopwatch(); // new stopwatch instance
                foreach (ISQLEater eater in Potentials)
                {
                    ct.Add(new KeyValuePair<Type, double>(eater.GetType(), 0));
                }
            }

            // With the appended space, the scanned text always ends in a space, so a word at the
            // very end of the input still has a following character, just as it would in the
            // middle of the text.
            string ScanThis = FROMClause + " ";

            // UNKn is the unknown word being extended. It is cleared whenever an eater matches, so
            // consecutive unmatched characters gather into one word, and unmatched text on either
            // side of a token makes two words. AtePortionFeed counts only characters consumed by
            // eaters, not those added to unknown words.
            UNKOWNWord UNKn = null;
            int AtePortionFeed = 0;
            // Each pass either consumes one eater's portion or moves one character into the
            // current unknown word. The loop therefore ends once the text is used up, as long as
            // no eater reports a match with an empty portion.
            while (ScanThis.Length > 0)
            {
                ISQLEater PotentialEater = null; // should never be null when we actually eat something, but the compiler is not picking this up in all cases
                bool bSomthingWasEaten = false;
                for (int i = 0; i < Potentials.Count; i++)
                {
                    if (bEnablePerfTimers)
                    {
                        sw.Reset(); // stop/clear
                        sw.Start();
                    }

                    bool bEatItNow = false;
                    EatResult r = null;
                    if (!bEatItNow)
                    {
                        PotentialEater = Potentials[i];
                        // The eaters shown alongside this scanner also store their result on
                        // themselves, and the code below reads it back through
                        // PotentialEater.AteResult.
                        r = PotentialEater.TryEat(ScanThis);
                    }

                    if (bEnablePerfTimers)
                    {
                        sw.Stop();

                        for (int j = 0; j < ct.Count; j++)
                        {
                            KeyValuePair<Type, double> kvp = ct[i];
                            if (kvp.Key == PotentialEater.GetType())
                            {
                                ct[i] = new KeyValuePair<Type, double>(kvp.Key, kvp.Value + sw.Elapsed.TotalMilliseconds); //"hits"
                                break;
                            }
                        }
                    }

                    if (r.AteSomething)
                    {
                        bSomthingWasEaten = true;
                        UNKn = null;

                        // The offset is taken after advancing, so it points just past the eaten
                        // portion. Example: two characters fall into an unknown word, then a
                        // one-character eater and a four-character eater match; their offsets are
                        // 1 and 5, because the two unknown characters are not counted.
                        AtePortionFeed += r.AtePortion.Length;
                        ScanThis = ScanThis.Substring(r.AtePortion.Length);

                        PotentialEater.AteResult.OriginalBeforeEatPtr = AtePortionFeed;

                        // The matched instance itself goes into the output list. That is why its
                        // slot is refilled below: reusing it would overwrite the AtePortion and
                        // AteResult of a token already in the list.
                        SQLFinal.Add(PotentialEater);
                        SQL_Planner.Utilities.LastEaten = PotentialEater; //hack for SSIS

                        // Pumps pending Windows Forms messages after every token so a hosting
                        // window keeps processing them during long scans; this makes the scanner
                        // depend on System.Windows.Forms.
                        System.Windows.Forms.Application.DoEvents();

                        // if it eat something (and it wasn't unknown), make it fresh again
                        if (PotentialEater.GetType() == typeof(DoubleQuoteStringLiteral))
                        {
                            Potentials[i] = new DoubleQuoteStringLiteral("");
                        }
                        else if (PotentialEater.GetType() == typeof(SingleQuoteStringLiteral))
                        {
                            Potentials[i] = new SingleQuoteStringLiteral("''");
                        }
                        else
                        {
                            // Every other eater is rebuilt by reflection from its full type name
                            // in its own assembly, which needs a public parameterless constructor.
                            // If CreateInstance returns null, the slot holds null and the next
                            // TryEat on it throws.
                            Potentials[i] = PotentialEater.GetType().Assembly.CreateInstance(PotentialEater.GetType().ToString()) as ISQLEater;
                        }
                        // Only the first matching eater is used for this position; the next pass
                        // starts again from the top of Potentials on the shortened text.
                        break;
                    }
                }
                // No eater matched, so one character moves into the current unknown word, which is
                // created first when the previous step was a match.
                if (bSomthingWasEaten == false)
                {
                    if (ScanThis != "")
                    {
                        if (UNKn == null)
                        {
                            UNKn = new UNKOWNWord();
                            // UNKOWNWord is never offered the text through TryEat, so its
                            // EatResult is made by hand. It records the eater-consumed count at
                            // the moment the word starts.
                            UNKn.AteResult = new EatResult();
                            UNKn.AteResult.OriginalBeforeEatPtr = AtePortionFeed;
                            SQLFinal.Add(UNKn);
                            Utilities.LastEaten = UNKn; //hack for SSIS
                        }
                        UNKn.AtePortion += ScanThis.Substring(0, 1);
                        ScanThis = ScanThis.Substring(1);
                    }
                }
            }

            double ctTotal = 0;
            if (bEnablePerfTimers)
            {
                foreach (KeyValuePair<Type, double> pair in ct)
                {
                    KeyValuePair<Type, double> kvp = pair;
                    ctTotal += kvp.Value;
                }
            }

            // U and W hold the run being merged. Each branch closes the other kind of run before
            // extending its own, and any other token closes both before passing through unchanged,
            // so the original order is kept. A run still pending when the loop ends is not added
            // to the output.
            UNKOWNWord U = null;
            WhiteSpaceSequence W = null;
            foreach (ISQLEater dinner in SQLFinal)
            {
                ISQLEater E = dinner;
                if (E.GetType() == typeof(UNKNOWNChar))
                {
                    if (W != null)
                    {
                        SQLFinalPhase2.Add(W);
                    }
                    W = null;

                    if (U == null)
                    {
                        U = new UNKOWNWord();
                        U.AtePortion = "";
                        // The merged word shares the first piece's EatResult, so its offset is the
                        // one recorded for the first piece of the run.
                        U.AteResult = E.AteResult;
                    }
                    U.AtePortion += E.AtePortion;
                }
                else if (E.GetType() == typeof(WhiteSpace))
                {
                    if (U != null)
                    {
                        SQLFinalPhase2.Add(U);
                    }
                    U = null;

                    if (W == null)
                    {
                        W = new WhiteSpaceSequence();
                        W.AtePortion = "";
                        // Likewise, the merged whitespace keeps the EatResult of the first
                        // WhiteSpace in the run.
                        W.AteResult = E.AteResult;
                    }
                    W.AtePortion += E.AtePortion;
                }
                else if (E.GetType() == typeof(SquareBracketStringLiteral))
                {
                    // pull the brackets off
                    if (U != null)
                    {
                        SQLFinalPhase2.Add(U);
                    }
                    U = null;
                    if (W != null)
                    {
                        SQLFinalPhase2.Add(W);
                    }
                    W = null;
                    UNKOWNWord ubl = new UNKOWNWord();
                    // Removes one character from each end, so "[Order Details]" becomes the word
                    // Order Details. An AtePortion shorter than two characters would make Remove
                    // throw.
                    ubl.AtePortion = E.AtePortion.Remove(0, 1);
                    ubl.AtePortion = ubl.AtePortion.Remove(ubl.AtePortion.Length - 1, 1);
                    ubl.AteResult = E.AteResult;
                    SQLFinalPhase2.Add(ubl);
                }
                else if (E.GetType() == typeof(DoubleQuoteStringLiteral))
                {
                    // pull the quotes off
                    if (U != null)
                    {
                        SQLFinalPhase2.Add(U);
                    }
                    U = null;
                    if (W != null)
                    {
                        SQLFinalPhase2.Add(W);
                    }
                    W = null;
                    UNKOWNWord ubl = new UNKOWNWord();
                    // The same stripping applies to double quotes: "col" becomes col, typed as an
                    // unknown word rather than as a string literal.
                    ubl.AtePortion = E.AtePortion.Remove(0, 1);
                    ubl.AtePortion = ubl.AtePortion.Remove(ubl.AtePortion.Length - 1, 1);
                    ubl.AteResult = E.AteResult;
                    SQLFinalPhase2.Add(ubl);
                }
                else
                {
                    if (U != null)
                    {
                        SQLFinalPhase2.Add(U);
                    }
                    U = null;
                    if (W != null)
                    {
                        SQLFinalPhase2.Add(W);
                    }
                    W = null;
                    SQLFinalPhase2.Add(E);
                }
            }

            // go in and remove keywords from functions that use non-standard keywords like datepart(day ... doesn't eat day with DAY class b/c it is planned for 
            // someting else like datepart(year,getdate())... this block fixes this stuff too
            List<ISQLEater> SQLFinalPhase3 = new List<ISQLEater>();
            // A small state machine. DATEPART or DATEADD arms it, whitespace sequences pass
            // without disturbing it, an opening bracket after an armed function starts the test,
            // and the next unknown word is the one tested. Any other token resets every flag, and
            // so does the tested word itself, so only the first argument is ever rewritten.
            bool bInDatePart = false;
            bool bInDateAdd = false;
            bool bInWhatToDoDoneTest = false;
            bool bInSomething = false;
            foreach (ISQLEater dinner in SQLFinalPhase2)
            {
                ISQLEater E = dinner;
                if (E.GetType() == typeof(DATEPART))
                {
                    bInDatePart = true;
                    bInSomething = true;
                    SQLFinalPhase3.Add(E);
                }
                else if (E.GetType() == typeof(DATEADD))
                {
                    bInDateAdd = true;
                    bInSomething = true;
                    SQLFinalPhase3.Add(E);
                }
                else if (E.GetType() == typeof(WhiteSpaceSequence))
                {
                    SQLFinalPhase3.Add(E);
                }
                else if (E.GetType() == typeof(OpenRoundBracket) && bInSomething)
                {
                    SQLFinalPhase3.Add(E);
                    bInWhatToDoDoneTest = true;
                }
                else if (E.GetType() == typeof(UNKOWNWord) && bInWhatToDoDoneTest)
                {
                    if (bInDatePart)
                    {
                        // Example: DATEPART, an opening bracket and the word yy arrive in turn. If
                        // DATEPART_DATEPARTARG accepts "yy", that eater takes the word's place in
                        // the list; otherwise the word passes through as it was.
                        DATEPART_DATEPARTARG DPARG = new DATEPART_DATEPARTARG();
                        // The argument eater runs on the whole word. Its result comes from this
                        // call rather than from the scan, so the replacement carries no offset set
                        // by the scanner.
                        EatResult R2 = DPARG.TryEat(E.AtePortion);
                        if (R2.AteSomething)
                        {
                            SQLFinalPhase3.Add(DPARG);
                        }
                        else
                        {
                            SQLFinalPhase3.Add(E);
                        }
                    }
                    else if (bInDateAdd)
                    {
                        // Same test for DATEADD, using its own argument eater, so each function
                        // has its own rules for which words count as a date part.
                        DATEADD_DATEPARTARG DPARG = new DATEADD_DATEPARTARG();
                        EatResult R2 = DPARG.TryEat(E.AtePortion);
                        if (R2.AteSomething)
                        {
                            SQLFinalPhase3.Add(DPARG);
                        }
                        else
                        {
                            SQLFinalPhase3.Add(E);
                        }
                    }
                    else
                    {
                        SQLFinalPhase3.Add(E);
                    }

                    bInDateAdd = false;
                    bInDatePart = false;
                    bInWhatToDoDoneTest = false;
                    bInSomething = false;
                }
                else
                {
                    // Any token outside the pattern, including a bracket that follows no armed
                    // function, clears the state and passes through unchanged.
                    bInDateAdd = false;
                    bInDatePart = false;
                    bInWhatToDoDoneTest = false;
                    bInSomething = false;
                    SQLFinalPhase3.Add(E);
                }
            }




            return SQLFinalPhase3;
        }
    }

}

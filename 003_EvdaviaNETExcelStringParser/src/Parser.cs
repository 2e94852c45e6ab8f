/*
 * Replaces each [CELLVALUE(Sheet!Cell)] token in a text with the value read from that cell of a
 * late-bound workbook object. SubStituteExcelValues first calls ExtractFormulae repeatedly; each
 * call cuts out the next token and leaves a numbered [[n]] marker in its place, and the tokens are
 * collected in an array indexed by n. The markers are then reduced to [n], and each token is
 * resolved in turn through DoesSheetExist, the workbook's WorkSheets member, DoesRangeExist and
 * the range's Value. Each marker is finally replaced by that value, by a missing-range note, or by
 * the invalid-sheet text that modLangResource supplies.
 */
using System;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic;

namespace Evdavia.NET.ExcelStringParser
{
    public class Parser
    {
        /// <summary>
        /// Book is only read here, through late binding. The method returns the input text with
        /// every resolvable token expanded. With no tokens, the text is returned with only the [[
        /// and ]] reduction below applied.
        /// </summary>
        public string SubStituteExcelValues(string TheString, 
                                            ref object Book)
        {
            string functionReturnValue = null;
            int lngCtr = 0;
            // lngPtr counts every ExtractFormulae call. Because the loop stops at the first call
            // that finds nothing, lngPtr stays equal to lngCtr for each stored token, so marker n
            // always matches result index n.
            int lngPtr = 0;

            object objFormula = null;
            string strCell;
            string[] strTemp;
            string strSheetName, strRef;
            object rngTemp = null;
            object objSheetTemp = null;

            // Set when the reference has no sheet part, names ACTIVESHEET, or names a sheet that
            // DoesSheetExist cannot find; the marker then gets the invalid-sheet text.
            bool blnSkip = false;

            object result = null;

            object[] argsArray;

            do
            {
                // Each successful call removes one token from TheString, so the loop ends once no
                // [CELLVALUE followed by a ] remains.
                objFormula = ExtractFormulae(ref TheString, lngPtr);
                lngPtr++;
                if (!Information.IsNothing(objFormula))
                {
                    if (lngCtr == 0)
                    {
                        result = new object[lngCtr + 1];
                    }
                    else
                    {
                        // Copies the existing entries into an array one slot larger, so three
                        // tokens leave indices 0, 1 and 2 filled in the order the markers were
                        // numbered.
                        result = (object[])Utils.CopyArray((Array)result, 
                                                           new object[lngCtr + 1]);
                    }

                    NewLateBinding.LateIndexSet(result, 
                                                new object[] {
                lngCtr,
                objFormula
            }, null);
                    lngCtr = lngCtr + 1;
                }
            } while (!Information.IsNothing(objFormula));

            // Reduces each [[n]] marker to [n], the form the replacements below look for. Every
            // other [[ or ]] in the text is reduced the same way.
            TheString = Strings.Replace(TheString, "[[", "[", 1);
            TheString = Strings.Replace(TheString, "]]", "]", 1);

            int lngCtrMax;

            if (lngCtr > 0)
            {
                // lngCtr is reused as the loop index, running from 0 to the last stored token.
                for (lngCtrMax = lngCtr - 1, lngCtr = 0; 
                     lngCtr <= lngCtrMax; 
                     lngCtr++)
                {
                    // Together with the next statement, this strips the wrapper so a token such as
                    // [CELLVALUE(Sheet1!B2)] becomes Sheet1!B2; Replace removes every occurrence
                    // of each fragment within the token.
                    NewLateBinding.LateIndexSet(result, 
                                                new object[] {
                    lngCtr,
                    Strings.Replace(
                        Conversions.ToString(NewLateBinding.LateIndexGet(
                                                 result, 
                                                 new object[] {
                        lngCtr
                    }, null)), 
                                                "[CELLVALUE(", "", 1)
                }, null);
                    NewLateBinding.LateIndexSet(result, 
                                                argsArray = new object[] {
                    lngCtr,
                    Strings.Replace(
                        Conversions.ToString(NewLateBinding.LateIndexGet(
                                                 result, 
                                                 new object[] {
                        lngCtr
                    }, null)), 
                                                ")]", "", 1)
                }, null);

                    blnSkip = false;

                    strCell = 
                        Conversions.ToString(NewLateBinding.LateIndexGet(
                                                 result, 
                                                 new object[] {
                    lngCtr
                }, null));

                    // A reference without ! has no sheet part, so it is reported as an invalid
                    // sheet reference rather than read from any sheet.
                    if (strCell.Contains("!"))
                    {
                        strTemp = 
                            strCell.Split(new char[] { '!' });
                        // Only the first two parts are used, so Sheet1!B2 gives sheet Sheet1 and
                        // cell B2; any further ! parts are ignored.
                        strSheetName = 
                            strTemp[strTemp.GetLowerBound(0)];
                        strCell = strTemp[strTemp.GetLowerBound(0) + 
                                          1];

                        // The name is uppercased before a binary compare, so ActiveSheet in any
                        // casing is rejected as a sheet name.
                        if (Operators.CompareString(strSheetName.ToUpper(), 
                                                    "ACTIVESHEET", false) == 
                            0)
                        {
                            blnSkip = true;
                        }
                        else if (DoesSheetExist(strSheetName, 
                                                ref Book))
                        {
                            // Fetches the named sheet through the workbook's WorkSheets member.
                            // The name is passed with copy-back enabled, so the next statement
                            // reads back whatever the late-bound call left in the argument.
                            objSheetTemp = NewLateBinding.LateGet(Book, 
                                                                  null, 
                                                                  "WorkSheets", 
                                                                  argsArray = new object[] {
                            strSheetName
                        }, null, null, new bool[] {
                                true });
                            strSheetName = 
                                (string)Conversions.ChangeType(argsArray[0], 
                                                               typeof(string));
                            // rngTemp now holds the sheet, which serves as the container for
                            // DoesRangeExist and for the Range lookup below.
                            rngTemp = objSheetTemp;
                        }
                        else
                        {
                            blnSkip = true;
                        }
                    }
                    else
                    {
                        blnSkip = true;
                    }

                    // This branch is reached only after a sheet was found, so rngTemp holds that
                    // sheet here.
                    if (!blnSkip)
                    {
                        // DoesRangeExist catches every error of its probe, so an address the sheet
                        // rejects yields the missing-range note instead of an exception.
                        if (DoesRangeExist(strCell, ref rngTemp))
                        {
                            object objCell = NewLateBinding.LateGet(rngTemp, 
                                                                    null, 
                                                                    "Range", 
                                                                    argsArray = new object[] {
                        strCell
                    }, null, null, new bool[] {
                                    true 
                                });
                            strCell = 
                                (string)Conversions.ChangeType(argsArray[0], 
                                                               typeof(string));

                            // An empty cell, whose Value is null, leaves this empty, so its marker
                            // is simply removed from the text.
                            strRef = "";

                            object objValue = 
                                NewLateBinding.LateGet(objCell, 
                                                       null, 
                                                       "Value", 
                                                       new object[0], 
                                                       null, 
                                                       null, 
                                                       null);
                            if (objValue != null)
                            {
                                // Each branch reads Value again. A string is used as it is, a
                                // multi-cell range returns an array, and any other value, such as
                                // a number, goes through ToString.
                                if (objValue is string)
                                {
                                    strRef = 
                                        Conversions.ToString(NewLateBinding.LateGet(objCell, 
                                                                                    null, 
                                                                                    "Value", 
                                                                                    new object[0], 
                                                                                    null, 
                                                                                    null, 
                                                                                    null));
                                }
                                else if (NewLateBinding.LateGet(objCell, 
                                                                null, 
                                                                "Value", 
                                                                new object[0], 
                                                                null, 
                                                                null, 
                                                                null) is Array)
                                {
                                    var enumerator = default(System.Collections.IEnumerator);

                                    try
                                    {
                                        enumerator = ((System.Collections.IEnumerable)NewLateBinding.LateGet(objCell, 
                                                                                                             null, 
                                                                                                             "Value", 
                                                                                                             new object[0], 
                                                                                                             null, 
                                                                                                             null, 
                                                                                                             null)).GetEnumerator();
                                        while (enumerator.MoveNext())
                                        {
                                            object item = RuntimeHelpers.GetObjectValue(enumerator.Current);
                                            // Items whose string form is null or empty are
                                            // skipped, so blank cells add no extra separators.
                                            if (!string.IsNullOrEmpty(Conversions.ToString(item)))
                                            {
                                                strRef = Conversions.ToString(Operators.AddObject(strRef, Operators.ConcatenateObject(item, "; ")));
                                            }
                                        }
                                    }
                                    finally
                                    {
                                        if (enumerator is IDisposable)
                                        {
                                            (enumerator as IDisposable).Dispose();
                                        }
                                    }
                                    // Removes the final separator: cells a, blank and b give "a;
                                    // b; " and then "a; b". When no cell is non-empty, strRef
                                    // stays empty and is left alone.
                                    if (strRef.IndexOf("; ") >= 0)
                                    {
                                        strRef = strRef.Substring(0, strRef.Length - 2);
                                    }
                                }
                                else
                                {
                                    strRef = NewLateBinding.LateGet(objCell, 
                                                                    null, 
                                                                    "Value", 
                                                                    new object[0], 
                                                                    null, 
                                                                    null, 
                                                                    null).ToString();
                                }
                            }

                            // Replaces every [n] in the text with the cell text, including any
                            // identical bracketed number that was already part of the input.
                            TheString = 
                                Strings.Replace(TheString, 
                                                "[" + Conversions.ToString(lngCtr) + 
                                                "]", strRef, 1);
                        }
                        else
                        {
                            // The note keeps the address exactly as written after the !, for
                            // example [MISSING RANGE <B2>].
                            TheString = 
                                Strings.Replace(TheString, 
                                                "[" + Conversions.ToString(lngCtr) + 
                                                "]", "[MISSING RANGE <" + strCell + 
                                                ">]", 1);
                        }
                    }
                    else
                    {
                        // Uses the host's localized text when a resource provider is registered,
                        // and otherwise the literal default.
                        TheString = 
                            Strings.Replace(TheString, 
                                            "[" + Conversions.ToString(lngCtr) + 
                                            "]", modLangResource.GetResValue(modLangResource.PARSER_INVALIDSHEETREF, 
                                                                             "[Invalid Sheet Reference]"), 
                                            1);
                    }
                }
            }

            functionReturnValue = TheString;

            return functionReturnValue;
        }

        /// <summary>
        /// Returns the 1-based position of the first [CELLVALUE, or 0 when it is absent, as
        /// Strings.InStr does. The search uses the default binary compare, so it is case-sensitive.
        /// </summary>
        private int FindCellValueVarStart(string Data)
        {
            var functionReturnValue = 0;

            functionReturnValue = Strings.InStr(Data, "[CELLVALUE");

            return functionReturnValue;
        }

        /// <summary>
        /// Returns the 1-based position of the first ] at or after StartAt, or 0 when there is
        /// none. A token therefore ends at its first closing bracket.
        /// </summary>
        private int FindCellValueVarEnd(int StartAt, 
                                        string Data)
        {
            var functionReturnValue = 0;

            functionReturnValue = Strings.InStr(StartAt, 
                                                Data, "]");

            return functionReturnValue;
        }

        /// <summary>
        /// Cuts the first token out of DataString and returns it as a string boxed in object, or
        /// returns null when no complete token remains. The caller sees the inserted marker through
        /// the ref parameter.
        /// </summary>
        private object ExtractFormulae(ref string DataString, 
                                       int lngFormulaNumber)
        {
            object functionReturnValue = null;

            int lngStart, lngEnd;

            lngStart = FindCellValueVarStart(DataString);

            if (lngStart > 0)
            {
                // A [CELLVALUE with no ] after it gives 0 here, so null is returned and the
                // caller's loop stops.
                lngEnd = FindCellValueVarEnd(lngStart, DataString);

                if (lngEnd > 0)
                {
                    // For the text ab[CELLVALUE(S!A1)]cd, lngStart is 3 and lngEnd is 19, so Mid
                    // takes 17 characters: the whole token, including both brackets.
                    functionReturnValue = 
                        Strings.Mid(DataString, lngStart, 
                               (lngEnd - lngStart) + 1);
                    // Rebuilds the text from the part before the token, the marker [[n]] and the
                    // part after it, so with number 0 the example becomes ab[[0]]cd. The marker
                    // contains no [CELLVALUE, so the next search moves on to the following token.
                    DataString = Strings.Left(DataString, 
                                              lngStart - 1) + "[[" + 
                                 Conversions.ToString(lngFormulaNumber) + 
                                 "]]" + Strings.Mid(DataString, 
                                                     lngEnd + 1);
                }
            }

            return functionReturnValue;
        }

        /// <summary>
        /// Returns true when Range(Name) on TheSheet resolves and its Column can be read; any
        /// exception from the late-bound calls gives false.
        /// </summary>
        public bool DoesRangeExist(string Name, 
                                   ref object TheSheet)
        {
            bool functionReturnValue = false;

            string strTestName = "";
            object[] argsArray;

            try
            {
                // Reading Column forces the range to be resolved, so an address the sheet rejects
                // fails here and ends up in the catch.
                strTestName = 
                    Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateGet(TheSheet, 
                                                                                       null, 
                                                                                       "Range", 
                                                                                       argsArray = new object[] {
            Name
        }, null, null, new bool[] { 
                                              true }), 
                                                                null, 
                                                                "Column", 
                                                                new object[0], 
                                                                null, 
                                                                null, 
                                                                null));
                Name = 
                    (string)Conversions.ChangeType(argsArray[0], 
                                                   typeof(string));
                functionReturnValue = true;
            }
            catch (Exception exc)
            {
                // Records and then clears the Visual Basic error state, so a failed probe leaves
                // no pending Err behind.
                ProjectData.SetProjectError(exc);
                functionReturnValue = false;
                ProjectData.ClearProjectError();
            }

            return functionReturnValue;
        }

        /// <summary>
        /// Works the same way as DoesRangeExist, but uses the workbook's Sheets collection and the
        /// sheet's Name; it returns true only when both late-bound reads succeed.
        /// </summary>
        public bool DoesSheetExist(string Name, 
                                   ref object TheBook)
        {
            bool functionReturnValue = false;

            string strTestName;
            object[] argsArray;

            try
            {
                strTestName = 
                    Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateGet(TheBook, 
                                                                                       null, 
                                                                                       "Sheets", 
                                                                                       argsArray = new object[] {
            Name
        }, null, null, new bool[] { 
                                              true }), 
                                                                null, 
                                                                "Name", 
                                                                new object[0], 
                                                                null, 
                                                                null, 
                                                                null));
                Name = 
                    (string)Conversions.ChangeType(argsArray[0], 
                                                   typeof(string));
                functionReturnValue = true;
            }
            catch (Exception exc)
            {
                ProjectData.SetProjectError(exc);
                functionReturnValue = false;
                ProjectData.ClearProjectError();
            }

            return functionReturnValue;
        }
    }
}

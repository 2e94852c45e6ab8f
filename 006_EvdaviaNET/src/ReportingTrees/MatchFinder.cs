/*
 * Finds spreadsheet values that fall under a report tree branch. The worksheet is reached through
 * late-bound reflection calls on its Cells, Range and Value members. These read the search column,
 * an optional filter column and any extra display columns between startRow and endRow as arrays. A
 * non-empty search value is kept when a branch's match rule accepts it and the branch's filter
 * value agrees with that row's filter cell. The extra columns' values for each kept row are
 * returned alongside it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Evdavia.NET.ReportTreeInterfaces;
using Evdavia.XLBI;

namespace Evdavia.NET.ReportingTrees
{
    public class MatchFinder
    {

 
         /// <summary>
         /// A branch whose SimpleFilterValue equals this marker accepts any value in the filter
         /// column.
         /// </summary>
         const string COMPANY_ANY = "@ANY";
        /// <summary>
        /// Rollup search with no extra display columns; the empty list of their values is
        /// discarded.
        /// </summary>
        public static List<string> FindWorksheetMatches(object workSheet, int columnToSearch, long startRow, long endRow, ReportTreeEntity startingFromTreeBranch, ReportTreeInfo reportTreeInfo)
        {
            List<string[]> otherDisplayColumnsValues = new List<string[]>(); ;
            return FindWorksheetMatches(workSheet, columnToSearch, startRow, endRow, startingFromTreeBranch, new int[] { }, out otherDisplayColumnsValues,false, reportTreeInfo);
        }

        /// <summary>
        /// Same as above, but the caller chooses whether to roll up into descendants.
        /// </summary>
        public static List<string> FindWorksheetMatches(object workSheet, int columnToSearch, long startRow, long endRow, ReportTreeEntity startingFromTreeBranch, bool norollup, ReportTreeInfo reportTreeInfo)
        {
            List<string[]> otherDisplayColumnsValues = new List<string[]>(); ;
            return FindWorksheetMatches(workSheet, columnToSearch, startRow, endRow, startingFromTreeBranch, new int[] { }, out otherDisplayColumnsValues, norollup, reportTreeInfo);
        }


        /// <summary>
        /// Returns matched values in row order. otherDisplayColumnsValues gets one array per
        /// matched value at the same index, each holding that row's cells from otherDisplayColumns
        /// in the order given.
        /// </summary>
        public static List<string> FindWorksheetMatches(object workSheet, int columnToSearch, long startRow, long endRow, ReportTreeEntity startingFromTreeBranch, int[] otherDisplayColumns, out List<string[]> otherDisplayColumnsValues, bool norollup, ReportTreeInfo reportTreeInfo)
        {
            otherDisplayColumnsValues = new List<string[]>();
            List<string> retVal = new List<string>();
            
            
            // Cells(row, column) gives the corner cells and Range(first, last) the block between
            // them, so each column is read with one Value call instead of cell by cell.
            object RangStartValues = workSheet.GetType().InvokeMember("Cells", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { startRow, columnToSearch });
            object RangEndValues = workSheet.GetType().InvokeMember("Cells", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { endRow, columnToSearch });
            object range = workSheet.GetType().InvokeMember("Range", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { RangStartValues, RangEndValues });
            // The block's Value is a two-dimensional array read with GetValue(row, 1). Its row
            // index counts within the block rather than the worksheet, and all columns share it
            // because they span the same rows.
            Array dataToReport = (Array)range.GetType().InvokeMember("Value", System.Reflection.BindingFlags.GetProperty, null, range, null);
            
            // Now add the additional columns also
            Array simpleFilterToReport = null;
            // ColumnToSimpleFilterForValue is passed to Range and only that range's Column number
            // is used; the filter cells are then read over the same rows as the search column.
            if (!string.IsNullOrEmpty(reportTreeInfo.ColumnToSimpleFilterForValue))
            {
                object filterRange = workSheet.GetType().InvokeMember("Range", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { reportTreeInfo.ColumnToSimpleFilterForValue });
                int filterColumn = (int)filterRange.GetType().InvokeMember("Column", System.Reflection.BindingFlags.GetProperty, null, filterRange, null); 
                
                object startCell =workSheet.GetType().InvokeMember("Cells", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { startRow, filterColumn }); 
                  
                object endCell = workSheet.GetType().InvokeMember("Cells", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { endRow, filterColumn }); 

                
                object presetRangeCells = workSheet.GetType().InvokeMember("Range", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { startCell, endCell });
                simpleFilterToReport = (Array)presetRangeCells.GetType().InvokeMember("Value", System.Reflection.BindingFlags.GetProperty, null, presetRangeCells, null);
            }
            var columnsData = new List<Array>();
            foreach (int column in otherDisplayColumns)
            {

                object rangeCellCompanyCode = workSheet.GetType().InvokeMember("Cells", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { startRow, column });
                object rangeCellCompanyCode1 = workSheet.GetType().InvokeMember("Cells", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { endRow, column });
                object presetRangeCompanyCode = workSheet.GetType().InvokeMember("Range", System.Reflection.BindingFlags.GetProperty, null, workSheet, new object[] { rangeCellCompanyCode, rangeCellCompanyCode1 });

                columnsData.Add((Array)presetRangeCompanyCode.GetType().InvokeMember("Value", System.Reflection.BindingFlags.GetProperty, null, presetRangeCompanyCode, null));

            }
            Array testOutput = dataToReport;

            
            for (long row = testOutput.GetLowerBound(0); row <= testOutput.GetUpperBound(0); row++)
            {
                object value = testOutput.GetValue(row,1);
                if (value != null)
                {
                    string strValue = value.ToString();
                    List<IMatchRule> rules = new List<IMatchRule>();
                    List<ReportTreeEntity> branches = new List<ReportTreeEntity>();

                    // norollup restricts the test to the starting branch. Otherwise the starting
                    // branch and all its descendants are tried, each parent before its children.
                    if (norollup)
                    {
                        rules.Add(startingFromTreeBranch.MatchRule);
                        branches.Add(startingFromTreeBranch);
                    }
                    else
                    {
                        rules = startingFromTreeBranch.AllMatchRules;
                        branches = GetAllReportingTreeEntities(startingFromTreeBranch, 0);
                    }
                    

                    // Stays false for a branch with no match rule, because the loop exits as soon
                    // as the flag becomes true, so such a branch never accepts a value.
                    bool bContinue = false;
                    foreach (ReportTreeEntity rtee in branches)
                    {
                        if (rtee.MatchRule != null)
                        {
                            bContinue = rtee.MatchRule.IsMatch(strValue);
                        }
                        
                        // The filter can only reject. With filter cell "200", a branch filter of
                        // "100" rejects the value, while "200", an empty value or "@ANY" leave the
                        // rule result standing; an empty filter cell rejects nothing.
                        if (!string.IsNullOrEmpty(reportTreeInfo.ColumnToSimpleFilterForValue))
                        {
                            object cellValue = (simpleFilterToReport as Array).GetValue(row, 1);
                            if (cellValue != null)
                            {
                                string strCellValue = cellValue.ToString();
                                if (!string.IsNullOrEmpty(rtee.SimpleFilterValue) && rtee.SimpleFilterValue != COMPANY_ANY && strCellValue != rtee.SimpleFilterValue)
                                {
                                    bContinue = false;
                                }
                            }
                        }
						
						// The first branch that passes ends the search, so a row is added once
						// even if several branches match it.
						if( bContinue ) {
							break;
						}	
                        
                    }
                    // Every matching row is added, so a value found on several rows appears
                    // several times in the result.
                    if (bContinue)
                    {
                        retVal.Add(strValue);
                        var otherValues = new List<string>();

                        foreach (var columnData in columnsData)
                        {
                            // Empty cells become empty strings, so each array has exactly one
                            // entry per display column.
                            object value1 = columnData.GetValue(row, 1);
                            if (value1 == null)
                            {
                                otherValues.Add("");
                            }
                            else
                            {
                                otherValues.Add(value1.ToString());
                            }
                        }

                        otherDisplayColumnsValues.Add(otherValues.ToArray());
                    }
                }

            }
            return retVal;
        }


        /// <summary>
        /// Flattens the subtree in depth-first pre-order: the node itself, then each child's
        /// subtree in collection order.
        /// </summary>
        static List<ReportTreeEntity> GetAllReportingTreeEntities(ReportTreeEntity startingFrom, int level)
        {
            List<ReportTreeEntity> retVal = new List<ReportTreeEntity>();
            retVal.Add(startingFrom);
            
            if (startingFrom.Children != null)
            {
                foreach (ReportTreeEntity child in startingFrom.Children)
                {
                    retVal.AddRange(GetAllReportingTreeEntities(child, level + 2));
                }
            }
            return retVal;
        }
    }
}

/*
 * Declares the contracts for the in-memory tables: a public ITable to define columns, load rows
 * and query them, internal views for value lookup and indexes, fluent select and sum builders, and
 * the WHERE entry point for conditions. These are signatures only; all behaviour lies in the
 * implementing classes.
 */
using System;
using System.Collections.Generic;

// Interfaces the tree names but declares nowhere, written from their callers (Database, SELECT,
// Table, the query stages and 031's MemStore / ReportingTreeUnitMatcher).
namespace Sage.BI.Data.BIQueryEngine
{
    // Imported by QueryBuilder.cs and CONDITIONIN.cs; no type of it is used.
}

namespace Sage.BI.Data.MemoryDB
{
    public interface ITable
    {
        string[] ColumnNames { get; }
        /// <summary>
        /// Takes column names and column types as two separate arrays.
        /// </summary>
        void SetColumns(string[] columnNames, Type[] types);
        void AddRow(object[] columnValues);
        /// <summary>
        /// SUM and both filter methods each have two overloads; the second adds an int[] of row
        /// numbers to the filtering.
        /// </summary>
        double SUM(string columnName, string[] filterColumns, object[][] filterColumnValues);
        double SUM(string columnName, string[] filterColumns, object[][] filterColumnValues, int[] additionalRowNumbersToFilter);
        /// <summary>
        /// Returns rows as nested lists of the requested columns' values.
        /// </summary>
        List<List<object>> FilterAndGetColumnsValueList(string[] filterColumnNames, object[][] filterColumnValues, string[] columnNamesToReturnValues);
        List<List<object>> FilterAndGetColumnsValueList(string[] filterColumnNames, object[][] filterColumnValues, string[] columnNamesToReturnValues, int[] additionalRowNumbersToFilter);
        List<int> FilterAndGetRowNumbersList(string[] filterColumnNames, object[][] filterColumnValues);
        /// <summary>
        /// Row numbers come back as List&lt;int&gt;, while the overloads take int[], so passing
        /// them on needs ToArray().
        /// </summary>
        List<int> FilterAndGetRowNumbersList(string[] filterColumnNames, object[][] filterColumnValues, int[] additionalRowNumbersToFilter);
    }

    internal interface ITableInternals
    {
        object GetColumnValueAt(string columnName, int rowNumber);
        /// <summary>
        /// Indexes are IndexTree objects, reached by column names or by a string key, the same kind
        /// of key that DropIndex takes.
        /// </summary>
        IndexTree GetIndex(string[] columnNames);
        IndexTree GetIndexIfExists(string[] columnNames);
        IndexTree GetIndexByKey(string indexKey);
        void DropIndex(string indexKey);
        int[] GetColumnArrayIndexesOrderedByColumnCardinality(string[] columnNames);
    }

    /// <summary>
    /// Each builder method returns the builder, so calls chain, as in
    /// WHERE().IsEqual(...).AND().IsIn(...).Execute().
    /// </summary>
    internal interface ITableSelectQuery
    {
        ITableSelectQuery WHERE();
        ITableSelectQuery AND();
        ITableSelectQuery IsEqual(string column, object value);
        ITableSelectQuery IsIn(string column, object[] values);
        List<List<object>> Execute();
    }

    /// <summary>
    /// Differs from the select builder in comparing string values and returning one double.
    /// </summary>
    internal interface ITableSumQuery
    {
        ITableSumQuery WHERE();
        ITableSumQuery AND();
        ITableSumQuery IsEqual(string column, string value);
        ITableSumQuery IsIn(string column, string[] values);
        double Execute();
    }

    /// <summary>
    /// Starts a condition from a column, a table's column, a table's row numbers, or a bool given
    /// to ONLYIF. Each returns its own condition interface.
    /// </summary>
    public interface IWHERE
    {
        ICONDITIONONLYIF ONLYIF(bool onlyIF);
        ICONDITIONCOLUMN COLUMN(string columnName);
        ICONDITIONTABLECOLUMN COLUMN(string tableName, string columnName);
        ICONDITIONTABLEROWNUMBERS TABLEROWNUMBERS(string tableName);
    }
}

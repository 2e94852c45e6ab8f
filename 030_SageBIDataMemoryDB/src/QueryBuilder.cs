/*
 * Declares the fluent grammar of an in-memory SELECT query. Each interface is one state of the
 * chain, and its members return the states that may follow, so only orderings such as select
 * items, FROM, joins, WHERE, conditions, GROUP BY and Execute will type-check. Builder states
 * share one ISELECTInternals collector: CONDITIONIN, for example, holds it, sets a flag on it and
 * hands the same instance to the next state, and Execute produces an IResultSet from it.
 * IMeasureTable and its sum query form a separate, obsolete measure-table API.
 */
using System;
using System.Collections.Generic;
using Sage.BI.Data.BIQueryEngine;



namespace Sage.BI.Data.MemoryDB
{
    /// <summary>
    /// Entry state: TOP and DISTINCT return ISELECT again so they can be stacked before the first
    /// item, and each column or SUM method moves to a state that allows further items or FROM.
    /// </summary>
    public interface ISELECT
    {
        ISELECT TOP(int N);
        ISELECT DISTINCT { get; }
        ISELECTCOLUMN COLUMN(string columnName);
        ISELECTTABLECOLUMN COLUMN(string tableName, string columnName);
        /// <summary>
        /// COLUMNS leads to a state offering only FROM, so a name list cannot be followed by
        /// aliases, sums, literals or more columns.
        /// </summary>
        ISELECTCOLUMNS COLUMNS(params string[] columnNames);
        ISELECTSUMCOLUMN SUM(string columnName);
        ISELECTSUMCOLUMN SUM(string tableName, string columnName);
 
    }

    /// <summary>
    /// State after a plain column. It shares one member set with the table-column, sum, literal and
    /// template states: AS, any next select item, or FROM.
    /// </summary>
    public interface ISELECTCOLUMN
    {
        ISELECTCOLUMNALIAS AS(string aliasName);
        ISELECTCOLUMN COLUMN(string columnName);
        ISELECTTABLECOLUMN COLUMN(string tableName, string columnName);
        ISELECTSUMCOLUMN SUM(string columnName);
        ISELECTSUMCOLUMN SUM(string tableName, string columnName);
        /// <summary>
        /// VALUE and STRINGTEMPLATE are only reachable after a first item, since ISELECT itself
        /// does not declare them.
        /// </summary>
        ISELECTLITERALVALUE VALUE(object value);
        ISELECTSTRINGTEMPLATE STRINGTEMPLATE(string template);
        IFROM FROM(string tableName);

    }

    /// <summary>
    /// Same members as the item states except AS, so each select item can be aliased at most once.
    /// </summary>
    public interface ISELECTCOLUMNALIAS
    {
        ISELECTCOLUMN COLUMN(string columnName);
        ISELECTTABLECOLUMN COLUMN(string tableName, string columnName);
        ISELECTSUMCOLUMN SUM(string columnName);
        ISELECTSUMCOLUMN SUM(string tableName, string columnName);
        ISELECTLITERALVALUE VALUE(object value);
        ISELECTSTRINGTEMPLATE STRINGTEMPLATE(string template);
        IFROM FROM(string tableName);
    }

    public interface ISELECTCOLUMNS
    {
        IFROM FROM(string tableName);
    }

    public interface ISELECTTABLECOLUMN
    {
        ISELECTCOLUMNALIAS AS(string aliasName);
        ISELECTCOLUMN COLUMN(string columnName);
        ISELECTTABLECOLUMN COLUMN(string tableName, string columnName);
        ISELECTSUMCOLUMN SUM(string columnName);
        ISELECTSUMCOLUMN SUM(string tableName, string columnName);
        ISELECTLITERALVALUE VALUE(object value);
        ISELECTSTRINGTEMPLATE STRINGTEMPLATE(string template);
        IFROM FROM(string tableName);

    }

    public interface ISELECTSUMCOLUMN
    {
        ISELECTCOLUMNALIAS AS(string aliasName);
        ISELECTCOLUMN COLUMN(string columnName);
        ISELECTTABLECOLUMN COLUMN(string tableName, string columnName);
        ISELECTSUMCOLUMN SUM(string columnName);
        ISELECTSUMCOLUMN SUM(string tableName, string columnName);
        ISELECTLITERALVALUE VALUE(object value);
        ISELECTSTRINGTEMPLATE STRINGTEMPLATE(string template);
        IFROM FROM(string tableName);

    }

    public interface ISELECTLITERALVALUE
    {
        ISELECTCOLUMNALIAS AS(string aliasName);
        ISELECTCOLUMN COLUMN(string columnName);
        ISELECTTABLECOLUMN COLUMN(string tableName, string columnName);
        ISELECTSUMCOLUMN SUM(string columnName);
        ISELECTSUMCOLUMN SUM(string tableName, string columnName);
        ISELECTLITERALVALUE VALUE(object value);
        ISELECTSTRINGTEMPLATE STRINGTEMPLATE(string template);
        IFROM FROM(string tableName);

    }

    public interface ISELECTSTRINGTEMPLATE
    {
        ISELECTCOLUMNALIAS AS(string aliasName);
        ISELECTCOLUMN COLUMN(string columnName);
        ISELECTTABLECOLUMN COLUMN(string tableName, string columnName);
        ISELECTSUMCOLUMN SUM(string columnName);
        ISELECTSUMCOLUMN SUM(string tableName, string columnName);
        ISELECTLITERALVALUE VALUE(object value);
        ISELECTSTRINGTEMPLATE STRINGTEMPLATE(string template);
        IFROM FROM(string tableName);

    }

    /// <summary>
    /// State after FROM: joins, WHERE, GROUPBY or a direct Execute, so a query with no conditions
    /// can run from here.
    /// </summary>
    public interface IFROM
    {
        IINNERJOIN INNERJOIN(string tableName);
        ILEFTJOIN LEFTJOIN(string tableName);
        IWHERE WHERE { get; }
        IGROUPBY GROUPBY { get; }
        IResultSet Execute();
    }

    /// <summary>
    /// Both join kinds continue only with ON, so every join has to state a condition.
    /// </summary>
    public interface IINNERJOIN
    {
        IJOINON ON { get; }
    
    }

    public interface ILEFTJOIN
    {
        IJOINON ON { get; }
        
    }

    /// <summary>
    /// A join condition is always a pair of table-qualified columns written ON, COLUMN, EQUALSTO,
    /// COLUMN; equality is the only comparison offered.
    /// </summary>
    public interface IJOINON
    {
        IJOINCONDITIONCOLUMNLHS COLUMN(string tableName, string columnName);

    }

    public interface IJOINCONDITIONCOLUMNLHS 
    {
        IJOINCONDITIONEQUALS EQUALSTO { get; }
        
    }

    public interface IJOINCONDITIONEQUALS
    {
        IJOINCONDITIONCOLUMNRHS COLUMN(string tableName, string columnName);
    }

    /// <summary>
    /// After a join's right-hand column the chain can add another join, AND another column pair,
    /// WHERE or Execute; unlike IFROM, GROUPBY is not offered here.
    /// </summary>
    public interface IJOINCONDITIONCOLUMNRHS 
    {
        IINNERJOIN INNERJOIN(string tableName);
        ILEFTJOIN LEFTJOIN(string tableName);

        IJOINCONDIONAND AND {get; }
        IWHERE WHERE { get; }

        IResultSet Execute();
    }

    public interface IJOINCONDIONAND
    {
        IJOINCONDITIONCOLUMNLHS COLUMN(string tableName, string columnName);
    }

    /// <summary>
    /// Reached through ICONDITIONAND.ONLYIF(bool); it offers the same condition targets as
    /// ICONDITIONAND minus ONLYIF, so the flag is given at most once per condition.
    /// </summary>
    public interface ICONDITIONONLYIF
    {
        ICONDITIONCOLUMN COLUMN(string columnName);
        ICONDITIONTABLECOLUMN COLUMN(string tableName, string columnName);
        ICONDITIONTABLEROWNUMBERS TABLEROWNUMBERS(string tableName);
    }

    public interface ICONDITIONIN
    {
        ICONDITIONAND AND { get; }
        IGROUPBY GROUPBY { get; }
        IResultSet Execute();
 
    }

    public interface ICONDITIONANDONLYIF
    {
        ICONDITIONCOLUMN COLUMN(string columnName);
        ICONDITIONTABLECOLUMN COLUMN(string tableName, string columnName);
        ICONDITIONTABLEROWNUMBERS TABLEROWNUMBERS(string tableName);
    }

    public interface ICONDITIONAND
    {
        ICONDITIONONLYIF ONLYIF(bool onlyIF);     
        ICONDITIONCOLUMN COLUMN(string columnName);
        ICONDITIONTABLECOLUMN COLUMN(string tableName, string columnName);
        ICONDITIONTABLEROWNUMBERS TABLEROWNUMBERS(string tableName);
    }

    /// <summary>
    /// A condition on a column, named alone or with its table, is either equality to one value or
    /// membership in an array of values.
    /// </summary>
    public interface ICONDITIONCOLUMN
    {
        ICONDITIONEQUALS EQUALSTO(object value);    
        ICONDITIONIN IN(object[] values);
    }

    public interface ICONDITIONTABLECOLUMN
    {
        ICONDITIONEQUALS EQUALSTO(object value);
        ICONDITIONIN IN(object[] values);
    }

    /// <summary>
    /// A row-number condition on a table only accepts IN with an int array.
    /// </summary>
    public interface ICONDITIONTABLEROWNUMBERS
    {
        ICONDITIONIN IN(int[] rowNumbers); 
    }
 
    /// <summary>
    /// EQUALSTO and IN both lead to states with the same three choices: AND for another condition,
    /// GROUPBY, or Execute.
    /// </summary>
    public interface ICONDITIONEQUALS
    {
        ICONDITIONAND AND { get; }
        IGROUPBY GROUPBY { get; }
        IResultSet Execute();
    }

    /// <summary>
    /// GROUPBY has no Execute, so at least one grouping column must be named; IGROUPBYCOLUMN then
    /// allows more columns or Execute.
    /// </summary>
    public interface IGROUPBY
    {
        IGROUPBYCOLUMN COLUMN(string columnName);
        IGROUPBYCOLUMN COLUMN(string tableName, string columnName);
    }

    public interface IGROUPBYCOLUMN
    {
        IGROUPBYCOLUMN COLUMN(string columnName);
        IGROUPBYCOLUMN COLUMN(string tableName, string columnName);
        IResultSet Execute();
    }

    /// <summary>
    /// Internal collector behind the fluent states, so that the public chain never exposes these
    /// setters. As CONDITIONIN shows, a state keeps the instance, calls setters such as
    /// SetTakeANDFlag, passes it to the next state and finally calls Execute on it for the result
    /// set.
    /// </summary>
    internal interface ISELECTInternals
    {
        void SetFROMTableName(string tableName);
        void AddINNERJOINTableName(string tableName);
        void AddLEFTJOINTableName(string tableName);
        void AddColumnTableName(string tableName);
        void AddColumn(string columnName, SELECT.AggregateTypes aggregateType);

        void AddColumnAlias(string aliasName);
        void AddSelectLiteralValue(object value);
        void AddSelectStringTemplate(string template);

        void AddJOINColumnLHS(string tableName, string columnName);

        void AddJOINColumnRHS(string tableName, string columnName);

        void SetTakeANDFlag(bool flag);

        void AddFilterColumn(string tableName, string columnName);

        void AddFilterColumn(string columnName);

        void AddFilterColumnValues(object[] columnValues);

        void AddGROUPBYColumnTableName(string tableName);

        void AddGROUPBYColumn(string columnName);

        void AddTableForWhichToFilterOutRows(string tableName);

        void AddRowsForTableForWhichToFilterOutRows(int[] rowNumbers);
     
        IResultSet Execute();
        
    }

    /// <summary>
    /// A row exposes only its value array publicly; IResultSetRowInternals adds the setter for
    /// internal use.
    /// </summary>
    public interface IResultSetRow
    {
         object[] Values {get;}

    }

    internal interface IResultSetRowInternals
    {
        void SetValues(object[] values);
    }

    /// <summary>
    /// AddRow is public here, while IResultSetInternals declares it again together with SetColumns,
    /// which stays internal.
    /// </summary>
    public interface IResultSet
    {
        string[] ColumnNames { get; }
        List<IResultSetRow> Rows { get; }
        void AddRow(object[] values);
    }

    internal interface IResultSetInternals
    {
        void AddRow(object[] values);
        void SetColumns(string[] columnNames);
    }

    /// <summary>
    /// Marked Obsolete, so every use raises an obsolete warning at build time. It describes a table
    /// of string dimensions and double measures with an Excel loader, a direct SUM and a fluent
    /// SUM.
    /// </summary>
    [Obsolete]
    public interface IMeasureTable
    {
        string Name { get; }
        long RowCount { get; }
        void SetDimensions(string[] dimensionNames);
        void SetMeasures(string[] measureNames);
        void AddRow(string[] dimensionValues, double[] measureValues);
        void LoadFromExcel(object workbook, string sheetName);
        /// <summary>
        /// This overload takes dimension names plus one value array per dimension and returns the
        /// total at once; SUM(measureName) instead starts an IMeasureTableSumQuery.
        /// </summary>
        double SUM(string measureName, string[] dimensions, string[][] dimensionValues);
        IMeasureTableSumQuery SUM(string measureName);
    }

    /// <summary>
    /// Every member except Execute returns the same query type, so WHERE, AND, IsEqual and IsIn
    /// chain freely until Execute returns the double result.
    /// </summary>
    public interface IMeasureTableSumQuery
    {
        IMeasureTableSumQuery WHERE();
        IMeasureTableSumQuery AND();
        IMeasureTableSumQuery IsEqual(string column, string value);
        IMeasureTableSumQuery IsIn(string column, string[] value);
        double Execute();
    }
}

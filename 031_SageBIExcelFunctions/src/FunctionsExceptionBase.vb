''' <summary>
''' FunctionsExceptionBase is an abstract exception base whose only constructor is protected, so it
''' can be created only through derived types. MissingDataModelTablesWorksheetsException derives
''' from it and carries a pair of lists: dimension tables in Key and measure tables in Value, none
''' of which has a worksheet holding its data. It exposes that pair unchanged. It also rebuilds its
''' Message on every read, writing a heading line and then one detail line for each table. Each
''' detail line gives the table name, its data source name and the comma-joined source column names.
''' </summary>
Public MustInherit Class FunctionsExceptionBase
    Inherits Exception

    Protected Sub New()
        MyBase.New()
    End Sub

End Class


Public Class MissingDataModelTablesWorksheetsException
    Inherits FunctionsExceptionBase

    Private mlstDataModelTablesWithNoSheetConatainingTheirData As KeyValuePair(Of List(Of Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDimensionTable), List(Of Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigMeasureTable))

    Public Sub New(ByVal dataModelTablesWithNoSheetConatainingTheirData As KeyValuePair(Of List(Of Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDimensionTable), List(Of Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigMeasureTable)))
        MyBase.New()
        mlstDataModelTablesWithNoSheetConatainingTheirData = dataModelTablesWithNoSheetConatainingTheirData
    End Sub

    Public ReadOnly Property DataModelTablesWithNoSheetConatainingTheirData As KeyValuePair(Of List(Of Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDimensionTable), List(Of Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigMeasureTable))
        Get
            Return mlstDataModelTablesWithNoSheetConatainingTheirData
        End Get
    End Property

    Public Overrides ReadOnly Property Message As String
        Get
            Dim strErr As String = ""
            strErr = StringResourceTable.GetStringByResourceID("ERR_DATA_MISSING_SHEETDATA_FOR_DATAOBJECT_HEADING") & vbCrLf
            Dim lstColumnDataSourceNames As List(Of String)
            ' For dimension tables, the DataSourceColumn of every dimension column is collected in
            ' declaration order.
            For Each objDimTbl As Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDimensionTable In mlstDataModelTablesWithNoSheetConatainingTheirData.Key
                lstColumnDataSourceNames = New List(Of String)
                For Each objDimCol As Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDimensionColumn In objDimTbl.DimensionColumns
                    lstColumnDataSourceNames.Add(objDimCol.DataSourceColumn)
                Next
                strErr &= StringResourceTable.GetStringByResourceID("ERR_DATA_MISSING_SHEETDATA_FOR_DATAOBJECT_DETAIL", objDimTbl.Name, objDimTbl.DataSourceName, String.Join(",", lstColumnDataSourceNames.ToArray)) & vbCrLf
            Next

            Dim lstMeasCols As List(Of String)
            For Each objMeasTbl As Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigMeasureTable In mlstDataModelTablesWithNoSheetConatainingTheirData.Value
                lstMeasCols = New List(Of String)
                ' For measure tables, dimension columns with no source column are skipped; measure
                ' columns are added after them.
                For Each objDimCol As Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDimensionColumn In objMeasTbl.DimensionColumns
                    If Not IsNothing(objDimCol.DataSourceColumn) Then
                        lstMeasCols.Add(objDimCol.DataSourceColumn)
                    End If
                Next
                ' A measure column with its own source column contributes that column. Otherwise a
                ' measure column that names a cross tab contributes the non-empty source columns
                ' of every matching cross tab of the table. A column with neither contributes
                ' nothing.
                For Each objMeasCol As Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigMeasureColumn In objMeasTbl.MeasureColumns
                    If Not IsNothing(objMeasCol.DataSourceColumn) Then
                        lstMeasCols.Add(objMeasCol.DataSourceColumn)
                    ElseIf Not IsNothing(objMeasCol.CrossTabName) Then
                        For Each objCrossTab As Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigCrossTab In objMeasTbl.DataSourceCrossTabs
                            ' Names are compared in upper case, so a CrossTabName of "sales"
                            ' matches a cross tab named "SALES".
                            If Not String.IsNullOrEmpty(objCrossTab.Name) AndAlso _
                                        Not String.IsNullOrEmpty(objMeasCol.CrossTabName) AndAlso _
                                        objCrossTab.Name.ToUpper.Equals(objMeasCol.CrossTabName.ToUpper) Then
                                For Each objCrossTabColumn As Global.Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigCrossTabColumn In objCrossTab.Columns
                                    If Not String.IsNullOrEmpty(objCrossTabColumn.DataSourceColumn) Then
                                        lstMeasCols.Add(objCrossTabColumn.DataSourceColumn)
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                ' The same detail resource is used as for dimension tables, so both kinds appear
                ' as matching lines under the one heading.
                strErr &= StringResourceTable.GetStringByResourceID("ERR_DATA_MISSING_SHEETDATA_FOR_DATAOBJECT_DETAIL", objMeasTbl.Name, objMeasTbl.DataSourceName, String.Join(",", lstMeasCols.ToArray)) & vbCrLf
            Next
            ' Every line, including the last, ends with vbCrLf; when both lists are empty, only
            ' the heading line is returned.
            Return strErr
        End Get
    End Property

End Class

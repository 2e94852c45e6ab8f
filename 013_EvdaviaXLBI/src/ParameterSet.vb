Imports System.IO
Imports System.Linq
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports Sage.BI.ExcelFunctions
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration
Imports Sage.BI.Data.MemoryDB

''' <summary>
''' Holds one Parameter per master parameter in the reporting agent's configuration, in the
''' order the configuration lists them.
''' </summary>
Public Class ParameterSet
Private _rdaconfig As Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.RDAConfiguration
Private _params() As Parameter
	Public _excelApp As Object
	''' <summary>
	''' Create and initialise the parameterset object.
	''' </summary>
	Public Sub New()
		Call Initialise()
	End Sub

Private Sub Initialise()
	Dim rda As RDAIPCClient
	Dim configXML As String
	Dim processID As Integer = -1

	' The parameterless constructor reaches here with no Excel application, so processID
	' stays -1, which later lookups read as "use the default agent client".
	If _excelApp Is Nothing Then
		rda = New RDAIPCClient
	Else
		processID = GetExcelProcessID(_excelApp)
		rda = New RDAIPCClient(processID)
	End If

	' Any error reported by the agent client is rethrown before the configuration text is
	' parsed.
	configXML = rda.GetRDAConfigText()
	If rda.Error IsNot Nothing Then
		Throw rda.Error
	End If
			
		Dim lst As New List(Of Parameter)

	_rdaconfig = sage.bi.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.RDAConfiguration.LoadFromString(configXML)

	For Each prm As Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigParameter In _rdaconfig.MasterParameters.Parameters
		lst.Add(New Parameter(Me, _rdaconfig.MasterParameters, prm.Name, prm.DisplayName, New ParameterLookupDefinition(prm.LookupDefinition), prm.Mandatory, processID, prm.IsCompany))
	Next

	_params = lst.ToArray

End Sub


Public Sub New(ByVal excelApp As Object)
	' Must be set before Initialise runs, otherwise the configuration is read from the
	' default client instead of this Excel process.
	_excelApp = excelApp
	Call Initialise()
End Sub

''' <summary>
''' Retrieve the array of parameters which make up the parameter set.
''' </summary>
Public ReadOnly Property Parameters() As Parameter()
	Get
		Return _params
	End Get
End Property

''' <summary>
''' This method looks through the parameters specified in a report definition 
''' and if they are included in the parameterset object's own parameters list
''' - the values stored in the report definition parameter is loaded into the 
''' corresponding Parameterset parameter.
''' </summary>
Public Sub LoadParameterValuesFromParametersInReportDefinition(ByVal reportDef As ReportDefinition)
	If reportDef Is Nothing Then Exit Sub
	If reportDef.Parameters Is Nothing Then Exit Sub
	If Me.Parameters Is Nothing Then Exit Sub

	' Names match ignoring case, and report parameters with no counterpart are ignored. If
	' several report parameters share a name, the last one wins, because each load clears
	' the earlier values.
	For Each prm As Parameter In Parameters
		If String.IsNullOrEmpty(prm.Name) Then Continue For

		For Each rprm As ReportParameter In reportDef.Parameters
			If String.IsNullOrEmpty(rprm.Name) Then Continue For

			If prm.Name.ToUpper = rprm.Name.ToUpper Then
				prm.LoadValuesFromReportParameter(rprm)
			End If

		Next

	Next


End Sub

''' <summary>
''' Returns the input text with all the @@PARAMETERVALUE:xxxxx@@ variables replaced with the actual parameters' values.
''' </summary>
''' <param name="text"></param>
''' <returns></returns>
''' <remarks></remarks>
Friend Function ReplaceParameterVariablesWithValues(ByVal text As String) As String
	Dim retVal As String = text

	' Only the first value replaces the placeholder, and a parameter with no values is
	' replaced by an empty string. For example, values {"10","20"} turn
	' "@@PARAMETERVALUE:Year@@" into "10". String.Replace matches the name
	' case-sensitively.
	For Each prm As Parameter In Parameters
		retVal = retVal.Replace("@@PARAMETERVALUE:" & prm.Name & "@@", If(prm.Values.Count = 0, "", System.Security.SecurityElement.Escape(prm.Values(0))))
	Next

	Return retVal
End Function

End Class


Public Class Parameter
Private _name As String
Private _displayname As String
Private _lookupDefinition As ParameterLookupDefinition
Private _lookup As ParameterLookup
Private _values As New List(Of String)
Private _displayvalues As New List(Of String)
Private _parameterset As ParameterSet
Private _ismandatory As Boolean = False
Private _iscompany As Boolean = False

Public Sub New()
End Sub

Friend Sub New(ByVal parameterset As ParameterSet, ByVal configparameterset As Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.MasterParametersConfiguration, ByVal name As String, ByVal displayName As String, ByVal lookupDefinition As ParameterLookupDefinition, ByVal isMandatory As Boolean, ByVal excelProcessID As Integer, ByVal isCompany As Boolean)
	_name = name
	_displayname = displayName
	_lookupDefinition = lookupDefinition
	_lookup = New ParameterLookup(parameterset, configparameterset, lookupDefinition, excelProcessID)
	_parameterset = parameterset
	_ismandatory = isMandatory
	_iscompany = isCompany
End Sub

Public ReadOnly Property Name() As String
	Get
		Return _name
	End Get
End Property

Public ReadOnly Property DisplayName() As String
	Get
		Return _displayname
	End Get
End Property

Public ReadOnly Property DisplayValuesString() As Object
	Get
		' Values are joined by commas with no spaces, so {"North","South"} gives
		' "North,South".
		If DisplayValues.Count = 0 Then Return ""
		Return String.Join(",", DisplayValues.ToArray)
	End Get
End Property

Public ReadOnly Property DisplayValues() As List(Of String)
	Get
		Return _displayvalues
	End Get
End Property

Public ReadOnly Property Values() As List(Of String)
	Get
		Return _values
	End Get
End Property

''' <summary>
''' Retrieves the lookup object associated with this parameter. Returns NULL if the parameters has no lookup parameter associated with it.
''' </summary>
Public ReadOnly Property Lookup() As ParameterLookup
	Get
		Return _lookup
	End Get
End Property

Public ReadOnly Property IsMandatory() As Boolean
	Get
		Return _ismandatory
	End Get
End Property

Public ReadOnly Property IsCompany() As Boolean
	Get
		Return _iscompany
	End Get
End Property


Public Sub LoadValuesFromReportParameter(ByVal repParam As ReportParameter)
	' Cleared first, so a report parameter with no values leaves this parameter empty. The
	' lookup's selection is updated only when values are copied.
	_values.Clear()
	_displayvalues.Clear()

	' Both lists must be non-empty; their lengths are not compared.
	If repParam.Values IsNot Nothing AndAlso repParam.Values.Length > 0 AndAlso repParam.DisplayValues IsNot Nothing AndAlso repParam.DisplayValues.Length > 0 Then
		_values.AddRange(repParam.Values)
		_displayvalues.AddRange(repParam.DisplayValues)

		_lookup.SetSelectedValues(_values.ToArray)
	End If
End Sub

''' <summary>
''' Uses the selected rows in a resultset returned from a param lookup - to set the displayvalue and value of the parameter
''' </summary>
''' <param name="rowIndexes"></param>
''' <param name="rs"></param>
''' <remarks></remarks>
Public Sub SelectValuesFromResultSet(ByVal rowIndexes() As Integer, ByVal rs As Sage.BI.Data.MemoryDB.IResultSet)
	If rs Is Nothing Then Exit Sub
	If rowIndexes Is Nothing Then Exit Sub

	' An empty rowIndexes clears both lists and the lookup's selection. An out-of-range
	' index throws after earlier rows were already added.
	_values.Clear()
	_displayvalues.Clear()

	For Each r As Integer In rowIndexes
		If r < 0 Or r > rs.Rows.Count - 1 Then Throw New Exception("Invalid row to select for lookup")

		Dim vci As Integer = -1 'VALUE column index
		Dim dci As Integer = -1	'DISPLAY column index

		'Resolve column indexes
		For c As Integer = 0 To rs.ColumnNames.Length - 1
			Dim colName As String = rs.ColumnNames(c)
			If String.IsNullOrEmpty(colName) Then Continue For

			If vci = -1 Then
				If Not String.IsNullOrEmpty(_lookupDefinition.DataSourceOnSelectValueColumn) Then
					If colName.ToUpper = _lookupDefinition.DataSourceOnSelectValueColumn.ToUpper Then
						vci = c
					End If
				End If
			End If

			If dci = -1 Then
				If Not String.IsNullOrEmpty(_lookupDefinition.DataSourceOnSelectDisplayColumn) Then
					If colName.ToUpper = _lookupDefinition.DataSourceOnSelectDisplayColumn.ToUpper Then
						dci = c
					End If
				End If
			End If

		Next

		' A row adds nothing when the value column is not found. The display value falls
		' back to the value when the display column is missing: with value column CODE and
		' display column NAME, a row C1/Main adds "C1" and "Main"; without NAME it adds
		' "C1" to both lists.
		If vci <> -1 Then
			_values.Add(rs.Rows(r).Values(vci))
			_displayvalues.Add(rs.Rows(r).Values(vci))
			If dci <> -1 Then
				_displayvalues(_displayvalues.Count - 1) = rs.Rows(r).Values(dci)
			End If
		End If

	Next

	_lookup.SetSelectedValues(_values.ToArray)
End Sub

 ''' <summary>
 ''' Replaces any previous values with exactly one value/display pair; the lookup's selected
 ''' values are left unchanged.
 ''' </summary>
 Public Sub SetSimpleValue(ByVal value As String, ByVal displayValue As String)
        _values.Clear()
        _displayvalues.Clear()
	
		_values.Add(value)
		_displayvalues.Add(displayValue)
        
  	End Sub


End Class


''' <summary>
''' Represents the parameter lookup object - with added functionality to support lookups for XLBI - including pre-selection etc
''' </summary>
Public Class ParameterLookup
Private _configparameterset As Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.MasterParametersConfiguration
Private _definition As ParameterLookupDefinition
Private _type As LookupTypes
Private _parameterset As ParameterSet
Private _selectedvalues As New List(Of String)
Private _excelProcessID As Integer

''' <summary>
''' Numbering starts at 1, and NOTSPECIFIED is the type a definition keeps when no
''' recognised type is given.
''' </summary>
Public Enum LookupTypes
	[NOTSPECIFIED] = 1
	SingleValueSelect = 2
	MultiValueSelect = 3
	ReportingTreeUnitSelect = 4
	FiscalTimeSelect = 5
End Enum

Friend Sub New(ByVal parameterset As ParameterSet, ByVal configparameterset As Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.MasterParametersConfiguration, ByVal definition As ParameterLookupDefinition, ByVal excelProcessID As Integer)
	_definition = definition
	' The type is copied here, so later changes to definition.Type are not seen by this
	' lookup.
	_type = definition.Type
	_configparameterset = configparameterset
	_parameterset = parameterset
	_excelProcessID = excelProcessID
End Sub

Public ReadOnly Property Type() As LookupTypes
	Get
		Return _type
	End Get
End Property

''' <summary>
''' The values are copied, so later changes to the caller's array do not affect the
''' selection; Nothing clears it.
''' </summary>
Friend Sub SetSelectedValues(ByVal selectedValues() As String)
	_selectedvalues.Clear()

	If selectedValues IsNot Nothing Then
		For Each val As String In selectedValues
			_selectedvalues.Add(val)
		Next
	End If
End Sub

''' <summary>
''' Based on the type of lookup - retrieve the contents to be displayed for this parameter. 
''' </summary>
''' <returns></returns>
''' <remarks></remarks>
Public Function GetLookupData() As ParameterLookupData
	' Returns Nothing when no data source name is set, when no data source matches it
	' (first match, ignoring case), or when the source is neither a query nor a data
	' table.
	If Not String.IsNullOrEmpty(_definition.DataSourceName) Then
		Dim ds As sage.bi.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDataSource = Nothing

		'Find the datasource to extract the actual data from
		For Each cds As sage.bi.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDataSource In _configparameterset.DataSources
			If String.IsNullOrEmpty(cds.Name) Then Continue For
			If _definition.DataSourceName.ToUpper = cds.Name.ToUpper Then
				ds = cds
				Exit For
			End If
		Next

		If ds IsNot Nothing AndAlso ds.Type = sage.bi.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDataSource.ConfigDataSourceType.Query Then
			If ds.Query Is Nothing Then Throw New Exception("No query defined for data source " & ds.Name)

			'Serialise the query and then do parameter variable replacement
			Dim xs As New XmlSerializer(GetType(ConfigQuery))
			Dim sw As New StringWriter
			xs.Serialize(sw, ds.Query)
			Dim qry As String = sw.ToString
			qry = _parameterset.ReplaceParameterVariablesWithValues(qry)

			'Now execute the query string to get the actual data
			Dim rda As RDAIPCClient
			' -1 means no Excel process was given, so the default client is used.
			If _excelProcessID <> -1 Then
				rda = New RDAIPCClient(_excelProcessID)
			Else
				rda = New RDAIPCClient()
			End If
			Dim resultset As Sage.BI.Data.MemoryDB.IResultSet = rda.ExecuteXMLQuery(qry)
			If rda.Error IsNot Nothing Then Throw rda.Error

			Return New ParameterLookupData(resultset, GetValuesRowIndexesFromResultSet(_selectedvalues, resultset).ToArray)
		Else
			If ds IsNot Nothing AndAlso ds.Type = sage.bi.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration.ConfigDataSource.ConfigDataSourceType.DataTable Then 'Datatable
				If ds.DataTable Is Nothing Then Throw New Exception("No data table defined for data source " & ds.Name)
				Dim f As New Factory
				' Row values are taken in their stored order and must line up with the
				' column order.
				Dim rs As Sage.BI.Data.MemoryDB.IResultSet = f.NewResultSet(ds.DataTable.Columns.Select(Function(col) col.Name).ToArray)
				For Each cdtr As ConfigDataTableRow In ds.DataTable.Rows
					rs.AddRow(cdtr.Values.Select(Function(v) v.Value).ToArray)
				Next
				Return New ParameterLookupData(rs, GetValuesRowIndexesFromResultSet(_selectedvalues, rs).ToArray)
			end if
		End If

		Return Nothing
	Else
		Return Nothing
	End If


End Function

''' <summary>
''' Use the specified resultset and find the previously selected values and return the row indexes for those rows already selected (if possible)
''' </summary>
''' <param name="values">Currently selected values for the lookup parameter</param>
''' <param name="rs">ResultSet used as a basis for the lookup/pick list data for the parameter</param>
''' <returns></returns>
''' <remarks></remarks>
Friend Function GetValuesRowIndexesFromResultSet(ByVal values As List(Of String), ByVal rs As Sage.BI.Data.MemoryDB.IResultSet) As List(Of Integer)
	Dim retVal As New List(Of Integer)

	' Returns an empty list when either argument is Nothing or when the value column is
	' not found.
	If rs Is Nothing Then Return retVal
	If values Is Nothing Then Return retVal


	'Identify the column index first
	For Each val As String In values
		
		Dim vci As Integer = -1 'VALUE column index

		'Resolve column indexes
		For c As Integer = 0 To rs.ColumnNames.Length - 1
			Dim colName As String = rs.ColumnNames(c)
			If String.IsNullOrEmpty(colName) Then Continue For

			If vci = -1 Then
				If Not String.IsNullOrEmpty(_definition.DataSourceOnSelectValueColumn) Then
					If colName.ToUpper = _definition.DataSourceOnSelectValueColumn.ToUpper Then
						vci = c
					End If
				End If
			End If
		Next

		'Now identify all the rows that are covered by this value in the specified column
		If vci <> -1 Then
			' Every matching row is added for each value, so the result follows the order
			' of values, then rows, and repeated values give repeated indexes. For values
			' {"B","A"} over a column A,B,A the result is 1,0,2.
			For r As Integer = 0 To rs.Rows.Count - 1
				If rs.Rows(r).Values(vci) = val Then retVal.Add(r)
			Next
		End If


	Next

	Return retVal
End Function
End Class

Public Class ParameterLookupData
Private mrsLookupData As Sage.BI.Data.MemoryDB.IResultSet
Private mlstPreviouslySelectedRows As List(Of Integer)

Friend Sub New(ByVal rs As Sage.BI.Data.MemoryDB.IResultSet, ByVal previouslySelectedRows() As Integer)
	mrsLookupData = rs
	' The indexes are copied into a new list, and Nothing gives an empty list.
	mlstPreviouslySelectedRows = New List(Of Integer)

	If previouslySelectedRows IsNot Nothing Then
		For Each r As Integer In previouslySelectedRows
			mlstPreviouslySelectedRows.Add(r)
		Next
	End If
End Sub


'The dataset to add lookup data to
Public ReadOnly Property ResultSet() As Sage.BI.Data.MemoryDB.IResultSet
	Get
		Return mrsLookupData
	End Get
End Property

'The previously selected rows that should be selected when viewing the lookup form
Public ReadOnly Property PreviouslySelectedRows() As List(Of Integer)
	Get
		Return mlstPreviouslySelectedRows
	End Get
End Property

End Class

Public Class ParameterLookupDefinition
Private _Type As ParameterLookup.LookupTypes = ParameterLookup.LookupTypes.NOTSPECIFIED
Private _DataSourceName As String = ""
Private _DataSourceOnSelectValueColumn As String = ""
Private _DataSourceOnSelectDisplayColumn As String = ""

''' <summary>
''' The text has the form
''' "Type:MultiValueSelect;DataSource:Items;DataSourceOnSelectValueColumn:Code;DataSourceOnSelectDisplayColumn:Name".
''' </summary>
Public Sub New(ByVal definitionText As String)
	Call LoadPropertiesFromDefinitionText(definitionText)
End Sub

Public Property Type() As ParameterLookup.LookupTypes
	Get
		Return _Type
	End Get
	Set(ByVal value As ParameterLookup.LookupTypes)
		_Type = value
	End Set
End Property


Public Property DataSourceName() As String
	Get
		Return _DataSourceName
	End Get
	Set(ByVal value As String)
		_DataSourceName = value
	End Set
End Property

Public Property DataSourceOnSelectValueColumn() As String
	Get
		Return _DataSourceOnSelectValueColumn
	End Get
	Set(ByVal value As String)
		_DataSourceOnSelectValueColumn = value
	End Set
End Property

Public Property DataSourceOnSelectDisplayColumn() As String
	Get
		Return _DataSourceOnSelectDisplayColumn
	End Get
	Set(ByVal value As String)
		_DataSourceOnSelectDisplayColumn = value
	End Set
End Property

Private Sub LoadPropertiesFromDefinitionText(ByVal definitionText As String)
	If String.IsNullOrEmpty(definitionText) Then Exit Sub
	If String.IsNullOrEmpty(Trim(definitionText)) Then Exit Sub
	' Text without any colon leaves every property at its default.
	If Not definitionText.Contains(":") Then 'Should include colons in the text - these will separate the key and values in the text

	Else
		Dim lst() As String = definitionText.Split(New String() {";"}, System.StringSplitOptions.None)

		For Each p As String In lst
			If String.IsNullOrEmpty(p) Then Continue For

			' Segments that do not split into exactly one key and one value are ignored,
			' so a value cannot contain a colon.
			Dim setting() As String = p.Split(New String() {":"}, System.StringSplitOptions.None)

			If setting IsNot Nothing Then
				If setting.Length = 2 Then
					Dim key As String = setting(0)
					Dim value As String = setting(1)

					If String.IsNullOrEmpty(key) Then Continue For
					If String.IsNullOrEmpty(value) Then value = ""

					' Keys and type names match ignoring case. Unknown keys and type names
					' are ignored, and a repeated key overrides the earlier one.
					Select Case key.ToUpper
						Case "TYPE"
							Select Case value.ToUpper
								Case "SINGLEVALUESELECT"
									Type = ParameterLookup.LookupTypes.SingleValueSelect
								Case "MULTIVALUESELECT"
									Type = ParameterLookup.LookupTypes.MultiValueSelect
								Case "REPORTINGTREEUNITSELECT"
									Type = ParameterLookup.LookupTypes.ReportingTreeUnitSelect
								Case "FISCALTIMESELECT"
									Type = ParameterLookup.LookupTypes.FiscalTimeSelect
							End Select
						Case "DATASOURCE"
							DataSourceName = value
						Case "DATASOURCEONSELECTVALUECOLUMN"
							DataSourceOnSelectValueColumn = value
						Case "DATASOURCEONSELECTDISPLAYCOLUMN"
							DataSourceOnSelectDisplayColumn = value
					End Select
				End If
			End If

		Next

		' A reporting-tree lookup uses no data source, so these are cleared and
		' GetLookupData returns Nothing for it.
		If Type = ParameterLookup.LookupTypes.ReportingTreeUnitSelect Then
			DataSourceName = ""
			DataSourceOnSelectValueColumn = ""
			DataSourceOnSelectDisplayColumn = ""
		End If

	End If
End Sub

End Class

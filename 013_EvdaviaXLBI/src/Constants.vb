''' <summary>
''' Defines the row objects of named row sets, a manager that lists, copies and deletes row sets
''' stored as custom XML parts in a workbook, an XML row shape, an identifier sanitiser, a workbook
''' licence check and a static column type. RowSetManager finds row sets by scanning every custom
''' XML part for a root id attribute that starts with a fixed alias and then reading its name
''' attribute. Its existence checks, copying and deletion all rest on that scan. The licence check
''' reads workbook defined names, trims them, decodes the payload in one of three ways and compares
''' the result with a fixed marker. StaticColumn reparses a comma-separated key:value string each
''' time its serialised property is set.
''' </summary>
Public Class RowSetTextRow
	Inherits RowSetRowBase
	''' <summary>
	''' The base constructor has already given the row a new ID before Text is set here.
	''' </summary>
	Public Sub New(ByVal text As String)
		Me.Text = text
	End Sub
	Private _Text As String
	Property Text As String
		Get
			Return _Text
		End Get
		Set(ByVal value As String)
			_Text = value
		End Set
	End Property
End Class
''' <summary>
''' Each row gets a fresh identifier when it is constructed, and ID stays settable so that a loaded
''' row can replace it.
''' </summary>
Public MustInherit Class RowSetRowBase
	Sub New()
		' The default Guid format is 36 characters with four hyphens, so removing the hyphens
		' leaves 32 hex characters.
		Me.ID = System.Guid.NewGuid().ToString.Replace("-", "")
	End Sub
	Private _ID As String
	Property ID As String
		Get
			Return _ID
		End Get
		Set(ByVal value As String)
			_ID = value
		End Set
	End Property
	Private mstrRowCode As String
	Property RowCode As String
		Get
			Return mstrRowCode
		End Get
		Set(ByVal value As String)
			mstrRowCode = value
		End Set
	End Property
	Private _Hidden As Boolean
	Public Property Hidden As Boolean
		Get
			Return Me._Hidden
		End Get
		Set(ByVal value As Boolean)
			Me._Hidden = value
		End Set
	End Property
End Class

Public Class RowSetManager
#Region " GUID "
	''' <summary>
	''' A custom XML part counts as a row set when its root id attribute begins with this alias, and
	''' deletion finds a part by the key alias|name.
	''' </summary>
	Private Const SERIALISATION_ALIAS As String = "af2b0670-a247-492b-81fd-5dd8a4fd736f"
#End Region
	Sub New(ByVal workbook As Object)
		mobjWB = workbook
	End Sub
	''' <summary>
	''' The workbook is held late-bound, so CustomXMLParts and every other member reached through it
	''' are resolved only at runtime.
	''' </summary>
	Dim mobjWB As Object
	''' <summary>
	''' Builds an in-memory row set only: nothing is written to the workbook and the name is not
	''' checked against existing row sets.
	''' </summary>
	Public Function GetNewRowSet(ByVal rowSetName As String) As RowSet
		Dim objRowSet As New RowSet
		objRowSet.Name = rowSetName
		Return objRowSet
	End Function
	''' <summary>
	''' Does not check existence first, so a missing name gets whatever LoadFromWorkbook does with
	''' it.
	''' </summary>
	Public Function GetExistingRowset(ByVal rowSetName As String) As RowSet
		Dim objRowSet As New RowSet
		objRowSet.LoadFromWorkbook(mobjWB, rowSetName)
		Return objRowSet
	End Function
	Public Function CopyRowSet(ByVal rowSetNameToCopyFrom As String, ByVal rowSetNameToCopyTo As String) As RowSet
		' The destination is checked before the source, and both checks ignore case and rescan
		' every custom XML part.
		If DoesRowSetExist(rowSetNameToCopyTo) Then Throw New Exception(rowSetNameToCopyTo & LangResource.GetResValue("DALBENO_ROWSETMANAGER_COPYROWSET_ALREADY_EXISTS", " already exists"))
		If Not DoesRowSetExist(rowSetNameToCopyFrom) Then Throw New Exception(rowSetNameToCopyFrom & LangResource.GetResValue("DALBENO_ROWSETMANAGER_COPYROWSET_DOESNT_EXIST", " doesn't exist"))
		Dim objRowSetCopyTo As RowSet = GetExistingRowset(rowSetNameToCopyFrom)
		' Clearing the ID and renaming leaves a detached copy under the new name. Nothing is
		' written back to the workbook in this method.
		objRowSetCopyTo.ID = ""
		objRowSetCopyTo.Name = rowSetNameToCopyTo
		Return objRowSetCopyTo
	End Function
	Public Sub DeleteRowSet(ByVal rowSetName As String, Optional ByVal ThrowErrorIfUsedInAnyReport As Boolean = True)
		' Existence is checked case-insensitively, but the part lookup below uses the name exactly
		' as the caller passed it.
		If Not DoesRowSetExist(rowSetName) Then Throw New Exception(rowSetName & LangResource.GetResValue("DALBENO_ROWSETMANAGER_DELETEROWSET_DOESNT_EXIST", " doesn't exist"))
		Dim objCustomXMLPart As Object = GetCustomXMLPartForSerialisedXLBIObject(mobjWB, SERIALISATION_ALIAS & "|" & rowSetName)
		objCustomXMLPart.Delete()
	End Sub
	''' <summary>
	''' Compares upper-cased names, so "Sales" matches "SALES". Each call rebuilds the whole name
	''' list.
	''' </summary>
	Public Function DoesRowSetExist(ByVal rowSetName As String) As Boolean
		For Each rowsetListName In GetRowsetNameList()
			If rowsetListName.ToUpper = rowSetName.ToUpper Then Return True
		Next
		Return False
	End Function
	Public Function GetRowsetNameList() As List(Of String)
		'SR2639 - optimised this function for enormous speed increase.
		'SR2637: Added this function for new big takeoff work.
		'SR2633: On demand loading of rowset.
		Dim objCustomXMLPart As Object = Nothing
		Dim i As Object, j As Object, k As Object
		Dim lstRowsets As New List(Of String)
		' Office collections are 1-based, so the loops run from 1 to Count.
		For i = 1 To mobjWB.CustomXMLParts.Count
			'10045: 6.1.9 Assume attribute is there, patch later if necessary.
			objCustomXMLPart = mobjWB.CustomXMLParts(i)
			If objCustomXMLPart.DocumentElement.Attributes.Count > 0 Then
				For j = 1 To objCustomXMLPart.DocumentElement.Attributes.Count
					If objCustomXMLPart.DocumentElement.Attributes(j).BaseName.ToString.ToUpper() = "ID" Then
						' Like with a trailing * makes this a case-insensitive prefix test on the
						' id text.
						If objCustomXMLPart.DocumentElement.Attributes(j).Text.ToString.ToUpper Like SERIALISATION_ALIAS.ToUpper & "*" Then
							' A second pass over the same attributes finds the name. A matching
							' part with no NAME attribute adds nothing, and duplicate names are
							' not removed.
							For k = 1 To objCustomXMLPart.DocumentElement.Attributes.Count
								If objCustomXMLPart.DocumentElement.Attributes(k).BaseName.ToString.ToUpper = "NAME" Then
									lstRowsets.Add(objCustomXMLPart.DocumentElement.Attributes(k).Text)
								End If
							Next
							' Stops scanning this part's attributes once a matching id has been
							' handled.
							Exit For
						End If
					End If
				Next
			End If
		Next
		Return lstRowsets
	End Function
	''' <summary>
	''' A report matches only when the name of its first vertical group-by column equals the row set
	''' name exactly, so case matters here, unlike in DoesRowSetExist. An empty or null name returns
	''' an empty list without opening any report.
	''' </summary>
	Public Function GetReportLayoutsUsingRowSet(ByVal rowSetName As String) As List(Of String)
		Dim list As New List(Of String)
		If String.IsNullOrEmpty(rowSetName) = False Then
			Dim oReportManager As New ReportManager(mobjWB)
			For Each strReportName As String In oReportManager.GetReportNameList
				Dim objReport As ReportDefinition = oReportManager.GetExistingReport(strReportName)
				If objReport IsNot Nothing AndAlso objReport.VerticalGroupByColumns IsNot Nothing AndAlso objReport.VerticalGroupByColumns.Length > 0 AndAlso Not String.IsNullOrEmpty(objReport.VerticalGroupByColumns(0).Name) AndAlso objReport.VerticalGroupByColumns(0).Name = rowSetName Then
					list.Add(strReportName)
				End If
			Next
		End If
		Return list
	End Function
End Class

''' <summary>
''' Flat serialisable form of a row, with each property mapped to the named XML attribute. When the
''' datalinktype attribute is absent, DataLinkType keeps its initial value of rule.
''' </summary>
Public Class RowSetXMLRow
	Enum RowSetRowTypes
		text = 1
		data = 2
		calc = 3
	End Enum
	<Xml.Serialization.XmlAttribute("id")>
	Public Property ID As String
	<Xml.Serialization.XmlAttribute("rowcode")>
	Public Property RowCode As String
	<Xml.Serialization.XmlAttribute("text")>
	Public Property Text As String
	<Xml.Serialization.XmlAttribute("rowtype")>
	Public Property RowType As RowSetRowTypes
	<Xml.Serialization.XmlAttribute("switchsign")>
	Public Property SwitchSign As Boolean
	<Xml.Serialization.XmlAttribute("customdefaultnumberformat")>
	Public Property CustomDefaultNumberFormat As String
	<Xml.Serialization.XmlAttribute("handledivbyzero")>
	Public Property HandleDivByZero As Boolean
	<Xml.Serialization.XmlAttribute("datalinktype")>
	Public Property DataLinkType As RowSetDataRow.DataLinkTypes = RowSetDataRow.DataLinkTypes.rule
	<Xml.Serialization.XmlAttribute("datalinktypename")>
	Public Property DataLinkTypeName As String
	<Xml.Serialization.XmlAttribute("datalink")>
	Public Property DataLink As String
	<Xml.Serialization.XmlAttribute("calculation")>
	Public Property Calculation As String
	<Xml.Serialization.XmlAttribute("hidden")>
	Public Property Hidden As Boolean
End Class

Public Class SafeIDMaker
	''' <summary>
	''' Keeps ASCII letters and digits, turns every other character into an underscore, and adds a
	''' leading underscore when the first character is numeric. For example, "1a-b" gives "_1a_b"
	''' and an empty input gives "".
	''' </summary>
	Public Shared Function GetSafeID(originalID As String) As String
		Dim returnID As String = ""
		If IsNumeric(Left(originalID, 1)) Then returnID = "_"
		For j = 0 To Len(originalID) - 1
			Dim letter As String = originalID.Chars(j)
			If (Asc(letter) >= 97 And Asc(letter) <= 122) Or _
								 (Asc(letter) >= 65 And Asc(letter) <= 90) Or _
								 (Asc(letter) >= 48 And Asc(letter) <= 57) Then
				returnID = returnID & letter
			Else
				returnID = returnID & "_"
			End If
		Next j
		Return returnID
	End Function

End Class

Public Class SecurityChecker
#Region "GUID"
	'r2 sr39 - abstracting licence key here to avoid reverse engineering
	Private Const LICTYPE_ENC_KEY_SUFFIX As String = "LICENCE_KEY_SUFFIX"
#End Region

	''' <summary>
	''' Throws an error if genie is not licensed for the workbook. Allows us to simply call Evdavia functionality from the Genie 
	''' without having to catch 'not licence exceptions' from every function individually
	''' </summary>
	''' <param name="workBook"></param>
	''' <remarks></remarks>
	Public Shared Sub AssertGenieAllowedForWorkbook(workBook As Object)
		' Turns a false result into a typed exception.
		If IsGenieAllowedForWorkbook(workBook) = False Then Throw New GenieWorkbookNotLicensedException(LangResource.GetResValue("DALBENO_SECURITYCHECKER_ASSERTGENIEALLOWEDFORWORKBOOK_NOT_LICENSED", "Workbook not licensed for Report Designer/Excel Genie"))
	End Sub
	''' <summary>
	''' Needs a key name plus one of three data names. The data names are tried in a fixed order,
	''' and whichever one is found decides how the data is decoded. A missing key or missing data
	''' returns False, and any decoding error leaves the result False.
	''' </summary>
	Public Shared Function IsGenieAllowedForWorkbook(workBook As Object) As Boolean

		'sr39 security
		Dim strKey As String
		Dim strData As String
		Dim ASCIIscrambler As CAsciiScrambler = Nothing
		Dim blowFish As New clsBlowfish
		Dim blnMachineSpecificKeyExists As Boolean = False
		Dim blnSimpleASCIICheck As Boolean = False

		strData = ""
		Dim blnLicensed As Boolean = False

		Try
			' Reading a defined name that is not there throws, which the catch turns into False.
			strKey = workBook.Names("ENG_BI_LBI").Value
		Catch ex As Exception
			Return False
		End Try

		' Fallback chain: each inner Try runs only when the name before it is missing, and the
		' flags record which branch succeeded.
		Try
			strData = workBook.Names("ENG_BI_TLA2").Value
			blnMachineSpecificKeyExists = False
			blnSimpleASCIICheck = True
		Catch ex As Exception
			Try
				strData = workBook.Names("ENG_BI_TLA").Value
				blnMachineSpecificKeyExists = True
			Catch ex2 As Exception
				Try
					strData = workBook.Names("ENG_BI_TL").Value
				Catch ex3 As Exception
					Return False
				End Try
			End Try
		End Try

		' Drops the first two characters and the last one from both the key and the data, so a
		' 10-character value keeps its characters 3 to 9. A value too short for this makes Mid
		' throw, and the empty catch keeps the result False.
		Try
			strKey = Mid(strKey, 3)
			strKey = Mid(strKey, 1, Len(strKey) - 1)
			strKey = strKey & LICTYPE_ENC_KEY_SUFFIX
			strData = Mid(strData, 3)
			strData = Mid(strData, 1, Len(strData) - 1)

			If blnMachineSpecificKeyExists = False Then
				If blnSimpleASCIICheck = True Then
					strData = GetUnicodeByteStringAsString(strData)
					strData = blowFish.DecryptString(strData, strKey, False)
				Else
					strData = blowFish.DecryptString(strData, strKey, False)
				End If
			Else
				ASCIIscrambler = New CAsciiScrambler(strKey)
				strData = ASCIIscrambler.UnScramble(strData)
			End If
			' Licensed only on an exact match of the decoded text.
			blnLicensed = strData = "XLGENIELICENSED"
		Catch ex As Exception
		End Try

		Return blnLicensed
	End Function

	''' <summary>
	''' Splits on ";", parses each piece as a byte from 0 to 255 and decodes the bytes with code
	''' page 1252, one character per byte. A piece that is empty, non-numeric or out of range
	''' throws, and the caller's catch absorbs it.
	''' </summary>
	Private Shared Function GetUnicodeByteStringAsString(ByVal ByteString As String) As String
		Dim strArray() As String

		Dim bytes As New List(Of Byte)
		Dim bytesArray() As Byte

		Dim i As Integer

		Dim strRet As String = ""

		strArray = Split(ByteString, ";")
		For i = LBound(strArray) To UBound(strArray)
			bytes.Add(Convert.ToByte(strArray(i)))
		Next

		bytesArray = bytes.ToArray
		strRet = System.Text.Encoding.GetEncoding(1252).GetString(bytesArray)

		Return strRet

	End Function

	''' <summary>
	''' Checks the current user domain first and then the machine name, case-insensitively against
	''' fixed lists, and returns True on the first match.
	''' </summary>
	Private Shared Function IsValidDomainOrMachine() As Boolean
		Dim strAllowedDomains() As String = {"EVDAVIA"}
		Dim strAllowedMachineNames() As String = {"DEVPC-01", "DEVPC-02"}
		Dim blnValid As Boolean = False

		For Each strDomain In strAllowedDomains
			If strDomain.ToUpper = Environment.UserDomainName.ToUpper Then
				blnValid = True
				Exit For
			End If
		Next

		If blnValid = False Then
			For Each strMachineName In strAllowedMachineNames
				If strMachineName.ToUpper = Environment.MachineName.ToUpper Then
					blnValid = True
					Exit For
				End If
			Next
		End If

		Return blnValid
	End Function
End Class

<Xml.Serialization.XmlRootAttribute("column")>
Public Class StaticColumn
	Inherits ColumnBase

#Region " Enums "
	''' <summary>
	''' DataItem shares measure's value of 2, so the two names are the same value at runtime.
	''' </summary>
	Public Enum DWTypes
		na = 0
		dimension = 1
		measure = 2
		' the layout designer's name for a measure: a data item (a number) of the data sheet
		DataItem = measure
	End Enum
#End Region

#Region " Properties "

	Private mDWType As DWTypes = DWTypes.na
	''' <summary>
	''' The datawarehouse type (dimension or measure) of this column 
	''' </summary>
	''' <remarks></remarks>
	<System.Xml.Serialization.XmlAttribute("dwtype")>
	Public Property DatawarehouseType As DWTypes
		Get
			Return mDWType
		End Get
		Set(value As DWTypes)
			mDWType = value
		End Set
	End Property

	Private mstrDWType As String = "na"

	Private mstrDWFunction As String = ""
	''' <summary>
	''' The datawarehouse function of this column (count, sum, distinct list, any)
	''' </summary>
	''' <remarks></remarks>
	<System.Xml.Serialization.XmlAttribute("dwfunction")>
	Public Property DatawarehouseFunction As String
		Get
			Return mstrDWFunction
		End Get
		Set(value As String)
			mstrDWFunction = value
		End Set
	End Property

	''' <summary>
	''' The raw string is returned unchanged by the getter, while the parsed list is rebuilt on
	''' every set.
	''' </summary>
	Private mstrColumnValues As String = ""
	Private mlstColumnValues As New List(Of KeyValuePair(Of String, String))

	''' <summary>
	''' List of key,value pairs where key is the actual value and the value is teh friendly representation.
	''' used to find a key based on the value and return the friendlyname for a given column name.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	<Xml.Serialization.XmlAttribute("columnvalues")>
	Public Property ColumnValuesString As String
		Get
			Return mstrColumnValues
		End Get
		Set(value As String)
			mstrColumnValues = value
			Dim str As String = value

			' Walks the characters and closes a segment at each comma or at the last character,
			' which is appended unless it is a comma. Only segments containing ":" are kept, and
			' the first two pieces of the split are used, so "1:Yes,0:No" gives (1,Yes),(0,No) and
			' "a:b:c" gives (a,b). Spaces are kept as they are.
			mlstColumnValues.Clear()
			If String.IsNullOrEmpty(str) = False Then
				Dim strPart As String = ""
				Dim strHalves() As String
				For i As Integer = 0 To str.Length - 1
					If str.Chars(i) = "," OrElse i = str.Length - 1 Then
						If str.Chars(i) <> "," Then strPart &= str.Chars(i)
						If String.IsNullOrEmpty(strPart) = False AndAlso strPart.Contains(":") Then
							strHalves = strPart.Split(New String() {":"}, StringSplitOptions.None)
							mlstColumnValues.Add(New KeyValuePair(Of String, String)(strHalves(0), strHalves(1)))
						End If
						strPart = ""
					Else
						strPart &= str.Chars(i)
					End If
				Next
			End If
		End Set
	End Property
	''' <summary>
	''' Builds a new dictionary on every read. Dictionary.Add throws if the stored string repeats a
	''' key.
	''' </summary>
	<Xml.Serialization.XmlIgnore>
	Public ReadOnly Property ColumnValues As Dictionary(Of String, String)
		Get
			Dim dict As New Dictionary(Of String, String)
			If mlstColumnValues IsNot Nothing Then
				For Each value In mlstColumnValues
					dict.Add(value.Key, value.Value)
				Next
			End If
			Return dict
		End Get
	End Property

	Private mstrColumnCategory As String = ""
	''' <summary>
	''' The category this column will appear in when selecting columns for a report, for example, 
	''' Purchases, Sales, Stock
	''' </summary>
	''' <remarks></remarks>
	<Xml.Serialization.XmlAttribute("columncategory")>
	Public Property ColumnCategory As String
		Get
			Return mstrColumnCategory
		End Get
		Set(value As String)
			mstrColumnCategory = value
		End Set
	End Property

#End Region

#Region " Public / Internal Methods "

	''' <summary>
	''' Creation is limited to this assembly, and the type is reset to na, matching the field
	''' initializer.
	''' </summary>
	Friend Sub New()
		mDWType = DWTypes.na
	End Sub

#End Region

End Class

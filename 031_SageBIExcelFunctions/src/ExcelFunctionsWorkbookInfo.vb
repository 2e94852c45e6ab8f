' Answers questions an Excel add-in asks about a workbook: whether it may use the Excel functions,
' whether its file format suits the layout generator, where its reporting trees and distribution
' files live, and whether it carries a report designer license. ExcelFunctionsWorkbookInfo holds a
' late-bound workbook and an optional data model. Its validity check chains a BI-workbook test, a
' walk that matches every data model table to a worksheet, and the license check in
' ReportDesignerLicenseChecker. Folder answers are built from BIWorkbookInfo paths, and the
' reporting trees switch is read from a XAML skin file on disk.
Imports Evdavia.NET.ReportingTrees
Imports Evdavia.XLBI
Imports ExcelDna.Integration

Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Sage.BI.ExcelFunctions.RDAtoRDBridge
Imports System.IO
Imports System.Xml
Imports Sage.BI.ExcelFunctions.Sage.BI.ExcelFunctions.Configuration

''' <summary>
''' Each property that needs workbook metadata builds a fresh BIWorkbookInfo on every read, so
''' nothing is cached between calls.
''' </summary>
Friend Class ExcelFunctionsWorkbookInfo

   Public Enum ReportingTreeStorage
      FilePath = 1
      Workbook = 2
   End Enum

   Public Enum WorkbookLoadMode
      Automatic = 1
      Manual = 2
   End Enum

   ''' <summary>
   ''' Held as Object, so every member access on it is late-bound COM; a missing member fails at run
   ''' time, not at compile time.
   ''' </summary>
   Private mobjWB As Object
   ''' <summary>
   ''' Only the two-argument constructor sets this; the one-argument form leaves it Nothing, so
   ''' IsValid and the table walks, which read DimensionTables and MeasureTables, need the
   ''' two-argument form.
   ''' </summary>
   Private mobjDataModel As IMDBDataModelConfiguration

   Public Sub New(ByVal workbook As Object)
      mobjWB = workbook
   End Sub

   Public Sub New(ByVal workbook As Object, ByVal dataModel As IMDBDataModelConfiguration)
      mobjWB = workbook
      mobjDataModel = dataModel
   End Sub

   Public ReadOnly Property IsValidForExcelFunctions() As Boolean
      Get
         Return IsValid()
      End Get
   End Property

   ''' <summary>
   ''' AndAlso short-circuits, so the sheet walk runs only for BI workbooks and the license
   ''' decryption runs only when every table has sheet data; the first failing check decides.
   ''' </summary>
   Private Function IsValid() As Boolean
      Dim blnValid As Boolean = False
      Dim objWBInfo As BIWorkbookInfo

      objWBInfo = New BIWorkbookInfo(mobjWB)

      blnValid = objWBInfo.IsBIWorkbook() AndAlso HasSheetDataForAllDataModelTables() AndAlso HasReportDesignerLicense()

      Return blnValid
   End Function

   ''' <summary>
   ''' Always reports Manual whatever the workbook holds; Automatic is never returned here.
   ''' </summary>
   Public ReadOnly Property LoadMode() As WorkbookLoadMode
      Get
         Return WorkbookLoadMode.Manual ' As of 6.3.1
      End Get
   End Property

   ''' <summary>
   ''' Returns False rather than throwing when the license names are missing or cannot be decoded.
   ''' </summary>
   Public Function HasReportDesignerLicense() As Boolean
      Return ReportDesignerLicenseChecker.IsReportLicensedForWorkbook(mobjWB)
   End Function

   Public Function HasLayoutGeneratorConfig() As Boolean
      Return ColumnSet.ExistsInWorkbook(mobjWB)
   End Function

   ''' <summary>
   ''' Accepts only the six formats tested below: the Open XML add-in, template, macro-enabled
   ''' template, workbook and macro-enabled workbook, plus the binary Excel 12 format. Any other
   ''' value, such as an older xls format, gives False. Each If is independent, so their order does
   ''' not matter.
   ''' </summary>
   Public Function IsFormatCompatibleForLayoutGenerator() As Boolean
      Dim eFileFormat As XlFileFormat
      Dim blnCompatible As Boolean

      eFileFormat = mobjWB.FileFormat ' as of 6.3, Layout generator only supports xlsx formats. 
      blnCompatible = False

      If eFileFormat = XlFileFormat.xlOpenXMLAddIn Then
         blnCompatible = True
      End If

      If eFileFormat = XlFileFormat.xlOpenXMLTemplate Then
         blnCompatible = True
      End If

      If eFileFormat = XlFileFormat.xlOpenXMLTemplateMacroEnabled Then
         blnCompatible = True
      End If

      If eFileFormat = XlFileFormat.xlOpenXMLWorkbook Then
         blnCompatible = True
      End If

      If eFileFormat = XlFileFormat.xlOpenXMLWorkbookMacroEnabled Then
         blnCompatible = True
      End If

      If eFileFormat = XlFileFormat.xlExcel12 Then
         blnCompatible = True
      End If

      Return blnCompatible

   End Function

   ''' <summary>
   ''' True only when both lists are empty; one dimension or measure table without matching sheet
   ''' data is enough to fail.
   ''' </summary>
   Public Function HasSheetDataForAllDataModelTables() As Boolean
      Dim dataModelTablesWithNoSheetData As KeyValuePair(Of List(Of ConfigDimensionTable), List(Of ConfigMeasureTable))

      dataModelTablesWithNoSheetData = New KeyValuePair(Of List(Of ConfigDimensionTable), List(Of ConfigMeasureTable))
      dataModelTablesWithNoSheetData = GetDataModelTablesWithNoSheetData()
      Return (dataModelTablesWithNoSheetData.Key.Count = 0 And dataModelTablesWithNoSheetData.Value.Count = 0)
   End Function

   ''' <summary>
   ''' Raw data sheets expose their columns as names, so later checks look up each source column as
   ''' a name in the sheet.
   ''' </summary>
   Friend Shared Function IsSheetRawDataSheet(ByVal sheet)
      If ExcelUtilities.DoesNameExistInSheet("RawData", sheet) Then
         Return True
      End If
      Return False
   End Function

   ''' <summary>
   ''' True only for exactly one ListObject; a sheet with no table or with several tables gives
   ''' False.
   ''' </summary>
   Friend Shared Function IsSheetTableDataSheet(ByVal sheet)
      'note: currently assumes that table data sheet just has one list object

      If Not (sheet.ListObjects() Is Nothing) Then
         If sheet.ListObjects().Count = 1 Then
            Return True
         End If
      End If

      Return False
   End Function

   ''' <summary>
   ''' Applies the same exactly-one rule as IsSheetTableDataSheet; ListObjects is 1-based, hence
   ''' index 1.
   ''' </summary>
   Friend Shared Function GetSheetDataTable(ByVal sheet)
      'note: currently assumes that table data sheet just has one list object
      If Not (sheet.ListObjects() Is Nothing) Then
         If sheet.ListObjects().Count = 1 Then
            Return sheet.ListObjects(1)
         End If
      End If
      Return Nothing
   End Function

   ''' <summary>
   ''' Upper-cases both sides for a case-insensitive match. A null or empty name on either side
   ''' never matches, and the first match wins. Nothing means no match, which the measure check
   ''' treats as missing source data.
   ''' </summary>
   Public Function GetCrossTab(ByVal tbl As ConfigMeasureTable, ByVal crosstabName As String) As ConfigCrossTab
      For Each crosstab As ConfigCrossTab In tbl.DataSourceCrossTabs
         If Not String.IsNullOrEmpty(crosstab.Name) AndAlso Not String.IsNullOrEmpty(crosstabName) AndAlso crosstab.Name.ToUpper.Equals(crosstabName.ToUpper) Then
            Return crosstab
         End If
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' Adds a table to the result unless a worksheet named after its DataSourceName, compared
   ''' case-insensitively, is a raw data or single-table sheet that supplies every referenced
   ''' column. A table is listed when its DataSourceName is empty, when no sheet has that name, or
   ''' when the matching sheet is of neither kind, because its flag starts False and becomes True
   ''' only when a matching sheet is found.
   ''' </summary>
   Public Function GetDataModelTablesWithNoSheetData() As KeyValuePair(Of List(Of ConfigDimensionTable), List(Of ConfigMeasureTable))
      ' Returned KeyValuePair has dimension tables as Key, measure tables as Value

      Dim dataModelTablesWithNoSheetData As KeyValuePair(Of List(Of ConfigDimensionTable), List(Of ConfigMeasureTable))

      dataModelTablesWithNoSheetData = New KeyValuePair(Of List(Of ConfigDimensionTable), List(Of ConfigMeasureTable))( _
       New List(Of ConfigDimensionTable), New List(Of ConfigMeasureTable))

      Dim blnIsTableBackedByRawDataSheet, blnIsTableBackedByWorksheetDataTable As Boolean
      Dim blnAllDimTableColumnsHaveSourceData, blnAllMeasureTableColumnsHaveSourceData As Boolean
      Dim objDataSheet
      Dim blnColumnHasSourceData As Boolean

      For Each oDimTable As ConfigDimensionTable In mobjDataModel.DimensionTables
         ' Flags are reset for each table so one table's result never carries into the next.
         blnAllDimTableColumnsHaveSourceData = False
         blnIsTableBackedByRawDataSheet = False
         blnIsTableBackedByWorksheetDataTable = False

         If Not String.IsNullOrEmpty(oDimTable.DataSourceName) Then
            ' Names are compared upper-cased, so a source named sales matches a sheet named SALES;
            ' the first matching sheet decides.
            For Each oWorksheet As Microsoft.Office.Interop.Excel.Worksheet In mobjWB.Worksheets
               If oWorksheet.Name.ToUpper = oDimTable.DataSourceName.ToUpper Then
                  ' Once the sheet matches, the table passes unless a column check below clears
                  ' the flag.
                  blnAllDimTableColumnsHaveSourceData = True
                  blnIsTableBackedByRawDataSheet = IsSheetRawDataSheet(oWorksheet)
                  blnIsTableBackedByWorksheetDataTable = IsSheetTableDataSheet(oWorksheet)

                  ' A sheet that has both the RawData name and a single table is checked by name
                  ' lookup, because the raw data branch is tested first.
                  If blnIsTableBackedByRawDataSheet Or blnIsTableBackedByWorksheetDataTable Then
                     For Each oDimColumn As ConfigDimensionColumn In oDimTable.DimensionColumns
                        ' A dimension column without a DataSourceColumn can never be found, so the
                        ' whole table fails at once.
                        If oDimColumn.DataSourceColumn Is Nothing Then
                           blnAllDimTableColumnsHaveSourceData = False
                           Exit For
                        Else
                           If blnIsTableBackedByRawDataSheet Then
                              If ExcelUtilities.DoesNameExistInSheet(oDimColumn.DataSourceColumn, oWorksheet) Then

                              Else
                                 blnAllDimTableColumnsHaveSourceData = False
                                 Exit For
                              End If
                           ElseIf blnIsTableBackedByWorksheetDataTable Then
                              ' IsSheetTableDataSheet already required exactly one table, so this
                              ' normally returns that table.
                              objDataSheet = GetSheetDataTable(oWorksheet)
                              If Not objDataSheet Is Nothing Then
                                 blnColumnHasSourceData = ExcelUtilities.DoesColumnHeadingExistInExcelTable(oDimColumn.DataSourceColumn, objDataSheet)
                                 If blnColumnHasSourceData Then

                                 Else
                                    blnAllDimTableColumnsHaveSourceData = False
                                    Exit For
                                 End If
                              End If
                           End If
                        End If
                     Next
                     ' Leaves the worksheet loop after the first matching sheet, whatever the
                     ' column result.
                     Exit For
                  Else
                     ' A matching sheet that is neither raw data nor a single table leaves the
                     ' table without source data.
                     blnAllDimTableColumnsHaveSourceData = False
                     Exit For
                  End If
               End If
            Next
         End If

         If Not blnAllDimTableColumnsHaveSourceData Then
            dataModelTablesWithNoSheetData.Key.Add(oDimTable)
         End If

      Next
      ' check measure tables
      For Each oMeasureTable As ConfigMeasureTable In mobjDataModel.MeasureTables
         blnAllMeasureTableColumnsHaveSourceData = False
         blnIsTableBackedByRawDataSheet = False
         blnIsTableBackedByWorksheetDataTable = False

         If Not String.IsNullOrEmpty(oMeasureTable.DataSourceName) Then
            For Each oWorksheet As Microsoft.Office.Interop.Excel.Worksheet In mobjWB.Worksheets
               If oWorksheet.Name.ToUpper = oMeasureTable.DataSourceName.ToUpper Then
                  blnAllMeasureTableColumnsHaveSourceData = True
                  blnIsTableBackedByRawDataSheet = IsSheetRawDataSheet(oWorksheet)
                  blnIsTableBackedByWorksheetDataTable = IsSheetTableDataSheet(oWorksheet)

                  If blnIsTableBackedByRawDataSheet Or blnIsTableBackedByWorksheetDataTable Then
                     ' Measure tables are checked in passes on the same sheet: first the dimension
                     ' columns, then one combined list of measure and crosstab headings. Exit For
                     ' leaves only the current pass, so later passes still run, but they can only
                     ' clear the flag, never set it again.
                     For Each oDimColumn As ConfigDimensionColumn In oMeasureTable.DimensionColumns
                        ' OPTIONAL Dimensions (eg. YMD for budgets) dont have a DataSourceColumn or ColumnMatchType
                        If (oDimColumn.IsCrossTabPivot()) Then
                           Continue For
                        End If
                        If oDimColumn.DataSourceColumn Is Nothing Then
                           blnAllMeasureTableColumnsHaveSourceData = False
                           Exit For
                        Else
                           If blnIsTableBackedByRawDataSheet Then
                              If ExcelUtilities.DoesNameExistInSheet(oDimColumn.DataSourceColumn, oWorksheet) Then

                              Else
                                 blnAllMeasureTableColumnsHaveSourceData = False
                                 Exit For
                              End If
                           ElseIf blnIsTableBackedByWorksheetDataTable Then
                              objDataSheet = GetSheetDataTable(oWorksheet)
                              If Not objDataSheet Is Nothing Then
                                 blnColumnHasSourceData = ExcelUtilities.DoesColumnHeadingExistInExcelTable(oDimColumn.DataSourceColumn, objDataSheet)
                                 If blnColumnHasSourceData Then

                                 Else
                                    blnAllMeasureTableColumnsHaveSourceData = False
                                    Exit For
                                 End If
                              End If
                           End If
                        End If
                     Next
                     ' Unlike dimension columns, measure columns without a DataSourceColumn are
                     ' skipped rather than failing the table.
                     Dim colHeadingsToSearch As New List(Of String)
                     For Each oMeasureColumn As ConfigMeasureColumn In oMeasureTable.MeasureColumns()
                        If oMeasureColumn.DataSourceColumn IsNot Nothing Then
                           colHeadingsToSearch.Add(oMeasureColumn.DataSourceColumn)
                        End If
                     Next
                     For Each oMeasureColumn As ConfigMeasureColumn In oMeasureTable.MeasureColumns()
                        ' If GetCrossTab cannot resolve the name, the table fails and collection
                        ' stops, so headings of later measure columns are never added; the heading
                        ' loop below still runs over what was gathered.
                        If oMeasureColumn.CrossTabName IsNot Nothing Then
                           Dim oCrossTab As ConfigCrossTab = Nothing
                           oCrossTab = GetCrossTab(oMeasureTable, oMeasureColumn.CrossTabName)
                           If IsNothing(oCrossTab) Then
                              blnAllMeasureTableColumnsHaveSourceData = False
                              Exit For
                           End If
                           For Each oCrossTabColumn As ConfigCrossTabColumn In oCrossTab.Columns()
                              If Not String.IsNullOrEmpty(oCrossTabColumn.DataSourceColumn) Then
                                 colHeadingsToSearch.Add(oCrossTabColumn.DataSourceColumn)
                              End If
                           Next
                        End If
                     Next
                     For Each sColumnHeading As String In colHeadingsToSearch
                        If blnIsTableBackedByRawDataSheet Then
                           If ExcelUtilities.DoesNameExistInSheet(sColumnHeading, oWorksheet) Then

                           Else
                              blnAllMeasureTableColumnsHaveSourceData = False
                              Exit For
                           End If
                        Else
                           If blnIsTableBackedByWorksheetDataTable Then
                              objDataSheet = GetSheetDataTable(oWorksheet)
                              If Not objDataSheet Is Nothing Then
                                 blnColumnHasSourceData = ExcelUtilities.DoesColumnHeadingExistInExcelTable(sColumnHeading, objDataSheet)
                                 If blnColumnHasSourceData Then

                                 Else
                                    blnAllMeasureTableColumnsHaveSourceData = False
                                    Exit For
                                 End If
                              End If
                           End If
                        End If
                     Next
                     Exit For
                  Else
                     blnAllMeasureTableColumnsHaveSourceData = False
                     Exit For
                  End If
               End If
            Next
         End If

         If Not blnAllMeasureTableColumnsHaveSourceData Then
            dataModelTablesWithNoSheetData.Value.Add(oMeasureTable)
         End If

      Next

      Return dataModelTablesWithNoSheetData
   End Function

   ''' <summary>
   ''' Returns -1 when the name is missing or its text does not parse. The value is read as formula
   ''' text: the first two characters and the last one are dropped, so a value reading ="19" yields
   ''' 19.
   ''' </summary>
   Private Function GetDBType() As Integer
      Dim i As Integer = -1

      If ExcelUtilities.DoesNameExistInWorkbook("SV_DBTYPE", mobjWB) Then
         Dim sVal As String
         sVal = mobjWB.Names.Item("SV_DBTYPE").Value
         sVal = Mid(sVal, 3)
         sVal = Mid(sVal, 1, Len(sVal) - 1)
         If Integer.TryParse(sVal, i) Then
            Return i
         Else
            Return -1
         End If
      Else
         Return -1
      End If
   End Function

   ''' <summary>
   ''' Workbook storage is chosen only when MetaDataPath is null or empty, because
   ''' ReportingTreesPath appends ReportTrees to any non-empty path.
   ''' </summary>
   Public ReadOnly Property ReportingTreeStorageMode() As ReportingTreeStorage
      Get
         If String.IsNullOrEmpty(ReportingTreesPath) Then
            Return ReportingTreeStorage.Workbook
         Else
            Return ReportingTreeStorage.FilePath
         End If
      End Get
   End Property


   ''' <summary>
   ''' Each segment is appended after IOUtilities.WrapPath, so the separators between segments come
   ''' from that helper. A null or empty MetaDataPath is returned as it is. For DB type 19 on a
   ''' workbook that IsPreBICoreRaltaza accepts, the result is MetaDataPath, then PVS, then
   ''' ReportTrees.
   ''' </summary>
   Public ReadOnly Property ReportingTreesPath() As String
      Get
         Dim wbInfo = New BIWorkbookInfo(mobjWB)
         Dim DBType As Integer = GetDBType()

         Dim returnPath = wbInfo.MetaDataPath

         If Not String.IsNullOrEmpty(returnPath) Then
            returnPath = IOUtilities.WrapPath(returnPath)
            If IsPreBICoreRaltaza(mobjWB) Then
               ' Only DBType 5 and 19 on an IsPreBICoreRaltaza workbook insert a subfolder. For
               ' example, MetaDataPath plus SQL plus ReportTrees for type 5. All other types go
               ' straight to ReportTrees under MetaDataPath.
               If (DBType = 5 Or DBType = 19) Then
                  If (DBType = 5) Then
                     returnPath = IOUtilities.WrapPath(returnPath) + "SQL"
                  End If
                  If (DBType = 19) Then
                     returnPath = IOUtilities.WrapPath(returnPath) + "PVS"
                  End If
                  returnPath = IOUtilities.WrapPath(returnPath)
               End If
            End If
            returnPath = IOUtilities.WrapPath(returnPath) + "ReportTrees"
         End If

         Return returnPath

      End Get
   End Property

   Public ReadOnly Property PublishingDirectivesPath() As String
      Get
         ' Unlike ReportingTreesPath, this appends Distribution without checking MetaDataPath
         ' first.
         Dim wbInfo = New BIWorkbookInfo(mobjWB)
         Return IOUtilities.WrapPath(wbInfo.MetaDataPath) + "Distribution"
      End Get
   End Property

   Public ReadOnly Property ReportingTreesEnabled() As Boolean
      Get
         Dim wbInfo As New BIWorkbookInfo(mobjWB)
         ' The switch comes from the SDK integration folder's skin file, not from the workbook
         ' itself.
         Return IsReportingTreesEnabled(wbInfo.SDKIntegrationPath)
      End Get
   End Property

   ''' <summary>
   ''' Reads only the first XAML file returned from the BIRES\SKIN folder under the integration
   ''' path. The result is True only when a system:String element directly under the root, keyed
   ''' UseReportingTrees, holds the text true in any case. A missing path or folder, no XAML files,
   ''' unreadable XML or no such entry gives False.
   ''' </summary>
   Private Function IsReportingTreesEnabled(ByVal integrationPath As String) As Boolean

      Dim reportingTreesPath As String = integrationPath
      If String.IsNullOrEmpty(integrationPath) Then
         Return False
      End If

      reportingTreesPath = IOUtilities.WrapPath(integrationPath) + "\BIRES\SKIN\"

      If Not Directory.Exists(reportingTreesPath) Then
         Return False
      End If

      Dim xamlFiles() As String = Directory.GetFiles(reportingTreesPath, "*.xaml")

      Dim fileContents As String = ""
      If xamlFiles.Count > 0 Then

         'Xaml doc
         Dim skinXaml As New XmlDocument
         ' With a null resolver the parser does not fetch external DTDs or entities that the skin
         ' file refers to.
         skinXaml.XmlResolver = Nothing

         Try
            ' Any read or parse failure turns the switch off instead of raising an error to the
            ' caller.
            skinXaml.LoadXml(File.ReadAllText(xamlFiles(0)))
         Catch ex As Exception
            Return False
         End Try

         If Not skinXaml.ChildNodes Is Nothing Then
            If skinXaml.ChildNodes.Count > 0 Then
               ' Only direct children of the root element are examined. Names are matched with
               ' their prefixes, so the file must use the system and x prefixes.
               For Each curNode As XmlNode In skinXaml.DocumentElement.ChildNodes
                  If Not curNode.Name Is Nothing Then
                     If curNode.Name.ToUpper = "SYSTEM:STRING" Then
                        If Not curNode.Attributes Is Nothing Then
                           If curNode.Attributes.Count > 0 Then
                              For Each curAttrib As XmlAttribute In curNode.Attributes
                                 If Not curAttrib.Name Is Nothing Then
                                    If curAttrib.Name.ToUpper = "X:KEY" Then
                                       If Not String.IsNullOrEmpty(curAttrib.Value) Then
                                          If curAttrib.Value.ToUpper = "USEREPORTINGTREES" Then
                                             If String.IsNullOrEmpty(curNode.InnerText) Then
                                                Return False
                                             End If
                                             ' The first matching key decides; an empty value or
                                             ' text such as 1 or yes gives False.
                                             Return curNode.InnerText.ToUpper = "TRUE"
                                          End If
                                       End If
                                    End If
                                 End If
                              Next

                           End If
                        End If
                     End If
                  End If
               Next
            End If

         End If
      End If

      Return False

   End Function

End Class

Friend Class ReportDesignerLicenseChecker

    ' Code taken form lbiMidgardIntf.cpp

   Private Const LICTYPE_ENC_KEY_SUFFIX As String = "<LICENSE_KEY_SUFFIX>"

   ''' <summary>
   ''' Reads the key from ENG_BI_LBI and the license text from the first of ENG_BI_TLA2, ENG_BI_TLA
   ''' and ENG_BI_TL that exists; if the key or all three texts are missing, the result is False.
   ''' Both values lose their first two characters and their last one, and the key gets the suffix
   ''' constant. The text is then decrypted with Blowfish or unscrambled with CAsciiScrambler,
   ''' depending on which name supplied it.
   ''' </summary>
   Friend Shared Function IsReportLicensedForWorkbook(ByVal workBook As Object) As Boolean
      Dim strLicDesc As String = ""
      Dim objBlowfish As New clsBlowfish
      Dim objScrambler As CAsciiScrambler = Nothing

      Dim blnRet As Boolean = False
      Dim bIsAlpha As Boolean = False
      Dim bIsUnicode As Boolean = False

      Dim s As String

      Try
         ' Names throws when the name is absent, and that exception is how absence is detected
         ' here and below.
         s = workBook.Names("ENG_BI_LBI").Value
      Catch ex As Exception
         Return False
      End Try

      ' ENG_BI_TLA2 is preferred over ENG_BI_TLA, and ENG_BI_TLA over ENG_BI_TL, even when several
      ' exist.
      Try
         'Hack for Unicode customers
         strLicDesc = workBook.Names("ENG_BI_TLA2").Value
         bIsAlpha = False
         bIsUnicode = True
      Catch ex1 As Exception
         Try
            'Hack for Alpha Customers
            strLicDesc = workBook.Names("ENG_BI_TLA").Value
            bIsAlpha = True
         Catch ex2 As Exception
            Try
               'try the original license string
               strLicDesc = workBook.Names("ENG_BI_TL").Value
            Catch ex4 As Exception
               Return False
            End Try
         End Try
      End Try

      ' Any failure while trimming, converting or decrypting is swallowed and leaves the result
      ' False. A value shorter than three characters, for example, makes the second Mid call fail
      ' on a negative length.
      Try
         ' Chop it into parts
         s = Mid(s, 3)
         s = Mid(s, 1, Len(s) - 1)
         ' Now s holds the license key, with a character at the end that lets
         ' us know which version of Pervasive to use.
         ' Append a "XXXXXXX" so we know we did things correctly
         s = s & LICTYPE_ENC_KEY_SUFFIX

         strLicDesc = Mid(strLicDesc, 3)
         strLicDesc = Mid(strLicDesc, 1, Len(strLicDesc) - 1)

         If bIsAlpha = False Then
            If bIsUnicode Then
               strLicDesc = GetUnicodeByteStringAsString(strLicDesc)
               strLicDesc = objBlowfish.DecryptString(strLicDesc, s, False)
            Else
               strLicDesc = objBlowfish.DecryptString(strLicDesc, s, False)
            End If
         Else
            objScrambler = New CAsciiScrambler(s)
            strLicDesc = objScrambler.UnScramble(strLicDesc)
         End If

         ' The comparison is exact and case-sensitive; any other decrypted text means unlicensed.
         blnRet = strLicDesc = "XLGENIELICENSED"
      Catch
      End Try

      Return blnRet
   End Function

   ''' <summary>
   ''' Turns a semicolon-separated list of decimal byte values into text with code page 1252, one
   ''' character per byte, so 72;105 becomes Hi. A token that is not a number from 0 to 255 throws,
   ''' including the single empty token an empty input produces, and the caller treats that as
   ''' unlicensed.
   ''' </summary>
   Private Shared Function GetUnicodeByteStringAsString(ByVal ByteString As String) As String
      Dim arBytes As New List(Of Byte)
      Dim strBytes() As String = Split(ByteString, ";")
      Dim ret As String = ""
      Dim i As Integer

      For i = LBound(strBytes) To UBound(strBytes)
         arBytes.Add(System.Convert.ToByte(strBytes(i)))
      Next
      ret = ""
      Dim barlicBytes As Byte() = arBytes.ToArray()
      ret = System.Text.Encoding.GetEncoding(1252).GetString(barlicBytes)
      Return ret
   End Function


End Class

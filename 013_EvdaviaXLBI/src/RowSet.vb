' Keeps a named, ordered list of text, data and calculation rows and saves it to, or loads it
' from, a workbook's custom XML parts as one XML document. Loading deserializes the XML into a
' temporary RowSet and rebuilds typed rows through AddRow. Saving flattens the typed rows into
' XMLRows and replaces any existing part that has the same ID. RowSetCalcParser builds an
' expression parser from the row set's data and calc rows, and the row set uses it to check
' calculations and to find which rows a calculation refers to. The workbook passed to
' LoadFromWorkbook is kept so that report layouts using a row can be looked up later.
Option Explicit On

<System.Xml.Serialization.XmlRoot("rowset")>
Public Class RowSet
    ''' <summary>
    ''' Typed rows in display order; the only source of truth while in memory, with XMLRows filled
    ''' from it just before saving.
    ''' </summary>
    Private mlstRows As New List(Of RowSetRowBase)
    ''' <summary>
    ''' Set only by LoadFromWorkbook; while it is Nothing, report usage lookups find no reports.
    ''' </summary>
    Private mobjWB As Object = Nothing
    ''' <summary>
    ''' Fixed prefix of every row set ID and of the key used to find its custom XML part.
    ''' </summary>
    Public Const BASE_ID = "af2b0670-a247-492b-81fd-5dd8a4fd736f"
    <System.Xml.Serialization.XmlAttribute("name")>
    Public Property Name As String
    <System.Xml.Serialization.XmlAttribute("id")>
    Public Property ID As String
        Get
            ' Built lazily as BASE_ID & "|" & Name, so a row set named "Sales" gets BASE_ID|Sales;
            ' once built or assigned it no longer follows Name.
            If String.IsNullOrEmpty(mstrID) Then mstrID = "" & BASE_ID & "|" & Name & ""
            Return mstrID
        End Get
        Set(value As String)
            mstrID = value
        End Set
    End Property
    Private mstrID As String
    ''' <summary>
    ''' Returns a copy, so callers cannot add or remove rows behind AddRow and DeleteRow; being
    ''' read-only, it is left out of the XML and XMLRows carries the rows instead.
    ''' </summary>
    Public ReadOnly Property Rows As RowSetRowBase()
        Get
            Return mlstRows.ToArray
        End Get
    End Property

    <System.Xml.Serialization.XmlArray("rows"), System.Xml.Serialization.XmlArrayItem("row")>
    Public Property XMLRows() As RowSetXMLRow()

    Public Sub AddRow(row As RowSetRowBase)
        mlstRows.Add(row)
        ' Calc rows raise this event whenever Calculation is assigned later; rows built with a
        ' calculation before being added have no handler at that point.
        If TypeOf row Is RowSetCalcRow Then AddHandler CType(row, RowSetCalcRow).BeforeSettingCalc_Parse, AddressOf CalcRow_BeforeSettingCalc_Parse
    End Sub

    Public Function IsRowUsedInAnyReport(row As RowSetRowBase) As Boolean
        Return Me.GetReportLayoutsUsingRow(row).Count > 0
    End Function

    ''' <summary>
    ''' Starts from the report layouts linked to this row set by name, then keeps only those whose
    ''' custom group order contains a normal group with the row's ID; spacer and other group types
    ''' are ignored.
    ''' </summary>
    Public Function GetReportLayoutsUsingRow(row As RowSetRowBase) As List(Of String)
        Dim lstReportsWhereUsed As New List(Of String)
        If mobjWB IsNot Nothing Then
            Dim objRM As New ReportManager(mobjWB)
            Dim lstAllLinkedReports As List(Of String)
            Dim objRSM As New RowSetManager(mobjWB)
            lstAllLinkedReports = objRSM.GetReportLayoutsUsingRowSet(Me.Name)

            For Each strReportName In lstAllLinkedReports
                Dim objExistingRL As ReportDefinition
                Dim blnFoundUsage As Boolean

                objExistingRL = objRM.GetExistingReport(strReportName)
                ' Reset for each report so a match in one report does not mark the next.
                blnFoundUsage = False

                If objExistingRL.CustomGroupOrderItems IsNot Nothing AndAlso objExistingRL.CustomGroupOrderItems.Length > 0 Then
                    For Each objGroup In objExistingRL.CustomGroupOrderItems
                        If objGroup.Type <> ReportGroupOrderItem.ReportGroupType.spacer Then
                            If objGroup.Type = ReportGroupOrderItem.ReportGroupType.normal Then
                                ' Assigned rather than OR-ed, which is safe only because the loop
                                ' exits on the first match.
                                blnFoundUsage = row.ID = objGroup.ID
                                If blnFoundUsage Then
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If

                If blnFoundUsage Then
                    lstReportsWhereUsed.Add(strReportName)
                End If
            Next
        End If
        Return lstReportsWhereUsed

    End Function

    ''' <summary>
    ''' Parses every calc row's calculation against all data and calc rows, and reports True as soon
    ''' as any of them refers to a row with the same RowCode.
    ''' </summary>
    Private Function IsRowUsedInAnyCalc(row As RowSetRowBase) As Boolean
        Dim blnUsedInAnyCalc As Boolean = False

        'Take only data & calc rows, as text rows are (by definition!) not contributing to calc rows.
        Dim lstAllDataAndCalc As New List(Of RowSetRowBase)
        For Each rowAll In Me.mlstRows
            If TypeOf (rowAll) Is RowSetDataRow Then
                lstAllDataAndCalc.Add(rowAll)
            End If

            If TypeOf (rowAll) Is RowSetCalcRow Then
                lstAllDataAndCalc.Add(rowAll)
            End If
        Next
        Dim objRSCP As New RowSetCalcParser(lstAllDataAndCalc)

        For Each rowToExamine In Me.mlstRows
            If TypeOf (rowToExamine) Is RowSetCalcRow Then
                Dim objCalcRow As RowSetCalcRow = CType(rowToExamine, RowSetCalcRow)
                ' Uses RowSetCalcParser's default property, which returns the allowed rows whose
                ' @code@ appears in the calculation.
                Dim lstDataAndCalcRowsInCalc As List(Of RowSetRowBase) = objRSCP(objCalcRow.Calculation)
                For Each rowContributingToCalc In lstDataAndCalcRowsInCalc
                    If rowContributingToCalc.RowCode = row.RowCode Then
                        blnUsedInAnyCalc = True
                        Exit For
                    End If
                Next
                If blnUsedInAnyCalc Then Exit For
            End If
        Next
        Return blnUsedInAnyCalc

    End Function

    ''' <summary>
    ''' Builds the parser from the data and calc rows only, so a calculation that refers to a text
    ''' row's code fails as an unknown operand.
    ''' </summary>
    Public Function ParseCalculation(calculation As String) As ExpressionParser.ParseResult
        Dim lstAllDataAndCalc As New List(Of RowSetRowBase)
        For Each rowAll In Me.mlstRows
            If TypeOf (rowAll) Is RowSetDataRow Then
                lstAllDataAndCalc.Add(rowAll)
            End If

            If TypeOf (rowAll) Is RowSetCalcRow Then
                lstAllDataAndCalc.Add(rowAll)
            End If
        Next
        Dim objRSCP As New RowSetCalcParser(lstAllDataAndCalc)
        Dim objResult As ExpressionParser.ParseResult
        objResult = objRSCP.Parse(calculation)
        Return objResult
    End Function

    Public Sub DeleteRow(rowToDelete As RowSetRowBase)
        ' if the row is not used by any other calculation, we can delete it
        Dim rowInList As RowSetRowBase = Nothing
        For Each row In mlstRows
            ' Matched by ID, not by reference, so a different object with the same ID removes the
            ' stored row.
            If row.ID = rowToDelete.ID Then
                rowInList = row
                Exit For
            End If
        Next
        If rowInList Is Nothing Then
            Throw New Exception(LangResource.GetResValue("DALBENO_ROWSET_DELETEROW_ROW_NOT_FOUND", "Row to delete not found"))
        Else

            ' Only calc rows are checked for use in other calculations; data and text rows are
            ' removed without this check.
            If TypeOf (rowToDelete) Is RowSetCalcRow AndAlso IsRowUsedInAnyCalc(rowToDelete) Then
                Throw New Exception(LangResource.GetResValue("DALBENO_ROWSET_DELETECALCROW_CANT_REMOVE_CALCROW_USEDIN_OTHER_CALC", "Can't remove this row as it is used in a calculation"))
            Else
                mlstRows.Remove(rowInList)
            End If

        End If
    End Sub

    Public Sub LoadFromWorkbook(workbook As Object, rowSetName As String)
        ' The part key is built from the requested name, which equals the ID a row set gets by
        ' default under that name.
        Dim objCustomXMLPart As Object = GetCustomXMLPartForSerialisedXLBIObject(workbook, BASE_ID & "|" & rowSetName & "")
        If objCustomXMLPart IsNot Nothing Then Me.LoadFromString(objCustomXMLPart.XML)
        ' Kept even when no part was found, so report lookups still work on an empty row set.
        Me.mobjWB = workbook
    End Sub

    Private Sub LoadFromString(xmlString As String)
        Dim objThisAsXML As RowSet
        Dim objXMLSerializer As New System.Xml.Serialization.XmlSerializer(GetType(RowSet))
        Dim objSRTR As New System.IO.StringReader(xmlString)
        ' DTDs are prohibited and no resolver is set, so the XML cannot pull in external entities.
        Dim objXMLReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(objSRTR, New System.Xml.XmlReaderSettings With {.DtdProcessing = System.Xml.DtdProcessing.Prohibit, .XmlResolver = Nothing})

        objThisAsXML = CType(objXMLSerializer.Deserialize(objXMLReader), RowSet)
        objXMLReader.Close()
        objSRTR.Close()

        ' Copies only ID, Name and XMLRows from the temporary instance; its typed rows are empty
        ' because Rows is not serialized.
        Me.ID = objThisAsXML.ID
        Me.Name = objThisAsXML.Name
        Me.XMLRows = objThisAsXML.XMLRows

        If Me.XMLRows IsNot Nothing Then
            ' Rows are appended through AddRow, so loading twice into the same instance duplicates
            ' them; an unknown RowType throws after earlier rows have already been added.
            For Each row In Me.XMLRows
                If row.RowType = RowSetXMLRow.RowSetRowTypes.text Then
                    Me.AddRow(New RowSetTextRow(row.Text) With {.ID = row.ID, .RowCode = row.RowCode, .Hidden = row.Hidden})
                ElseIf row.RowType = RowSetXMLRow.RowSetRowTypes.data Then
                    Me.AddRow(New RowSetDataRow(row.Text, row.DataLink, row.DataLinkType, row.DataLinkTypeName) With {.ID = row.ID, .RowCode = row.RowCode, .Hidden = row.Hidden, .SwitchSign = row.SwitchSign})
                ElseIf row.RowType = RowSetXMLRow.RowSetRowTypes.calc Then
                    ' The calculation is set in the constructor before AddRow wires the event, so
                    ' a loaded calculation is not checked again.
                    Me.AddRow(New RowSetCalcRow(row.Text, row.Calculation) With {.ID = row.ID, .RowCode = row.RowCode, .Hidden = row.Hidden, .CustomDefaultNumberFormat = row.CustomDefaultNumberFormat, .HandleDivByZero = row.HandleDivByZero})
                Else
                    Throw New Exception("Unhandled row type")
                End If
            Next
        End If
    End Sub

    Private Sub PreSaveAssertions()
    End Sub

    Public Sub SaveToWorkbook(workbook As Object)
        Me.PreSaveAssertions()

        ' first convert the main RowSet array to an XML row array (of its own subclass) so that it's properly xml serialised when sent to the custom xml part
        Dim lstXMLElements As New List(Of RowSetXMLRow)
        For Each row In Me.mlstRows
            Dim rowXML As New RowSetXMLRow
            rowXML.ID = row.ID
            rowXML.RowCode = row.RowCode
            rowXML.Hidden = row.Hidden
            If TypeOf (row) Is RowSetTextRow Then
                rowXML.RowType = RowSetXMLRow.RowSetRowTypes.text
                rowXML.Text = CType(row, RowSetTextRow).Text
            ElseIf TypeOf (row) Is RowSetDataRow Then
                rowXML.RowType = RowSetXMLRow.RowSetRowTypes.data
                rowXML.Text = CType(row, RowSetDataRow).Text
                rowXML.DataLinkType = CType(row, RowSetDataRow).DataLinkType
                rowXML.DataLinkTypeName = CType(row, RowSetDataRow).DataLinkTypeName
                rowXML.DataLink = CType(row, RowSetDataRow).DataLink
                rowXML.SwitchSign = CType(row, RowSetDataRow).SwitchSign
            ElseIf TypeOf (row) Is RowSetCalcRow Then
                rowXML.RowType = RowSetXMLRow.RowSetRowTypes.calc
                rowXML.Text = CType(row, RowSetCalcRow).Text
                rowXML.Calculation = CType(row, RowSetCalcRow).Calculation
                rowXML.CustomDefaultNumberFormat = CType(row, RowSetCalcRow).CustomDefaultNumberFormat
                rowXML.HandleDivByZero = CType(row, RowSetCalcRow).HandleDivByZero
            Else
                Throw New Exception("Unhandled row type")
            End If
            lstXMLElements.Add(rowXML)
        Next

        Me.XMLRows = lstXMLElements.ToArray

        'then serialise this XMLified array
        Dim objThis As New System.Xml.Serialization.XmlSerializer(GetType(RowSet))
        Dim objSRTW As New System.IO.StringWriter

        ' First check if the custom xml part of this row set already exists in the workbook. If it does, delete it first, otherwise adding a dupe.
        Dim objCustomXMLPart As Object
        ' Looked up by the current ID, so the part being replaced is the one saved under this ID,
        ' not necessarily the one loaded.
        objCustomXMLPart = GetCustomXMLPartForSerialisedXLBIObject(workbook, Me.ID)

        ' Serializing before deleting means a serialization error leaves the existing part
        ' untouched.
        objThis.Serialize(objSRTW, Me)
        If objCustomXMLPart IsNot Nothing Then objCustomXMLPart.Delete()
        workbook.CustomXMLParts.Add(objSRTW.ToString)
        objSRTW.Close()
    End Sub

    Public Function GetCalculationElements(calculation As String) As List(Of Object)
        Dim calcElements As New List(Of Object)
        Dim tmpstr As String = calculation
        Dim IndxOfChar As Int64 = 0
        Dim arr() As String = {"+", "-", "/", "*", "(", ")"}
        Dim S As String = ""
        tmpstr = Replace(tmpstr, " ", "")

        For IndxOfChar = 0 To tmpstr.Length - 1
            Dim SingleChar As String = tmpstr.Chars(CInt(IndxOfChar))

            If Array.IndexOf(arr, SingleChar) >= 0 Then
                If S <> "" Then calcElements.Add(S)
                calcElements.Add(SingleChar)
                S = ""
            Else
                S &= SingleChar
                ' The last operand has no operator after it, so it is flushed here; when the text
                ' ends with an operator, S was already cleared.
                If IndxOfChar = tmpstr.Length - 1 Then calcElements.Add(S)
            End If
        Next

        Dim ind As Int64
        For ind = 0 To calcElements.Count - 1
            Dim calcElement As String = CStr(calcElements(CInt(ind)))
            If Array.IndexOf(arr, calcElement) >= 0 Then Continue For
            If IsNumeric(calcElement) Then Continue For
            For Each row As RowSetRowBase In Me.Rows
                ' Rows without a code are skipped so that "@@" cannot match them.
                If String.IsNullOrEmpty(row.RowCode) Then Continue For
                If "@" & row.RowCode.ToUpper & "@" = calcElement.ToUpper Then
                    calcElements(CInt(ind)) = row
                    Exit For
                End If
            Next
        Next

        Return calcElements
    End Function


End Class

Public Class RowSetCalcParser
    Private mobjExpressionParser As ExpressionParser
    Private mlstRowsAllowed As List(Of RowSetRowBase)
    Public Sub New(rowsAllowed As List(Of RowSetRowBase))
        Dim lstTokens As New List(Of String)
        Dim lstOperands As New List(Of String)
        Dim lstSeparators As New List(Of Char)

        Me.mlstRowsAllowed = rowsAllowed
        lstTokens.Add("+")
        lstTokens.Add("-")
        lstTokens.Add("*")
        lstTokens.Add("/")
        For Each objRow In rowsAllowed
            lstOperands.Add("@" & objRow.RowCode & "@")
        Next
        lstSeparators.Add("@"c)
        Me.mobjExpressionParser = New ExpressionParser(lstTokens, lstOperands, lstSeparators)
    End Sub
    Default Public ReadOnly Property DistinctRowsInCalc(calc As String) As List(Of RowSetRowBase)
        Get
            Dim lstDistinctRows As New List(Of RowSetRowBase)
            Dim lstOperandsInCalc As List(Of String) = Me.mobjExpressionParser(calc)
            For Each objRow In Me.mlstRowsAllowed
                Dim blnFoundMatch As Boolean
                blnFoundMatch = False
                For Each strOperand In lstOperandsInCalc
                    If "@" & objRow.RowCode & "@" = strOperand Then
                        blnFoundMatch = True
                        Exit For
                    End If
                Next
                If blnFoundMatch Then
                    lstDistinctRows.Add(objRow)
                End If
            Next

            Return lstDistinctRows.Distinct.ToList
        End Get
    End Property
    Public Function Parse(rowCalculation As String) As ExpressionParser.ParseResult
        Return Me.mobjExpressionParser.Parse(rowCalculation)
    End Function
End Class

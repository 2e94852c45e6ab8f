Option Strict Off
Option Explicit On
Imports Evdavia.XLBI.RDAtoRDBridge
Imports System.Text
Imports System.Data
Imports SSSManager
Imports System.Linq
Partial Public Class RDAExcelReportRenderer
#Region "Declarations"

    'R1C496@@IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(Segment1,FROMSEGMENTVALUE)@@SUBTOTAL(1, C1)
    Private Function GetNativeColumnSetColumn(ByVal columnID As String) As ColumnBase
        'get the representation of the destination ColDef in the source ColumnSet
        Dim ret As ColumnBase = Nothing
        Dim blnFound As Boolean = False
        ' Data columns are searched before calc columns, so a data column wins on a name clash.
        ' The result is Nothing when neither list matches.
        For Each c As ColumnBase In mobjCS.DataColumns
            If c.Name = columnID Then
                ret = c
                blnFound = True
                Exit For
            End If
        Next
        If Not blnFound Then
            For Each c As ColumnBase In mobjCS.CalcColumns
                If c.Name = columnID Then
                    ret = c
                    blnFound = True
                    Exit For
                End If
            Next
        End If
        Return ret
    End Function


    Private Function RemovePlaceHoldersOfTypeFromCalculation(ByVal placeHolderTypePrefix As String, ByVal calc As String) As String
        '''In string such as:
        ''' =D24 * @@PARAM::BCURRRATECONVFIRST@@
        ''' remove non need place holders of type passed in, just return empty string instead of @@PARAM::<param name>@@ place holders
        ''' If we have IF place holders, make sure that they are not stripped of when the corresponding param is left out of the calculation
        Dim strRes As String = ""
        Dim blnInPlaceHolder As Boolean = False
        Dim strPlaceHolder As String = ""
        For intCalcCharIndex As Integer = 0 To calc.Length - 1
            ' Each @@ pair toggles placeholder mode. Text after an unmatched final @@ is collected
            ' but never emitted.
            If calc(intCalcCharIndex) = "@" AndAlso intCalcCharIndex + 1 < calc.Length AndAlso calc(intCalcCharIndex + 1) = "@" Then
                'start or end or placeholder
                If blnInPlaceHolder Then
                    'end of place holder
                    If Not strPlaceHolder Like placeHolderTypePrefix & "::*" Then
                        'keep other place holders
                        strRes &= "@@" & strPlaceHolder & "@@"
                    End If
                    strPlaceHolder = ""
                End If
                blnInPlaceHolder = Not blnInPlaceHolder
                intCalcCharIndex += 1
            Else
                If blnInPlaceHolder Then
                    strPlaceHolder &= calc(intCalcCharIndex)
                Else
                    strRes &= calc(intCalcCharIndex)
                End If
            End If
        Next
        Return strRes
    End Function

    Private Function ReplaceIFPlaceHolders(ByVal biExcelFunction As String, ByVal dataRow As RowSetDataRow) As String
        'IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(SEGMENT2, ACCOUNTSEGMENTVALUE)
        '@@IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(SEGMENT2, ACCOUNTSEGMENT2VALUE)@@
        If String.IsNullOrEmpty(biExcelFunction) Then Return biExcelFunction
        Dim sb As New StringBuilder()
        Dim dicCurrentRowAccountAttributes As Dictionary(Of String, String) = Nothing
        Dim blnCurrentRowIsDetailRow As Boolean = False
        If dataRow IsNot Nothing AndAlso mobjRowTree IsNot Nothing Then
            'find the account attributes that will be used for replacing any
            '@@IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(SEGMENT2, ACCOUNTSEGMENT2VALUE)@@
            Dim lstAllNodes As List(Of TreeNode(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)))) = Me.mobjRowTree.NodesToList
            For Each oNode As TreeNode(Of KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String))) In lstAllNodes
                Dim rowSetRowBase_AccountAttributes As KeyValuePair(Of RowSetRowBase, Dictionary(Of String, String)) = oNode.Value
                Dim rowSetRowBase As RowSetRowBase = rowSetRowBase_AccountAttributes.Key
                ' The first node with the row's ID decides. Later nodes with the same ID are never
                ' looked at.
                If rowSetRowBase IsNot Nothing AndAlso rowSetRowBase.ID = dataRow.ID Then
                    ' Only nodes deeper than level 1 are detail rows with usable account
                    ' attributes. A match at level 1 ends the search and leaves the row as
                    ' non-detail.
                    If oNode.NodeLevel > 1 Then
                        dicCurrentRowAccountAttributes = rowSetRowBase_AccountAttributes.Value
                        blnCurrentRowIsDetailRow = True
                        Exit For
                    Else
                        'account segment node at root level of tree
                        Exit For
                    End If
                Else
                    'check the next node in the row tree
                End If
            Next
        End If
        Dim blnInPlaceHolder As Boolean = False
        Dim strPlaceHolder As String = ""
        Dim lstTokens As New List(Of String)
        For intCalcCharIndex As Integer = 0 To biExcelFunction.Length - 1
            If biExcelFunction(intCalcCharIndex) = "@" AndAlso intCalcCharIndex + 1 < biExcelFunction.Length AndAlso biExcelFunction(intCalcCharIndex + 1) = "@" Then
                'start or end or placeholder
                If blnInPlaceHolder Then
                    'end of place holder
                    If strPlaceHolder Like "IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(*" Then
                        '@@IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(SEGMENT2, ACCOUNTSEGMENT2VALUE)@@
                        strPlaceHolder = Replace(strPlaceHolder, "IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM", "")
                        'paramname,accountattributes
                        strPlaceHolder = Replace(strPlaceHolder, "(", "")
                        strPlaceHolder = Replace(strPlaceHolder, ")", "")
                        Dim lstParams() As String = Split(strPlaceHolder, ",")
                        ' A placeholder without exactly two comma-separated arguments is dropped
                        ' from the output entirely.
                        If lstParams.Length = 2 Then
                            Dim strParamName As String = lstParams(0)
                            Dim strAccountAttributeName As String = lstParams(1)
                            Dim strParamValue As String = GetParamValue(strParamName)
                            ' The row falls back to the account attribute only when it is a detail
                            ' row and the param value is Nothing or an empty string. Any other
                            ' param value resolves to the param cell.
                            If Not blnCurrentRowIsDetailRow OrElse Not String.IsNullOrEmpty(strParamValue) Then
                                'resolve to param ref
                                Dim strParamR1C1 As String = GetParamR1C1(strParamName)
                                sb.Append(strParamR1C1)
                            Else
                                'NOT resolve to param ref
                                'use the account attribute value if there was one for the attribute specified in the IF place holder
                                If dicCurrentRowAccountAttributes IsNot Nothing Then
                                    For Each key In dicCurrentRowAccountAttributes.Keys
                                        ' The match is case-insensitive. If no key matches,
                                        ' nothing is emitted in place of the placeholder.
                                        If key.ToUpper = strAccountAttributeName.ToUpper Then
                                            Dim strAccountAttributeValue As String = dicCurrentRowAccountAttributes(key)
                                            If Not String.IsNullOrEmpty(strAccountAttributeValue) Then
                                                ' Quotes are doubled for an Excel string literal.
                                                ' For example, 5" Pipe becomes "5"" Pipe" in the
                                                ' formula.
                                                strAccountAttributeValue = strAccountAttributeValue.Replace("""", """""")
                                            End If
                                            'found the account attribute value with the same name as the attribute specified in the IF place holder
                                            sb.Append("""")
                                            sb.Append(strAccountAttributeValue)
                                            sb.Append("""")
                                        End If
                                    Next
                                End If
                            End If

                        Else
                            sb.Append("")
                        End If
                    End If
                    strPlaceHolder = ""
                End If
                blnInPlaceHolder = Not blnInPlaceHolder
                intCalcCharIndex += 1
            Else
                If blnInPlaceHolder Then
                    strPlaceHolder &= biExcelFunction(intCalcCharIndex)
                Else
                    sb.Append(biExcelFunction(intCalcCharIndex))
                End If
            End If
        Next

        Dim strResult As String = sb.ToString

        'replace any remaining @@DETAIL_ACCOUNTATTRIB::<Attribute Name>@@ with account attribute value of current row if there was one
        If dicCurrentRowAccountAttributes IsNot Nothing AndAlso Not String.IsNullOrEmpty(biExcelFunction) Then
            For Each key In dicCurrentRowAccountAttributes.Keys
                Dim strAccountAttributeName As String = key
                Dim strAccountAttributeValue As String = dicCurrentRowAccountAttributes(key)
                If Not String.IsNullOrEmpty(strAccountAttributeValue) Then
                    strAccountAttributeValue = strAccountAttributeValue.Replace("""", """""")
                End If
                ' CompareMethod.Text makes the placeholder name match case-insensitively.
                strResult = Replace(strResult, "@@DETAIL_ACCOUNTATTRIB::" & strAccountAttributeName & "@@", """" & strAccountAttributeValue & """", , , CompareMethod.Text)
            Next
        End If
        Return strResult
    End Function


    Private Function ReplaceIFPlaceHolderUsingParamNameWithValue(ByVal biExcelFunction As String, ByVal IFParamName As String, ByVal value As String) As String
        'replace the @@IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(<Param Name>, <Account Attribute>)@@ of the IFParam specified
        'with the string value specified in value 
        If String.IsNullOrEmpty(biExcelFunction) Then Return biExcelFunction
        Dim sb As New StringBuilder()

        Dim blnInPlaceHolder As Boolean = False
        Dim strPlaceHolder As String = ""
        Dim lstTokens As New List(Of String)
        For intCalcCharIndex As Integer = 0 To biExcelFunction.Length - 1
            If biExcelFunction(intCalcCharIndex) = "@" AndAlso intCalcCharIndex + 1 < biExcelFunction.Length AndAlso biExcelFunction(intCalcCharIndex + 1) = "@" Then
                'start or end or placeholder
                If blnInPlaceHolder Then
                    'end of place holder
                    If strPlaceHolder Like "IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(*" Then
                        '@@IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(SEGMENT2, ACCOUNTSEGMENT2VALUE)@@
                        Dim strParamName As String = strPlaceHolder
                        strParamName = Replace(strParamName, "IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM", "")
                        'paramname,accountattributes
                        strParamName = Replace(strParamName, "(", "")
                        strParamName = Replace(strParamName, ")", "")
                        Dim lstParams() As String = Split(strParamName, ",")
                        If lstParams.Length = 2 Then
                            Dim strAccountAttributeName As String = lstParams(0)
                            Dim strIFParamName As String = lstParams(1)
                            ' Matching uses the first argument inside the parentheses (held in
                            ' strAccountAttributeName), case-insensitively. The whole placeholder,
                            ' including the @@ markers, is replaced by value.
                            If Not String.IsNullOrEmpty(strAccountAttributeName) AndAlso strAccountAttributeName.ToUpper = IFParamName.ToUpper() Then
                                'found the if place holder to replace, replace the whole if place holder (@@IF_PARAMBLANK_AND_DETAILROW_USEACCOUNTATTRIB_ELSE_USE_PARAM(<Param Name>, <Account Attribute>)@@)
                                'with the given string value!
                                sb.Append(value)
                            Else
                                'not a place holder we should be replacing, just pass through 
                                sb.Append("@@")
                                sb.Append(strPlaceHolder)
                                sb.Append("@@")
                            End If
                        Else
                            'not a place holder we should be replacing, just pass through 
                            sb.Append("@@")
                            sb.Append(strPlaceHolder)
                            sb.Append("@@")
                        End If
                    Else
                        'not a place holder we should be replacing, just pass through 
                        sb.Append("@@")
                        sb.Append(strPlaceHolder)
                        sb.Append("@@")
                    End If
                    strPlaceHolder = ""
                End If
                blnInPlaceHolder = Not blnInPlaceHolder
                intCalcCharIndex += 1
            Else
                If blnInPlaceHolder Then
                    strPlaceHolder &= biExcelFunction(intCalcCharIndex)
                Else
                    sb.Append(biExcelFunction(intCalcCharIndex))
                End If
            End If
        Next
        Return sb.ToString
    End Function

    Private Function ReplaceDIMENSIONAttributePlaceHolders(ByVal biExcelFunction As String, ByVal dataRow As RowSetDataRow, ByVal attributeCellR1C1Address As String) As String
        If String.IsNullOrEmpty(biExcelFunction) Then Return biExcelFunction
        Dim res As String = biExcelFunction
        If dataRow.DataLinkType = RowSetDataRow.DataLinkTypes.attribute Then
            ' The placeholder becomes a same-row reference to the account attribute column, for
            ' example RC4. Rows of other link types keep it until it is removed later.
            res = res.Replace("@@DIMENSION::" & mobjCS.AccountAttributeColumnName & "[" & dataRow.DataLinkTypeName & "]@@", attributeCellR1C1Address)
        End If
        Return res
    End Function
    ''' <summary>
    ''' We can probably get rid of the code below.  You see, RDA formulas are stored on the
    ''' Column definition.  However, Excel doesn't really work that way. In excel, column
    ''' formulea are done on a cell by cell basis.  So the code below is just to figure out the cell
    ''' by cell column translation of the column formula.
    ''' </summary>
    Private Sub RenderColumnsFormulae()
        Dim sRDAStyle As StyleInfo = mobjReportDef.GroupDataBlockStyle
        Dim strCalcFormula As String = ""
        Dim strCalcFormulaSwitchSign As String = ""
        LoadParamNamedRangeDetails()

        ' The current setting is saved and restored at the end, rather than forced back to True.
        Dim ScreenUpdateState As Boolean = mobjWB.Application.ScreenUpdating
        mobjWB.Application.ScreenUpdating = False

        ' Existing measure values are cleared first, so cells left vbEmpty by this pass end up
        ' blank.
        mobjSheetTarget.Range(modExcel.GetXLCol(mobjRenderCols.FirstMeasureColumn.ColumnNumber) & DataStartRow & ":" & modExcel.GetXLCol(mobjRenderCols.LastMeasureColumn.ColumnNumber) & UsedRows).Value = Nothing
        For Each rCol As RDARenderColumn In mobjRenderCols.ColumnList
            If rCol.ColType = RDARenderColumn.Type.Measure Or rCol.ColType = RDARenderColumn.Type.Calc Then
                'if the destination column is measure or calc column
                strCalcFormula = rCol.ValueCalc
                If rCol.ColType = RDARenderColumn.Type.Calc Then
                    'see if we have a column formula, then translate the RDA formula into a column formula
                    If Not String.IsNullOrEmpty(strCalcFormula) Then
                        For Each rCol2 As RDARenderColumn In mobjRenderCols.ColumnList
                            If rCol2 Is rCol Then Continue For
                            If rCol2.NativeColumnSetColumn Is Nothing Then Continue For
                            ' Only columns in the same horizontal group are substituted, so a calc
                            ' refers to its own group's columns.
                            If rCol2.GroupSuffix <> rCol.GroupSuffix Then Continue For
                            '''Note: we do this first for non-measure type columns, that are not params
                            'replace column formulae, i.e. "Sales - Underchrg" with column letters "A3-C4"
                            strCalcFormula = strCalcFormula.Replace(rCol2.NativeColumnSetColumn.Name & rCol.GroupSuffix, "RC" & rCol2.ColumnNumber)
                        Next
                    End If
                Else
                    'replace parameter references
                    For Each pnr As KeyValuePair(Of String, String) In mlstParameterNamedRanges
                        ' These params are resolved per group through the offset expression below,
                        ' so the fixed param cell reference must not be substituted for them.
                        If (mobjReportDef.HorizontalGroupByColumn IsNot Nothing AndAlso pnr.Key.ToUpper.EndsWith("_" & mobjReportDef.HorizontalGroupByColumn.Name.ToUpper)) Then
                            'skip terminal params, these are params for the current column, as in the case of terminal parameters, 
                            'they take the same name as the measures that use them
                        Else
                            Dim strParamR1C1 As String = GetParamR1C1(pnr.Value)
                            strCalcFormula = strCalcFormula.Replace("@@PARAM::" & pnr.Value & "@@", strParamR1C1)
                        End If
                    Next
                    If mobjReportDef.HorizontalGroupByColumn IsNot Nothing Then
                        ' This is the zero-based index of the horizontal group that holds the
                        ' column. Each group spans MeasureColumns.Length columns. For example,
                        ' with the first measure in column 5, three measures, and column 10:
                        ' Floor(5 / 3) = 1.
                        Dim GroupIndex As Integer = CInt(Math.Floor((rCol.ColumnNumber - mobjRenderCols.FirstMeasureColumn.ColumnNumber) / mobjReportDef.MeasureColumns.Length))
                        ' The expression is a relative reference to the first column of the group
                        ' on the group values row. For the example above, 5 + 1 * 3 - 10 gives
                        ' C[-2], which is column 8.
                        Dim strOffestExpression As String = "R" & HorizontalGroupByColumnValuesRow & "C[" & mobjRenderCols.FirstMeasureColumn.ColumnNumber + (GroupIndex * mobjReportDef.MeasureColumns.Length) - rCol.ColumnNumber & "]"

                        strCalcFormula = strCalcFormula.Replace("@@PARAM::" & mobjReportDef.HorizontalGroupByColumn.Name & "@@", strOffestExpression)

                        ' IF placeholders naming the group-by param become the group offset here,
                        ' before the per-row pass. Otherwise ReplaceIFPlaceHolders would point
                        ' them at a single param cell.
                        strCalcFormula = ReplaceIFPlaceHolderUsingParamNameWithValue(strCalcFormula, mobjReportDef.HorizontalGroupByColumn.Name, strOffestExpression)

                    End If
                    ' ColumnValues keys map in enumeration order to consecutive rows starting at
                    ' ColumnValuesStartRow. A bare C means the formula cell's own column, so the
                    ' third key becomes R(ColumnValuesStartRow + 2)C.
                    If CType(rCol.NativeColumnSetColumn, StaticColumn).ColumnValues IsNot Nothing Then

                        Dim lngCount As Integer = 0
                        For Each ColumnValue As String In CType(rCol.NativeColumnSetColumn, StaticColumn).ColumnValues.Keys
                            Dim strOffestExpression As String = "R" & ColumnValuesStartRow + lngCount & "C"
                            strCalcFormula = strCalcFormula.Replace("@@COLUMNVALUE::" & ColumnValue & "@@", strOffestExpression)
                            lngCount += 1
                        Next
                    End If
                    '@@COLUMNVALUE::Segment1@@
                End If
                If rCol.ColType = RDARenderColumn.Type.Calc Then
                    ' The parentheses make the negation apply to the whole calc expression.
                    strCalcFormulaSwitchSign = "(" & strCalcFormula & ") * -1"
                Else
                    strCalcFormulaSwitchSign = strCalcFormula & " * -1"
                End If

                If rCol.ColType = RDARenderColumn.Type.Calc Then
                    ' Only calc columns are wrapped, so an error in the calculation shows as 0
                    ' instead of an Excel error value.
                    strCalcFormula = "IFERROR(" & strCalcFormula & ", 0)"
                    strCalcFormulaSwitchSign = "IFERROR(" & strCalcFormulaSwitchSign & ", 0)"
                End If

                'assure leading equal sign
                strCalcFormula = IIf(Left(strCalcFormula, 1) <> "=", "=", "") & strCalcFormula
                strCalcFormulaSwitchSign = IIf(Left(strCalcFormulaSwitchSign, 1) <> "=", "=", "") & strCalcFormulaSwitchSign

                Dim lngActRow As Integer = DataStartRow
                Dim blnCurColIsVariance As Boolean = False
                Dim blnCurColUsesPercent As Boolean = False
                ' This is a rows x 1 array with lower bounds of 1, so lngRow (1..Rows.Length)
                ' indexes it directly. It matches the height of the target range written at the
                ' end.
                Dim arrFormulaR1C1Values As System.Array = Array.CreateInstance(GetType(Object), {mobjRST.Rows.Length, 1}, {1, 1})
                Dim lngRow As Integer = 0


                For Each rst As RowSetRowBase In mobjRST.Rows
                    lngRow = lngRow + 1
                    blnCurColIsVariance = False
                    ' Rows that are not RowSetDataRow keep vbEmpty, so their cells are written
                    ' blank.
                    arrFormulaR1C1Values(lngRow, 1) = vbEmpty
                    If TypeOf rst Is RowSetDataRow Then
                        If rCol.NativeColumnSetColumn IsNot Nothing AndAlso TypeOf rCol.NativeColumnSetColumn Is CalcColumn Then
                            If CType(rCol.NativeColumnSetColumn, CalcColumn).IsVariance Then
                                blnCurColIsVariance = True
                            End If
                            If CType(rCol.NativeColumnSetColumn, CalcColumn).CustomDefaultNumberFormat Like "*%*" Then
                                blnCurColUsesPercent = True
                            End If
                        End If
                        If rCol.ColType = RDARenderColumn.Type.Measure Then
                            Dim strCalcFormulaRow As String = ""
                            'we do not use a column formula for a measure column
                            If CType(rst, RowSetDataRow).SwitchSign Then
                                strCalcFormulaRow = strCalcFormulaSwitchSign
                            Else
                                strCalcFormulaRow = strCalcFormula
                            End If
                            ' Per-row order matters. DIMENSION placeholders for this row's
                            ' attribute column are resolved first, then IF and
                            ' DETAIL_ACCOUNTATTRIB placeholders. Any DIMENSION placeholder still
                            ' left is then dropped.
                            If mobjRenderCols.AccountAttributeColumn IsNot Nothing Then
                                strCalcFormulaRow = ReplaceDIMENSIONAttributePlaceHolders(strCalcFormulaRow, CType(rst, RowSetDataRow), "RC" & mobjRenderCols.AccountAttributeColumn.ColumnNumber)
                            End If
                            strCalcFormulaRow = ReplaceIFPlaceHolders(strCalcFormulaRow, CType(rst, RowSetDataRow))
                            strCalcFormulaRow = RemovePlaceHoldersOfTypeFromCalculation("DIMENSION", strCalcFormulaRow)
                            arrFormulaR1C1Values(lngRow, 1) = strCalcFormulaRow

                        ElseIf rCol.ColType = RDARenderColumn.Type.Calc Then
                            'for calc columns use the variance inclusive strCalcFormula
                            If blnCurColUsesPercent Then
                                arrFormulaR1C1Values(lngRow, 1) = strCalcFormula
                            ElseIf Not CType(rst, RowSetDataRow).SwitchSign AndAlso blnCurColIsVariance Then
                                'if its not switch sign use the -1 version of the column formula
                                arrFormulaR1C1Values(lngRow, 1) = strCalcFormulaSwitchSign
                            Else
                                arrFormulaR1C1Values(lngRow, 1) = strCalcFormula
                            End If
                        Else
                            Throw New Exception("Unexpected column type to render")
                        End If
                    End If
                    lngActRow = lngActRow + 1
                Next

                With mobjSheetTarget
                    ' The range height is Rows.Length starting at DataStartRow, so it lines up
                    ' one-to-one with the array. It is written in a single assignment.
                    With .Range(mobjSheetTarget.cells(DataStartRow, rCol.ColumnNumber), mobjSheetTarget.cells(DataStartRow + mobjRST.Rows.Length - 1, rCol.ColumnNumber))
                        .formular1c1 = arrFormulaR1C1Values
                    End With
                End With
            End If
        Next

        mobjWB.Application.ScreenUpdating = ScreenUpdateState
    End Sub


    Private Function GetParamR1C1(ByVal parameterName As String) As String
        ' The key must be upper-case to match LoadParamNamedRangeDetails. An unknown name throws
        ' KeyNotFoundException. The result is an absolute reference, for example R3C2.
        Dim tplParamR1C1 As Tuple(Of Integer, Integer, String) = mdictParamNamedRanges.Item(parameterName.ToUpper)

        Return "R" & tplParamR1C1.Item1 & "C" & tplParamR1C1.Item2
    End Function

    Private Function GetParamValue(ByVal parameterName As String) As String
        'returns parameter value
        Dim tplParamR1C1 As Tuple(Of Integer, Integer, String) = mdictParamNamedRanges.Item(parameterName.ToUpper)

        ' This is the cell value captured when the named ranges were loaded, not the current sheet
        ' value.
        Return tplParamR1C1.Item3
    End Function

    ''' <summary>
    ''' This function is generally used when rendering the report defintion for a page. It gets the named ranges from the sheet after the template has been inserted 
    ''' </summary>
    Private Sub LoadParamNamedRangeDetails()
        ' Positions are reloaded on every render, because the template insert can move the named
        ' ranges.
        mdictParamNamedRanges.Clear()
        For Each pnr As KeyValuePair(Of String, String) In mlstParameterNamedRanges
            Dim xRng As Object = mobjSheetTarget.Range(pnr.Key)
            ' Key is the sheet range name, and Value is the param name, stored upper-case. Two
            ' param names that differ only in case make Add throw.
            mdictParamNamedRanges.Add(pnr.Value.ToUpper, New Tuple(Of Integer, Integer, String)(xRng.Row, xRng.Column, xRng.Value))
        Next
    End Sub
    Private Sub RenderColumns()
        'this function renders columns but not the dimensions
        Dim intCount As Integer = 1

        For Each rCol As RDARenderColumn In mobjRenderCols.ColumnList
            RenderSingleColumn(rCol)
        Next
        ' After every column is rendered, the whole measure area is set to 0.
        mobjSheetTarget.Range(modExcel.GetXLCol(mobjRenderCols.FirstMeasureColumn.ColumnNumber) & DataStartRow & ":" & modExcel.GetXLCol(mobjRenderCols.LastMeasureColumn.ColumnNumber) & UsedRows).Value = 0
    End Sub
#End Region
End Class

Imports Microsoft.Office.Interop

Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Evdavia.HelperFunctions.FileHandlingFunctions
Imports Evdavia.Core.Errors
Imports Evdavia.DALFactory
Imports Evdavia.BOFactory
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core
Imports Evdavia.Publish.ExcelPublishCodeTarget
Imports Evdavia.Publish
Imports Sage.BI.Data
Imports Evdavia.Core.GenericLists

Partial Public Class RDAExcelReportRenderer

    'Generic helper function to handle those occasions where we need to render calculated rows but in "non-values" reports,
    'so we need to lookup the account values by referring back to the related account source column(s)

    Private Sub RenderCalculatedRowFormulae()

        Dim renderCol As RDARenderColumn

        Dim objStyle As StyleInfo = mobjReportDef.GroupDataBlockStyle
        Dim intSheetTargetRow As Integer
        Dim varitem As RowSetRowBase

        Dim strSafeFormula As String = ""
        Dim strFormula As String = ""
        Dim strFormulaXL As String = ""

        Dim strFormulaSubtotal As String = ""
        Dim strFormulaXLSubtotal As String = ""
        Dim strNumberFormat As String = ""

        Dim strVarianceOverwrite As String = ""

        Dim blnActualsOADC As Boolean = False
        Dim blnVariance As Boolean = False
        Dim blnDefaultPercent As Boolean = False

        Dim blnScreenUpdating As Boolean

        ' Screen updating is turned off while many cells are written, and the caller's setting is
        ' restored at the end.
        blnScreenUpdating = CBool(mobjWB.Application.ScreenUpdating)
        mobjWB.Application.ScreenUpdating = False

        intSheetTargetRow = CInt(Me.DataStartRow)


        For Each varitem In mobjRST.Rows
            If TypeOf varitem Is RowSetCalcRow Then
                strFormula = CType(varitem, RowSetCalcRow).Calculation
                'strNumberFormat is incorrect for this purpose ... and should be retired
                'this is why we are having problems with using this method for render expressions
                'but we should not go down this track since we are already in the legacy section of the code
                If Not CType(varitem, RowSetCalcRow).CustomDefaultNumberFormat Is Nothing Then
                    blnDefaultPercent = CType(varitem, RowSetCalcRow).CustomDefaultNumberFormat Like "*%*"
                End If


                For introwdetail = 0 To mobjRST.Rows.Length - 1
                    ' A row code wrapped in @ becomes an R1C1 reference with an absolute row and a
                    ' relative column, so each target cell reads the same column of the source
                    ' row. With DataStartRow 5, the row at index 2 becomes "R7C".
                    strFormula = strFormula.Replace("@" & mobjRST.Rows(introwdetail).RowCode & "@", "R" & CType(DataStartRow + introwdetail, String) & "C")
                Next introwdetail
                'now deal with the zero divide issue
                strFormula = "IFERROR(" & If(Left(strFormula, 1) = "=", Mid(strFormula, 2), strFormula) & ", 0)"
                strFormula = IIf(Left(strFormula, 1) <> "=", "=", "") & strFormula

                strSafeFormula = MINUSTOPLUS(strFormula)
                ' These per-row buffers must start empty so addresses from an earlier calc row are
                ' never written with this row's formula.
                strFormulaSubtotal = ""
                strVarianceOverwrite = ""
                strFormulaXL = ""

                For Each renderCol In mobjRenderCols.SubtotalledColumns

                    ' The flags are reset for each column so a previous column's classification
                    ' does not carry over.
                    blnVariance = False
                    blnActualsOADC = False

                    If TypeOf renderCol.NativeColumnSetColumn Is CalcColumn Then
                        If CType(renderCol.NativeColumnSetColumn, CalcColumn).IsVariance Then
                            blnVariance = True
                        ElseIf CType(renderCol.NativeColumnSetColumn, CalcColumn).CustomDefaultNumberFormat Like "*%*" Then
                            blnActualsOADC = True
                        End If
                    End If

                    If blnVariance Then
                        If blnDefaultPercent = False Then   'this is the standard case
                            'As a variance we need to retain the cell current values and not
                            'overwrite these with the source account value - but for calc
                            'row we need to reset the value for any variance column in this block
                            If Not strVarianceOverwrite = "" Then
                                ' Addresses are joined with the locale's range separator, so one
                                ' Range assignment writes every collected cell at once, for
                                ' example "D7,F7".
                                strVarianceOverwrite = strVarianceOverwrite & LanguageSpecifics.GetRangeSeparator()
                            End If
                            strVarianceOverwrite = strVarianceOverwrite & GetXLCol(renderCol.ColumnNumber) & intSheetTargetRow
                        Else
                            ' For a row whose default format contains %, variance cells are
                            ' cleared instead of receiving a formula.
                            mobjSheetTarget.Cells(intSheetTargetRow, renderCol.ColumnNumber).Clear


                        End If
                    ElseIf blnActualsOADC Then

                        'pick actuals which has a similar custom number format descriptor
                        'most likely actual profit ( account ) and actual profit/turnover % ( column )
                        'this should handle the collapsing of lines

                        'In a 1 line per block report, typically the custom number format descriptor will contain
                        'a % (column) or  CUSTOMCOL (account)
                        'these could be partially defined in the account design level or in the report itself

                        strFormulaXLSubtotal = renderCol.ValueCalc

                        strNumberFormat = renderCol.CustomNumberFormat

                        'strFormulaXLSubtotal is a partial formula only - there will be up to n columns selected per rendered group
                        'this means if there are 2 columns, it will be this expression grouped to form a full formula

                        'column names in the expression are replaced with references to the columns of the same group
                        strFormulaXLSubtotal = "IFERROR(" & If(Left(strFormulaXLSubtotal, 1) = "=", Mid(strFormulaXLSubtotal, 2), strFormulaXLSubtotal) & ", 0)"

                        For Each renderCol2 In mobjRenderCols.ColumnList
                            If renderCol2 Is renderCol Then Continue For


                            If renderCol2.NativeColumnSetColumn Is Nothing Then Continue For

                            If Not renderCol2.GroupSuffix = renderCol.GroupSuffix Then Continue For

                            ' A column name plus the group suffix becomes "RC<n>", meaning the
                            ' same row at an absolute column. For a column "Actual" with suffix
                            ' "_1" at column 4, "Actual_1" becomes "RC4". Only columns in the same
                            ' group are substituted.
                            strFormulaXLSubtotal = strFormulaXLSubtotal.Replace(renderCol2.NativeColumnSetColumn.Name & renderCol.GroupSuffix, "RC" & renderCol2.ColumnNumber)


                        Next renderCol2


                        strFormulaXLSubtotal = "=" & strFormulaXLSubtotal

                        If Not blnDefaultPercent Then
                            If Not strFormulaXL = "" Then
                                strFormulaXL = strFormulaXL & LanguageSpecifics.GetRangeSeparator()
                            End If
                            strFormulaXL = strFormulaXL & GetXLCol(renderCol.ColumnNumber) & intSheetTargetRow
                        Else
                            mobjSheetTarget.Cells(intSheetTargetRow, renderCol.ColumnNumber).Clear


                        End If
                    Else
                        If Not strFormulaSubtotal = "" Then
                            strFormulaSubtotal = strFormulaSubtotal & LanguageSpecifics.GetRangeSeparator()
                        End If
                        strFormulaSubtotal = strFormulaSubtotal & GetXLCol(renderCol.ColumnNumber) & intSheetTargetRow

                    End If

                    'Rule - if String exceeds 190 then reset

                    If Len(strFormulaSubtotal) > 190 Then

                        Try
                            mobjSheetTarget.Range(strFormulaSubtotal).FormulaR1C1 = strFormula
                        Catch oError As Exception
                            ' If Excel rejects the formula, the cells show the error text and
                            ' rendering carries on with the next batch.
                            mobjSheetTarget.Range(strFormulaSubtotal).Value = "ERROR in Formula : " & strFormula
                        End Try

                        strFormulaSubtotal = ""

                    End If

                    If Len(strVarianceOverwrite) > 190 Then

                        Try
                            ' Variance cells receive the MINUSTOPLUS form of the row formula
                            ' instead of strFormula.
                            mobjSheetTarget.Range(strVarianceOverwrite).FormulaR1C1 = strSafeFormula
                        Catch oError As Exception
                            mobjSheetTarget.Range(strVarianceOverwrite).Value = "ERROR in Formula : " & strSafeFormula
                        End Try

                        strVarianceOverwrite = ""
                    End If


                    ' A percent cell is written before the next column, because its formula and
                    ' number format are its own column's and refer to that column's group.
                    If Not strFormulaXL = "" Then

                        Try
                            mobjSheetTarget.Range(strFormulaXL).FormulaR1C1 = strFormulaXLSubtotal
                            ' If applying the number format fails, the error is ignored and the
                            ' formula that was already written stays in place.
                            Try
                                If Not String.IsNullOrEmpty(strNumberFormat) Then
                                    Dim objStyleInfo As New StyleInfo
                                    objStyleInfo.Format = strNumberFormat

                                    RenderDisplayStyle(mobjWB, mobjSheetTarget.Range(strFormulaXL), objStyleInfo)

                                End If
                            Catch ex As Exception

                            End Try
                        Catch oError As Exception
                            mobjSheetTarget.Range(strFormulaXL).Value = "ERROR in Formula : " & strFormulaXLSubtotal
                        End Try

                        strFormulaXL = ""
                    End If
                Next renderCol


                ' Addresses still pending below the length limit are written once all columns of
                ' the row have been processed.
                If Not strFormulaSubtotal = "" Then
                    'we are going to overwrite the data cell with the formula
                    Try
                        mobjSheetTarget.Range(strFormulaSubtotal).FormulaR1C1 = strFormula
                    Catch oError As Exception
                        mobjSheetTarget.Range(strFormulaSubtotal).Value = "ERROR in Formula : " & strFormula

                    End Try
                    strFormulaSubtotal = ""
                End If

                If Not strVarianceOverwrite = "" Then
                    'we are going to overwrite the data cell with the formula
                    Try
                        mobjSheetTarget.Range(strVarianceOverwrite).FormulaR1C1 = strSafeFormula
                    Catch oError As Exception
                        mobjSheetTarget.Range(strVarianceOverwrite).Value = "ERROR in Formula : " & strSafeFormula

                    End Try
                    strVarianceOverwrite = ""
                End If


                ' Percent cells are written in the column loop, each with its own column's formula
                ' and number format, so none are pending here.
                If Not strFormulaXL = "" Then

                    Try
                        mobjSheetTarget.Range(strFormulaXL).FormulaR1C1 = strFormulaXLSubtotal
                        ' If applying the number format fails, the error is ignored and the
                        ' formula that was already written stays in place.
                        Try
                            If Not String.IsNullOrEmpty(strNumberFormat) Then
                                Dim objStyleInfo As New StyleInfo
                                objStyleInfo.Format = strNumberFormat

                                RenderDisplayStyle(mobjWB, mobjSheetTarget.Range(strFormulaXL), objStyleInfo)

                            End If
                        Catch ex As Exception

                        End Try
                    Catch oError As Exception
                        mobjSheetTarget.Range(strFormulaXL).Value = "ERROR in Formula : " & strFormulaXLSubtotal
                    End Try

                    strFormulaXL = ""
                End If


            End If

            ' The sheet row advances for every row, not only calc rows, so it stays equal to
            ' DataStartRow plus the row's index. This matches the references built above.
            intSheetTargetRow = intSheetTargetRow + 1
        Next varitem

        mobjWB.Application.ScreenUpdating = blnScreenUpdating

    End Sub
#Region "GetAccountAttributesDictionaryFromAccountDetailsArray"
    ''' <summary>
    ''' This function return the Account attributes Dictionary from the account details array
    ''' </summary>
    ''' <param name="accountDetailsArray">String()</param>
    ''' <returns>Dictionary(Of String,String)</returns>
    ''' <remarks></remarks>
    Private Function GetAccountAttributesDictionaryFromAccountDetailsArray(ByVal accountDetailsArray() As String)
        ' Returns Nothing for a null or empty array.
        Dim lobjAccountAttribute As System.Collections.Generic.Dictionary(Of String, String)

        lobjAccountAttribute = Nothing

        If accountDetailsArray IsNot Nothing AndAlso accountDetailsArray.Length > 0 Then

            'as up to 0-100 groups are put into the row header in the format
            'Attribute1:Group1:Attribute2:Group2, etc, we need to handle the case where there are more than 0
            'Here lets set up a dictionary that holds all the name value pairs

            lobjAccountAttribute = New System.Collections.Generic.Dictionary(Of String, String)

            'skip the leading base items
            If accountDetailsArray IsNot Nothing AndAlso (accountDetailsArray.Length - 3) Mod 2 = 0 Then
                ' The first three elements are skipped and the rest are read as name/value pairs.
                ' A length of 7 yields pairs (3,4) and (5,6). If the count after the first three
                ' is odd, or the array is shorter than 4, the dictionary is left empty. A
                ' duplicate name makes Add throw.
                For i = 3 To UBound(accountDetailsArray, 1) Step 2
                    lobjAccountAttribute.Add(accountDetailsArray(i), accountDetailsArray(i + 1))
                Next
            End If
        End If
        Return lobjAccountAttribute
    End Function
#End Region

End Class

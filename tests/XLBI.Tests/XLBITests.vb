Imports System.IO
Imports Evdavia.XLBI
Imports Xunit
Imports Excel = Microsoft.Office.Interop.Excel

Public Class XLBITests
    ''' <summary>
    ''' Each call starts a separate Excel instance with one new workbook.
    ''' </summary>
    Private Shared Function NewBook() As Excel.Workbook
        Return New Excel.Application().Workbooks.Add()
    End Function

    <Fact>
    Public Sub RowSetIsSavedToAWorkbookFileAndLoadedBackWithItsRows()
        ' A unique temp file, deleted in the Finally block even when an assertion fails.
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "rowset-" & Guid.NewGuid.ToString & ".xlsx")
        Dim book = NewBook()
        Dim rs As RowSet = New RowSetManager(book).GetNewRowSet("Income")
        rs.AddRow(New RowSetTextRow("Income"))
        rs.AddRow(New RowSetDataRow("Sales", "4???", RowSetDataRow.DataLinkTypes.rule, "") With {.RowCode = "S"})
        ' An attribute link keeps its attribute column name, Region, as DataLinkTypeName.
        ' SwitchSign and Hidden are flags that must survive the round trip.
        rs.AddRow(New RowSetDataRow("North", "N", RowSetDataRow.DataLinkTypes.attribute, "Region") With {.RowCode = "N", .SwitchSign = True, .Hidden = True})
        rs.AddRow(New RowSetCalcRow("Total", "(@S@ + @N@) * 2") With {.RowCode = "T", .CustomDefaultNumberFormat = "0.00"})
        ' The row set goes into the workbook, then the workbook goes to disk and is closed, so
        ' everything read below comes from the file.
        rs.SaveToWorkbook(book)
        book.SaveAs(strFile)
        book.Close()
        Try
            ' A new Excel instance opens the saved file, so the rows are read back from disk.
            Dim reopened = New Excel.Application().Workbooks.Open(strFile)
            Dim manager As New RowSetManager(reopened)
            Assert.Equal({"Income"}, manager.GetRowsetNameList())
            ' The lower-case name still finds Income, so row set names are matched regardless of
            ' case.
            Dim rows = manager.GetExistingRowset("income").Rows
            Assert.Equal(4, rows.Length)
            Assert.Equal("Income", CType(rows(0), RowSetTextRow).Text)
            Dim north = CType(rows(2), RowSetDataRow)
            Assert.Equal({"N", "Region", "N"}, {north.DataLink, north.DataLinkTypeName, north.RowCode})
            Assert.Equal(RowSetDataRow.DataLinkTypes.attribute, north.DataLinkType)
            Assert.True(north.SwitchSign AndAlso north.Hidden)
            Assert.Equal(RowSetDataRow.DataLinkTypes.rule, CType(rows(1), RowSetDataRow).DataLinkType)
            Dim total = CType(rows(3), RowSetCalcRow)
            Assert.Equal({"(@S@ + @N@) * 2", "0.00"}, {total.Calculation, total.CustomDefaultNumberFormat})
            ' Row IDs are stored with the rows and kept on load.
            Assert.Equal(rs.Rows(0).ID, rows(0).ID)
        Finally
            File.Delete(strFile)
        End Try
    End Sub

    <Fact>
    Public Sub RowSetsAreCopiedAndDeletedInTheWorkbook()
        Dim book = NewBook()
        Dim manager As New RowSetManager(book)
        Dim rs = manager.GetNewRowSet("Income")
        rs.AddRow(New RowSetTextRow("Income"))
        rs.SaveToWorkbook(book)
        rs.SaveToWorkbook(book)
        manager.CopyRowSet("Income", "Copy").SaveToWorkbook(book)
        ' A copy to a name that differs only in case from the existing Copy is refused with an
        ' Exception.
        Assert.Throws(Of Exception)(Function() manager.CopyRowSet("Income", "copy"))
        manager.DeleteRowSet("Income")
        Assert.Equal({"Copy"}, manager.GetRowsetNameList())
        Assert.Single(manager.GetExistingRowset("Copy").Rows)
        ' Deleting a row set that no longer exists throws.
        Assert.Throws(Of Exception)(Sub() manager.DeleteRowSet("Income"))
    End Sub

    <Fact>
    Public Sub RowsUsedByTheReportLayoutsOfTheirRowSetAreFound()
        Dim book = NewBook()
        Dim rs = New RowSetManager(book).GetNewRowSet("Income")
        Dim sales As New RowSetDataRow("Sales", "4???", RowSetDataRow.DataLinkTypes.rule, "")
        Dim costs As New RowSetDataRow("Costs", "5???", RowSetDataRow.DataLinkTypes.rule, "")
        rs.AddRow(sales)
        rs.AddRow(costs)
        rs.SaveToWorkbook(book)
        ' A layout's id is BASE_ID, a pipe and the layout name. Its items list row IDs with a
        ' type, and its vertical group-by column names the row set it uses. {0} is the layout name
        ' and {1} the row set.
        Dim report = "<report id=""" & ReportDefinition.BASE_ID & "|{0}"" name=""{0}""><customgrouporder><item id=""" & costs.ID & """ type=""spacer"" />" &
                     "<item id=""" & sales.ID & """ type=""normal"" /></customgrouporder><verticalgroupbycolumns><column name=""{1}"" /></verticalgroupbycolumns></report>"
        ' The name is escaped for XML here and reads back as P&L.
        book.CustomXMLParts.Add(String.Format(report, "P&amp;L", "Income"))
        ' This layout groups by another row set, Expenses, so its items do not count for Income.
        book.CustomXMLParts.Add(String.Format(report, "Other", "Expenses"))

        Dim loaded = New RowSetManager(book).GetExistingRowset("Income")
        ' Sales is a normal item in P&L. Costs appears in P&L only as a spacer and otherwise only
        ' in the other row set's layout, and it counts as unused.
        Assert.Equal({"P&L"}, loaded.GetReportLayoutsUsingRow(loaded.Rows(0)))
        Assert.False(loaded.IsRowUsedInAnyReport(loaded.Rows(1)))
    End Sub

    <Fact>
    Public Sub CalculationRowsAreParsedAndBadCalculationsRefused()
        Dim rs = New RowSetManager(NewBook()).GetNewRowSet("Income")
        rs.AddRow(New RowSetTextRow("Heading") With {.RowCode = "H"})
        rs.AddRow(New RowSetDataRow("Sales", "4???", RowSetDataRow.DataLinkTypes.rule, "") With {.RowCode = "S"})
        rs.AddRow(New RowSetDataRow("Costs", "5???", RowSetDataRow.DataLinkTypes.rule, "") With {.RowCode = "C"})
        Dim total As New RowSetCalcRow("Total", "@S@ - @C@") With {.RowCode = "T"}
        rs.AddRow(total)

        ' Codes of data and calc rows, including the calc row's own T, are valid groups, along
        ' with numbers, brackets and the four operators.
        Assert.True(rs.ParseCalculation("(@S@ - @C@) / 1.5 + @T@").Success)
        total.Calculation = "@S@ + @C@"
        Assert.Equal("@S@ + @C@", total.Calculation)

        ' A refused calculation throws and keeps the previous value. # and the comma are invalid
        ' characters. H belongs to a text row and X to no row, so both are invalid groups.
        Dim ex = Assert.Throws(Of GroupCalculationInvalidException)(Sub() total.Calculation = "@S@ + @H@ # @X@, 2")
        Assert.Contains("Invalid character(s) #, [,]", ex.Message)
        Assert.Contains("Invalid group(s) @H@, @X@", ex.Message)
        Assert.Equal("@S@ + @C@", total.Calculation)
        ' Missing brackets are counted. One ( too many needs 1 closing bracket; two ) with no (
        ' need 2 opening brackets.
        Assert.Contains("Missing 1 closing bracket(s)", Assert.Throws(Of GroupCalculationInvalidException)(Sub() total.Calculation = "((@S@ + @C@) * 2").Message)
        Assert.Contains("Missing 2 opening bracket(s)", Assert.Throws(Of GroupCalculationInvalidException)(Sub() total.Calculation = "@S@) + @C@)").Message)
        ' Two operators in a row, or two groups with no operator between them, pass the character
        ' and bracket checks but fail as an invalid calculation.
        Assert.Contains("Invalid calculation", Assert.Throws(Of GroupCalculationInvalidException)(Sub() total.Calculation = "@S@ + * @C@").Message)
        Assert.Contains("Invalid calculation", Assert.Throws(Of GroupCalculationInvalidException)(Sub() total.Calculation = "@S@ @C@").Message)
        Assert.False(rs.ParseCalculation("").Success)

        rs.AddRow(New RowSetCalcRow("Double", "@T@ * 2") With {.RowCode = "D"})
        ' Total cannot be deleted while Double's calculation refers to its code T.
        Assert.Throws(Of Exception)(Sub() rs.DeleteRow(total))
        ' Rows(2) is Costs. Deleting it leaves the heading, Sales, Total and Double.
        rs.DeleteRow(rs.Rows(2))
        Assert.Equal(4, rs.Rows.Length)
    End Sub

    <Fact>
    Public Sub LicenceCheckRefusesAWorkbookWithoutALicenceName()
        Dim book = NewBook()
        ' A new workbook has none of the names the check needs, so the check fails and the
        ' asserting form throws.
        Assert.False(SecurityChecker.IsGenieAllowedForWorkbook(book))
        Assert.Throws(Of GenieWorkbookNotLicensedException)(Sub() SecurityChecker.AssertGenieAllowedForWorkbook(book))
        ' Adding this name alone, and then the second one, is still not enough to pass the check.
        book.Names.Add("ENG_BI_LBI", "key")
        Assert.False(SecurityChecker.IsGenieAllowedForWorkbook(book))
        book.Names.Add("ENG_BI_TLA2", "88;77;66")
        Assert.False(SecurityChecker.IsGenieAllowedForWorkbook(book))
    End Sub

    <Fact>
    Public Sub StyleDetailIsReadFromTheStyleTextAndWrittenBack()
        ' Style texts are Key:Value pairs separated by semicolons. The colour has a leading space,
        ' and the alignment uses the spelling centre.
        Dim style As New StyleInfo With {.Font = "Name:Arial;Size:10;FontStyle:Bold", .BackColor = " #FF8000", .Border = "TOPWEIGHT:THICK;LEFTWEIGHT:thin;TOPLINESTYLE:x", .HAlign = "centre"}
        Dim detail As New StyleInfoDetail(style)
        Assert.Equal({"Arial", "10"}, {detail.FontFamily, detail.FontSize})
        Assert.Equal(Drawing.FontStyle.Bold, detail.FontStyle)
        ' #FF8000 is read as hex, giving red 255, green 128 and blue 0.
        Assert.Equal({255, 128, 0}, {CInt(detail.BackColor.R), CInt(detail.BackColor.G), CInt(detail.BackColor.B)})
        ' A weight is read whatever its case, so thin becomes Thin. A side with no weight entry,
        ' such as the right, is None, and a line style entry does not change the weight.
        Assert.Equal({StyleInfoDetail.Border.Thick, StyleInfoDetail.Border.Thin, StyleInfoDetail.Border.None}, {detail.TopBorder, detail.LeftBorder, detail.RightBorder})
        Assert.Equal(StyleInfoDetail.HAlign.Centre, detail.TextHAlign)
        Assert.Null(detail.TextVAlign)

        ' Each change rewrites the detail's entry in the style text. Size is replaced in place, a
        ' new border entry is appended, existing weights are written back in upper case, and a
        ' cleared alignment becomes an empty string.
        detail.FontSize = "12"
        detail.BottomBorder = StyleInfoDetail.Border.Thin
        detail.TextHAlign = Nothing
        Assert.Equal("Name:Arial;Size:12;FontStyle:Bold", style.Font)
        Assert.Equal("TOPWEIGHT:THICK;LEFTWEIGHT:THIN;TOPLINESTYLE:x;BOTTOMWEIGHT:THIN", style.Border)
        Assert.Equal("", style.HAlign)

        ' The detail refuses a style whose horizontal alignment is not one of its enum names, such
        ' as center.
        Assert.Throws(Of ArgumentException)(Sub() detail.StyleInfoSimple = New StyleInfo With {.HAlign = "center"})
    End Sub

    <Fact>
    Public Sub LookupDefinitionTextIsRead()
        ' The parser ignores keys it does not know, such as Other.
        Dim d As New ParameterLookupDefinition("Type:MultiValueSelect;DataSource:Items;DataSourceOnSelectValueColumn:Code;DataSourceOnSelectDisplayColumn:Name;Other:x")
        Assert.Equal(ParameterLookup.LookupTypes.MultiValueSelect, d.Type)
        Assert.Equal({"Items", "Code", "Name"}, {d.DataSourceName, d.DataSourceOnSelectValueColumn, d.DataSourceOnSelectDisplayColumn})
        ' The lower-case type key and value still give ReportingTreeUnitSelect, while this text
        ' yields an empty data source name.
        d = New ParameterLookupDefinition("type:reportingtreeunitselect;datasource:Items")
        Assert.Equal({ParameterLookup.LookupTypes.ReportingTreeUnitSelect.ToString, ""}, {d.Type.ToString, d.DataSourceName})
        ' Text without any Key:Value pair gives NOTSPECIFIED.
        Assert.Equal(ParameterLookup.LookupTypes.NOTSPECIFIED, New ParameterLookupDefinition("MultiValueSelect").Type)
    End Sub
End Class

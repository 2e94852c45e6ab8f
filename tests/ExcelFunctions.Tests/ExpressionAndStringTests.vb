Imports System.IO
Imports Sage.BI.ExcelFunctions
Imports Xunit

Public Class GLLinkExpressionTests

    ''' <summary>Each operand's value, by its text as written; the operands a link names are added or taken away.</summary>
    Private Shared Function Sum(ByVal link As String, ByVal values As Dictionary(Of String, Double)) As Double
        Return New GLLinkExpression(link).Evaluate(Function(op) values(op.Text.Trim()))
    End Function

    <Fact>
    Public Sub RangesNumbersAndBracketsAreAddedAndTakenAway()
        Dim values As New Dictionary(Of String, Double) From {{"1000:1999", 50}, {"2500", 7}, {"3000", 2}, {"1000", 10}, {"2000", 4}}
        Assert.Equal(55.0, Sum("(1000:1999 + 2500) - 3000", values))
        Assert.Equal(7.0, Sum("(1000 + 2000) - 2500", values))
        Assert.Equal(4.0, Sum("1000 - 2000 - 3000", values))
        ' A group after a nested group ends at its own ")", and a link may start and end with different groups.
        Assert.Equal(-13.0, Sum("-(1000 + (2000 + 3000) + 2500) + 1000", values))
        Assert.Equal(5.0, Sum("(1000 + 2000) - (2500 + 3000)", values))
    End Sub

    <Fact>
    Public Sub BadLinksAreRefusedWithTheirReason()
        Assert.Equal(Parser.ParseResult.InvalidBrackets, New GLLinkExpression("1000 + (2000").ParseResult)
        ' A comma straight after a number is part of that number, so two numbers stand with no operator between them.
        Assert.Equal(Parser.ParseResult.InvalidExpression, New GLLinkExpression("1000, 2000").ParseResult)
        Dim bad As New GLLinkExpression("1000 # 2000")
        Assert.False(bad.IsValid)
        Assert.Throws(Of Exception)(Function() bad.Evaluate(Function(op) 1))
    End Sub

    <Fact>
    Public Sub ARangeMatchesTheAccountsBetweenItsEnds()
        Dim range As New GLAccountRange("", "1000", "1999")
        Assert.True(range.IsMatch("1500"))
        Assert.False(range.IsMatch("2000"))
        Assert.Equal("1000 TO 1999", range.UsageString)
    End Sub
End Class

Public Class LocalisationTests

    <Fact>
    Public Sub TheStringTableReadsItsCsvFileAndFillsPlaceholders()
        Dim file = Path.GetTempFileName()
        Try
            IO.File.WriteAllText(file, "GREETING,""Hello, %1 and %2""" & vbCrLf & "QUOTE,""say """"hi""""""" & vbCrLf & "LINES,one\ntwo" & vbCrLf & "LONELY" & vbCrLf &
                              "START,""""""%1"""" not found""" & vbCrLf & "TEN,""%1-%10""" & vbCrLf & "lines,one\ntwo" & vbCrLf)
            Dim strings = New StringResourceLoader().GetStringsFromCSVResourceFile(file)
            Assert.Equal(6, strings.Count)
            StringResourceTable.Load("xx", strings)
            Assert.Equal("Hello, Ann and Bob", StringResourceTable.GetStringByResourceID("greeting", "Ann", "Bob"))
            Assert.Equal("say ""hi""", StringResourceTable.GetStringByResourceID("QUOTE"))
            Assert.Equal("one" & vbLf & "two", StringResourceTable.GetStringByResourceID("LINES"))
            ' A value may start with a quote, a tenth placeholder is read whole, and a key may repeat.
            Assert.Equal("""x"" not found", StringResourceTable.GetStringByResourceID("START", "x"))
            Assert.Equal("a-j", StringResourceTable.GetStringByResourceID("TEN", "a", "b", "c", "d", "e", "f", "g", "h", "i", "j"))
            ' Loading a table drops the strings of the one before.
            Assert.Equal("MISSING RESOURCE: LABEL_EXCEL_ADDINSMENU_RDA_TITLE", StringResourceTable.GetStringByResourceID("LABEL_EXCEL_ADDINSMENU_RDA_TITLE"))
        Finally
            IO.File.Delete(file)
            StringResourceTable.Load("en", New StringResourceLoader().GetStringsFromCSVResourceFile(Host.DefaultStrings))
        End Try
    End Sub
End Class

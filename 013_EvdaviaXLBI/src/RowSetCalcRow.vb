' Holds a row whose value comes from a calculation over other rows' codes. When Calculation is
' assigned, it raises an event that lets the owning row set parse the new text. If the returned
' result failed, it throws an exception whose message groups the parse errors by kind, and the
' stored calculation is left unchanged.
Option Explicit On

Public Class RowSetCalcRow
    Inherits RowSetRowBase
    Private mstrCalc As String
    Public Sub New(text As String, calculation As String)
        MyBase.New()
        Me.Text = text
        Me.Calculation = calculation
        ' RowCode starts out equal to the ID; loading from XML then replaces it with the saved
        ' code.
        Me.RowCode = Me.ID
    End Sub

    ''' <summary>
    ''' The handler fills parseResult ByRef; if there is no handler, the result stays Nothing and
    ''' any value is accepted.
    ''' </summary>
    Friend Event BeforeSettingCalc_Parse(calc As String, ByRef parseResult As ExpressionParser.ParseResult)
    Public Property Text As String
    Public Property Calculation As String
        Get
            Return mstrCalc
        End Get
        Set(value As String)

            Dim objParseResult As ExpressionParser.ParseResult = Nothing
            RaiseEvent BeforeSettingCalc_Parse(value, objParseResult)

            If objParseResult IsNot Nothing AndAlso Not objParseResult.Success Then

                Dim strMesgFull As String = ""
                Dim strMesgInvalidChars As String = ""
                Dim strMesgInvalidGroups As String = ""
                Dim strMesgInvalidGeneric As String = ""
                Dim strMesgOpeningBrackets As String = ""
                Dim strMesgClosingBrackets As String = ""

                For Each objParseError In objParseResult.Errors
                    If objParseError.Type = Evdavia.XLBI.ExpressionParser.ParseError.ErrorType.InvalidCharacter Then
                        ' A comma is wrapped as [,] so that it stays readable inside the
                        ' comma-separated list of characters.
                        If objParseError.ErrorData = "," Then
                            BuildParseErrorString(strMesgInvalidChars, LangResource.GetResValue("DALBENO_CALCGROUP_INVALID_CHARACTERS", "Invalid character(s) "), "[" & objParseError.ErrorData & "]")
                        Else
                            BuildParseErrorString(strMesgInvalidChars, LangResource.GetResValue("DALBENO_CALCGROUP_INVALID_CHARACTERS", "Invalid character(s) "), objParseError.ErrorData)
                        End If
                    End If

                    If objParseError.Type = Evdavia.XLBI.ExpressionParser.ParseError.ErrorType.InvalidOperand Then
                        BuildParseErrorString(strMesgInvalidGroups, LangResource.GetResValue("DALBENO_CALCGROUP_INVALID_GROUPS", "Invalid group(s) "), objParseError.ErrorData)
                    End If

                    If objParseError.Type = Evdavia.XLBI.ExpressionParser.ParseError.ErrorType.MissingOperand Or objParseError.Type = Evdavia.XLBI.ExpressionParser.ParseError.ErrorType.InvalidExpression Then
                        ' Missing-operand and invalid-expression errors share one message, so
                        ' repeats do not add text.
                        strMesgInvalidGeneric = LangResource.GetResValue("DALBENO_CALCGROUP_INVALID_CALCULATION", "Invalid calculation")
                    End If

                    If objParseError.Type = Evdavia.XLBI.ExpressionParser.ParseError.ErrorType.MissingClosingBrackets Then
                        ' Each missing-bracket message is overwritten, so only the last error of
                        ' that kind is reported.
                        strMesgClosingBrackets = String.Format(LangResource.GetResValue("DALBENO_CALCGROUP_MISSING_CLOSING_BRACKETS", "Missing {0} closing bracket(s)"), objParseError.ErrorData)
                    End If

                    If objParseError.Type = Evdavia.XLBI.ExpressionParser.ParseError.ErrorType.MissingOpeningBrackets Then
                        strMesgOpeningBrackets = String.Format(LangResource.GetResValue("DALBENO_CALCGROUP_MISSING_OPENING_BRACKETS", "Missing {0} opening bracket(s)"), objParseError.ErrorData)
                    End If

                Next

                ' The sections are joined with blank lines in a fixed order, and empty sections
                ' still add their line breaks.
                strMesgFull &= strMesgInvalidGeneric & ControlChars.CrLf & ControlChars.CrLf
                strMesgFull &= strMesgInvalidChars & ControlChars.CrLf & ControlChars.CrLf
                strMesgFull &= strMesgInvalidGroups & ControlChars.CrLf & ControlChars.CrLf
                strMesgFull &= strMesgOpeningBrackets & ControlChars.CrLf & ControlChars.CrLf
                strMesgFull &= strMesgClosingBrackets

                Throw New GroupCalculationInvalidException(strMesgFull)

            End If

            ' Reached only when no handler reported a failure.
            mstrCalc = value
        End Set
    End Property

    ''' <summary>
    ''' The prefix is added only for the first chunk, and later chunks follow a comma: "" + "x"
    ''' gives "Invalid character(s) x", then + "y" gives "Invalid character(s) x, y".
    ''' </summary>
    Private Sub BuildParseErrorString(ByRef errorString As String, fixedBeginChunk As String, errorChunkToAdd As String)
        If errorString = "" Then
            errorString = fixedBeginChunk
        Else
            errorString &= ", "
        End If
        errorString &= errorChunkToAdd

    End Sub

    Public Property HandleDivByZero As Boolean
    Public Property SwitchSign As Boolean
    Public Property CustomDefaultNumberFormat As String
End Class

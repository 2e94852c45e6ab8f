Namespace Sage.BI.ExcelFunctions.Financial.GLYear
    ''' <summary>
    ''' A token of a GLYear expression, as its Tokens list tries each one in turn.
    ''' </summary>
    Friend Interface IToken
        Function Match(ByRef pos As Integer, ByRef chars() As Char, ByRef instanceifmatch As IToken, ByRef toadvancebyiffound As Integer) As Boolean
        ReadOnly Property TokenString() As String
        ReadOnly Property TokenStartPosition() As Integer
        ReadOnly Property TokenEndPosition() As Integer
    End Interface
End Namespace

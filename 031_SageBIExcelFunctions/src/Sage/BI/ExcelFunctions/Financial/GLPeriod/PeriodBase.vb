' Empty marker base that lets the parser pick out period tokens from all other tokens by type.
Option Explicit On
Option Infer Off
Namespace Sage.BI.ExcelFunctions.Financial.GLPeriod
    Public MustInherit Class PeriodBase

    End Class
End Namespace

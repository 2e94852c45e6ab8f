Namespace Sage.BI.ExcelFunctions.Financial.GLYear
End Namespace

// Stand-in for Excel: the enumerations that the code passes (values as in Excel).
namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// Several enums here list only some of Excel's members, at Excel's values: XlDirection has
    /// xlDown but no xlUp, xlToLeft or xlToRight.
    /// </summary>
    public enum XlFileFormat
    {
        xlWorkbookNormal = -4143,
        xlHtml = 44,
        xlWebArchive = 45,
        xlOpenXMLWorkbook = 51,
        xlOpenXMLWorkbookMacroEnabled = 52,
        xlExcel12 = 50,
        xlOpenXMLTemplateMacroEnabled = 53,
        xlOpenXMLTemplate = 54,
        xlOpenXMLAddIn = 55,
        xlExcel8 = 56,
        xlWorkbookDefault = 51
    }

    public enum XlCalculation
    {
        xlCalculationAutomatic = -4105,
        xlCalculationManual = -4135,
        xlCalculationSemiautomatic = 2
    }

    public enum XlFixedFormatType { xlTypePDF = 0, xlTypeXPS = 1 }

    public enum XlFixedFormatQuality { xlQualityStandard = 0, xlQualityMinimum = 1 }

    public enum XlSourceType { xlSourceWorkbook = 0, xlSourceSheet = 1, xlSourcePrintArea = 2, xlSourceRange = 4 }

    public enum XlHtmlType { xlHtmlStatic = 0 }

    public enum XlSheetVisibility { xlSheetVisible = -1, xlSheetHidden = 0, xlSheetVeryHidden = 2 }

    public enum XlApplicationInternational { xlDecimalSeparator = 3, xlListSeparator = 5 }

    public enum XlListObjectSourceType { xlSrcRange = 1 }

    public enum XlYesNoGuess { xlGuess = 0, xlYes = 1, xlNo = 2 }

    public enum XlLineStyle { xlContinuous = 1 }

    public enum XlBorderWeight { xlThin = 2 }

    public enum XlPivotTableSourceType { xlDatabase = 1 }

    public enum XlPivotFieldOrientation { xlPageField = 3 }

    public enum XlDirection { xlDown = -4121 }

    public enum XlInsertShiftDirection { xlShiftToRight = -4161, xlShiftDown = -4121 }
}

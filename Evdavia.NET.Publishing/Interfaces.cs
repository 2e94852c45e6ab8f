namespace Evdavia.NET.Publishing.Interfaces
{
    /// <summary>The one set of output formats (005's file and FTP publishers and 009's file output screen point at it).</summary>
    public enum eFileFormat
    {
        eXLSX,
        eXLSM,
        eXLS,
        eMHT,
        eHTML,
        ePDF,
        eTXT,
        eDOC,
        eXPO
    }

    /// <summary>Whether published workbooks keep their formulas; the values alone when not eIncludeFormulas.</summary>
    public enum eFileFormulas
    {
        eNone,
        eIncludeFormulas,
        eLEDGER_BIS
    }

    /// <summary>A format as the directive keeps it (and as a list box shows it).</summary>
    public class eFileFormatInfo
    {
        public eFileFormatInfo() { }

        public eFileFormatInfo(eFileFormat format) { fileFormat = format; }

        public eFileFormat fileFormat { get; set; }
    }

    public class eFileFormulasInfo
    {
        public eFileFormulasInfo() { }

        public eFileFormulasInfo(eFileFormulas formulas) { fileFormulas = formulas; }

        public eFileFormulas fileFormulas { get; set; }
    }
}

namespace Evdavia.NET.Converter
{
    /// <summary>Turns the RTF text of a rich text box into HTML (through RtfPipe).</summary>
    public class RTFToHTML
    {
        public string ConvertWithItensoConverter(string rtf)
        {
            return RtfPipe.Rtf.ToHtml(rtf);
        }
    }
}

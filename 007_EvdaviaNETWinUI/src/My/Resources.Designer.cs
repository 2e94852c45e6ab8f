namespace Evdavia.NET.WinUI.My
{
    /// <summary>The viewer's resources (My/Resources.resx): the heading of its error messages and its icon.</summary>
    internal static class Resources
    {
        private static readonly global::System.Resources.ResourceManager resourceMan =
            new global::System.Resources.ResourceManager("Evdavia.NET.WinUI.My.Resources", typeof(Resources).Assembly);

        internal static string ERROR_MESSAGE_HEADER
        {
            get { return resourceMan.GetString("ERROR_MESSAGE_HEADER"); }
        }

        internal static global::System.Drawing.Icon ReportViewer
        {
            get { return (global::System.Drawing.Icon)resourceMan.GetObject("ReportViewer"); }
        }
    }
}

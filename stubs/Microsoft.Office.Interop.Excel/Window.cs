// Stand-in for Excel: a workbook's window. There is no screen here; a window carries its caption and a handle number.
namespace Microsoft.Office.Interop.Excel
{
    public partial class Window
    {
        private static int lastHwnd = 0x10000;

        internal Window(Workbook wb)
        {
            Workbook = wb;
            Hwnd = ++lastHwnd;
        }

        internal Workbook Workbook { get; }
        public string Caption => Workbook.Name;
        public int Hwnd { get; }
        public bool DisplayGridlines { get; set; } = true;
        public double Width { get; set; } = 800;
        public double Height { get; set; } = 600;
    }
}

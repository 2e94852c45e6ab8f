// Stand-in for Excel: the application object that CreateObject("Excel.Application") makes. No window, no calculation engine.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ProgId("Excel.Application")]
    public partial class Application
    {
        internal int BookCounter;

        public Application() { Workbooks = new Workbooks(this); }

        public Workbooks Workbooks { get; }
        public Workbook ActiveWorkbook { get; internal set; }
        public Worksheet ActiveSheet => ActiveWorkbook?.ActiveSheet;
        public XlCalculation Calculation { get; set; } = XlCalculation.xlCalculationAutomatic;
        public bool DisplayAlerts { get; set; } = true;
        public bool EnableEvents { get; set; } = true;
        public bool ScreenUpdating { get; set; } = true;
        public bool Visible { get; set; }
        public string Name => "Microsoft Excel";
        public string Caption { get; set; } = "Microsoft Excel";
        public double Left { get; set; }
        public double Top { get; set; }
        public double Width { get; set; } = 1024;
        public double Height { get; set; } = 768;

        /// <summary>Host side: the macros and commands that add-ins register by name; Run and the host runner fire them.</summary>
        public readonly Dictionary<string, Delegate> Macros = new Dictionary<string, Delegate>(StringComparer.OrdinalIgnoreCase);

        public object Run(object Macro, params object[] Args)
        {
            if (!Macros.TryGetValue(Convert.ToString(Macro), out var action))
                throw new COMException("Cannot run the macro '" + Macro + "'.", unchecked((int)0x800A03EC));
            return action.DynamicInvoke(action.Method.GetParameters().Length == 0 ? null : Args);
        }

        public void Quit()
        {
            // Each workbook is closed with SaveChanges false, even with DisplayAlerts on, whereas
            // Excel then asks whether to save changed workbooks.
            foreach (var wb in Workbooks.List.ToArray()) wb.Close(false);
        }
    }

    internal static class Arg
    {
        public static bool Given(object o) => o != null && !(o is System.Reflection.Missing);
    }
}

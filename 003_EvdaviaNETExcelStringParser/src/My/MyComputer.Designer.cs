namespace Evdavia.NET.ExcelStringParser.My
{
    using System.CodeDom.Compiler;
    using System.ComponentModel;
    using System.Diagnostics;
    using Microsoft.VisualBasic.Devices;
    using Microsoft.VisualBasic.CompilerServices;

    [EditorBrowsable(EditorBrowsableState.Never),
     GeneratedCode("MyTemplate", "10.0.0.0")]
    internal class MyComputer : Computer
    {
        [DebuggerHidden(),
         EditorBrowsable(EditorBrowsableState.Never)]
        public MyComputer()
        {
        }
    }
}

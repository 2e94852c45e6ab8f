// Stand-in for Excel: the application's own window handle and its list of add-ins (XLLs and the like) that the host
// has loaded, each switched on or off by Installed.
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Interop.Excel
{
    public partial class Application
    {
        public int Hwnd { get; } = 0x1000;
        public AddIns AddIns { get; } = new AddIns();
    }

    public class AddIn
    {
        public AddIn(string fullName) { FullName = fullName; }
        public string FullName { get; }
        public string Name => System.IO.Path.GetFileName(FullName);
        public bool Installed { get; set; } = true;
    }

    public class AddIns : IEnumerable
    {
        internal readonly List<AddIn> List = new List<AddIn>();
        public int Count => List.Count;
        public AddIn this[object Index] => Index is string name ? List.Find(a => a.Name == name) : List[System.Convert.ToInt32(Index) - 1];
        public AddIn Add(string Filename, object CopyFile = null) { var a = new AddIn(Filename); List.Add(a); return a; }
        public IEnumerator GetEnumerator() => List.GetEnumerator();
    }
}

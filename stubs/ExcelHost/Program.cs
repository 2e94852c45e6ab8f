// Host runner, standing in for Excel itself: opens the workbooks named on the command line into the Excel stand-in,
// loads an add-in assembly and calls its start by name, fires the actions named in order, saves, and prints what changed.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.Office.Interop.Excel;

namespace ExcelHost
{
    /// <summary>
    /// Main runs twice when --addin is given: the first run, in the default domain, re-executes
    /// this assembly in a new domain based in the add-in's folder and returns that run's exit code,
    /// and the second run does the work. Arguments become options, an ordered action list and
    /// workbook paths; a missing workbook is created and saved at once. Cell formulas, keyed as
    /// "book sheet!A1", are snapshotted after the books open and again after the actions, before
    /// any saving, so only the add-in's start and the actions show up as changes. An unknown "--"
    /// option prints the usage and returns 2; an exception raised in the try block returns 1,
    /// unwrapped from any reflection wrappers.
    /// </summary>
    public static class Program
    {
        private const string Usage =
            "ExcelHost [--addin <assembly> [--start <Namespace.Type.Method>]] [--set <Sheet!A1>=<value or =formula>] [--get <Sheet!A1>]\n" +
            "          [--run <macro>] [--eval <formula>] [--saveas <file>] [--nosave] <workbook.xlsx>...\n" +
            "  Actions (--set, --get, --run, --eval) run in the order given, on the active workbook; a workbook that does not exist is made new.\n" +
            "  --eval works out a formula as a cell would (a worksheet function that the add-in registered, with its arguments).";

        public static int Main(string[] args)
        {
            // As Office does, the add-in runs in a domain of its own whose base folder is the add-in's (its plug-ins and files).
            int at = Array.IndexOf(args, "--addin");
            if (at >= 0 && at + 1 < args.Length && AppDomain.CurrentDomain.IsDefaultAppDomain())
                return AppDomain.CreateDomain("add-in", null, new AppDomainSetup { ApplicationBase = Path.GetDirectoryName(Path.GetFullPath(args[at + 1])) })
                                .ExecuteAssembly(typeof(Program).Assembly.Location, args);
            var app = new Application();
            AppDomain.CurrentDomain.SetData("Excel.Application", app); // the running Excel, as add-ins find it
            var actions = new List<KeyValuePair<string, string>>();
            var books = new List<string>();
            string addin = null, start = null, saveAs = null;
            bool save = true;
            for (int i = 0; i < args.Length; i++)
            {
                string value() => ++i < args.Length ? args[i] : throw new ArgumentException(args[i - 1] + " needs a value\n" + Usage);
                switch (args[i])
                {
                    case "--addin": addin = value(); break;
                    case "--start": start = value(); break;
                    case "--saveas": saveAs = value(); break;
                    case "--nosave": save = false; break;
                    case "--set": case "--get": case "--run": case "--eval": actions.Add(new KeyValuePair<string, string>(args[i], value())); break;
                    default:
                        if (args[i].StartsWith("--")) { Console.Error.WriteLine(Usage); return 2; }
                        books.Add(Path.GetFullPath(args[i]));
                        break;
                }
            }
            try
            {
                foreach (var file in books)
                    Console.WriteLine((File.Exists(file) ? "opened " + app.Workbooks.Open(file).FullName : "new " + NewBook(app, file)));
                if (books.Count > 0) app.Workbooks[1].Activate();
                var before = Snapshot(app);
                if (addin != null) StartAddIn(app, addin, start);
                foreach (var a in actions) Fire(app, a.Key, a.Value);
                var after = Snapshot(app);
                if (saveAs != null) app.ActiveWorkbook.SaveAs(Path.GetFullPath(saveAs));
                if (save)
                    foreach (Workbook wb in app.Workbooks)
                        if (!wb.Saved || wb.Path.Length == 0) { wb.Save(); Console.WriteLine("saved " + wb.FullName); }
                var changes = after.Keys.Union(before.Keys).Where(k => !before.TryGetValue(k, out var o) || !after.TryGetValue(k, out var n) || o != n).OrderBy(k => k).ToList();
                foreach (var k in changes)
                    Console.WriteLine("changed " + k + ": " + Show(before, k) + " -> " + Show(after, k));
                if (changes.Count == 0) Console.WriteLine("no cell changed");
                return 0;
            }
            catch (Exception e)
            {
                while (e is TargetInvocationException && e.InnerException != null) e = e.InnerException;
                Console.Error.WriteLine("ExcelHost: " + e.Message);
                if (Environment.GetEnvironmentVariable("EXCELHOST_TRACE") != null) Console.Error.WriteLine(e);
                return 1;
            }
        }

        private static string NewBook(Application app, string file)
        {
            var wb = app.Workbooks.Add();
            wb.SaveAs(file);
            return wb.FullName;
        }

        /// <summary>Loads the add-in and calls its start; an instance method gets a new instance, and each parameter the Application (or empty EventArgs).</summary>
        private static void StartAddIn(Application app, string path, string start)
        {
            var folder = Path.GetDirectoryName(Path.GetFullPath(path));
            // As Excel's add-in loaders do, the add-in's own folder is where its dependencies are found (also by name, any version).
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
            {
                var file = Path.Combine(folder, new AssemblyName(e.Name).Name + ".dll");
                return File.Exists(file) ? Assembly.LoadFrom(file) : null;
            };
            var assembly = Assembly.LoadFrom(Path.GetFullPath(path));
            Console.WriteLine("loaded " + assembly.FullName);
            // An Excel-DNA add-in: its loader registers the add-in's commands and functions first.
            if (assembly.GetReferencedAssemblies().Any(a => a.Name == "ExcelDna.Integration"))
                Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(assembly.Location), "ExcelDna.Integration.dll")).GetType("ExcelDna.Integration.ExcelIntegration").GetMethod("RegisterAddIn").Invoke(null, new object[] { assembly });
            // A VSTO add-in: the runtime makes its ThisAddIn and ribbons and raises their Load and Startup.
            if (assembly.GetReferencedAssemblies().Any(a => a.Name == "Microsoft.Office.Tools"))
            {
                Assembly.LoadFrom(Path.Combine(folder, "Microsoft.Office.Tools.dll")).GetType("Microsoft.Office.Tools.AddInBase").GetMethod("Load").Invoke(null, new object[] { assembly, app });
                Console.WriteLine("started " + assembly.GetName().Name + " (VSTO)");
            }
            if (start == null) return;
            int dot = start.LastIndexOf('.');
            var type = assembly.GetType(start.Substring(0, dot), true, true);
            var method = type.GetMethod(start.Substring(dot + 1), BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance | BindingFlags.IgnoreCase)
                         ?? throw new MissingMethodException(type.FullName, start.Substring(dot + 1));
            var target = method.IsStatic ? null : Activator.CreateInstance(type, true);
            var arguments = method.GetParameters().Select(p => p.ParameterType.IsAssignableFrom(typeof(Application)) ? app
                                                             : p.ParameterType.IsAssignableFrom(typeof(EventArgs)) ? EventArgs.Empty : (object)null).ToArray();
            method.Invoke(target, arguments);
            Console.WriteLine("started " + start);
        }

        private static void Fire(Application app, string kind, string what)
        {
            var wb = app.ActiveWorkbook ?? throw new InvalidOperationException("no workbook is open");
            if (kind == "--run") { Console.WriteLine("ran " + what + ": " + app.Run(what)); return; }
            if (kind == "--eval") { Console.WriteLine(what + " -> " + Show(app.Evaluate(what))); return; }
            int eq = kind == "--set" ? what.IndexOf('=') : what.Length;
            var address = what.Substring(0, eq);
            int bang = address.LastIndexOf('!');
            var sheet = bang < 0 ? wb.ActiveSheet : (Worksheet)wb.Sheets[address.Substring(0, bang).Trim('\'')];
            var range = sheet.Range(address.Substring(bang + 1));
            var text = kind == "--set" ? what.Substring(eq + 1) : null;
            if (kind == "--set") range.Formula = double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var number) ? number : (object)text;
            else Console.WriteLine(sheet.Name + "!" + range.Address(false, false) + " = " + Convert.ToString(range.Formula));
        }

        private static Dictionary<string, string> Snapshot(Application app)
        {
            var cells = new Dictionary<string, string>();
            foreach (Workbook wb in app.Workbooks)
                foreach (Worksheet ws in wb.Sheets)
                    foreach (Range cell in ws.UsedRange)
                    {
                        var text = Convert.ToString(cell.Formula);
                        if (text.Length > 0) cells[wb.Name + " " + ws.Name + "!" + cell.Address(false, false)] = text;
                    }
            return cells;
        }

        private static string Show(object value) => value is Array a ? "{" + string.Join(";", a.Cast<object>()) + "}" : Convert.ToString(value);

        private static string Show(Dictionary<string, string> cells, string key) => cells.TryGetValue(key, out var v) ? "'" + v + "'" : "(empty)";
    }
}

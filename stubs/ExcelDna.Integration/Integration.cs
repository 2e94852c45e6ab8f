// Stand-in for Excel-DNA's ExcelDna.Integration: what an add-in built on it calls. The running Excel is the Excel
// stand-in's Application that the host put in the AppDomain's "Excel.Application" slot (as GetObject would find it);
// registered methods become worksheet functions in that Application's Macros, called by name.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;

namespace ExcelDna.Integration
{
    /// <summary>Implemented by the add-in; the host calls AutoOpen when it loads the add-in, AutoClose when it removes it.</summary>
    public interface IExcelAddIn
    {
        void AutoOpen();
        void AutoClose();
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class ExcelFunctionAttribute : Attribute
    {
        public string Name, Description, Category, HelpTopic;
        public ExcelFunctionAttribute() { }
        public ExcelFunctionAttribute(string description) { Description = description; }
    }

    [AttributeUsage(AttributeTargets.Parameter | AttributeTargets.ReturnValue)]
    public class ExcelArgumentAttribute : Attribute
    {
        public string Name, Description;
        public ExcelArgumentAttribute() { }
        public ExcelArgumentAttribute(string description) { Description = description; }
    }

    /// <summary>Excel's error values as a function returns them (#NULL!, #DIV/0!, #VALUE!, #REF!, #NAME?, #NUM!, #N/A).</summary>
    public enum ExcelError
    {
        ExcelErrorNull = 0, ExcelErrorDiv0 = 7, ExcelErrorValue = 15, ExcelErrorRef = 23,
        ExcelErrorName = 29, ExcelErrorNum = 36, ExcelErrorNA = 42
    }

    public static class ExcelDnaUtil
    {
        /// <summary>The Excel that runs the add-in.</summary>
        public static object Application =>
            AppDomain.CurrentDomain.GetData("Excel.Application") ?? throw new InvalidOperationException("Excel is not running");
    }

    public static class ExcelIntegration
    {
        /// <summary>
        /// Host side, the loader's part: the add-in's public static methods that take nothing and give nothing become
        /// commands (macros that menus name in OnAction), its [ExcelFunction] methods worksheet functions.
        /// </summary>
        public static void RegisterAddIn(Assembly addIn)
        {
            var app = (Microsoft.Office.Interop.Excel.Application)ExcelDnaUtil.Application;
            foreach (var m in addIn.GetExportedTypes().SelectMany(t => t.GetMethods(BindingFlags.Public | BindingFlags.Static | BindingFlags.DeclaredOnly)))
                if (m.ReturnType == typeof(void) && m.GetParameters().Length == 0 && !m.IsSpecialName) app.Macros[m.Name] = Delegate.CreateDelegate(typeof(Action), m);
            RegisterMethods(addIn.GetExportedTypes().SelectMany(t => t.GetMethods(BindingFlags.Public | BindingFlags.Static))
                .Where(m => m.IsDefined(typeof(ExcelFunctionAttribute), false)).ToList());
        }

        /// <summary>Makes each static method a worksheet function under its [ExcelFunction] Name, else its own name.</summary>
        public static void RegisterMethods(List<MethodInfo> methods)
        {
            var app = (Microsoft.Office.Interop.Excel.Application)ExcelDnaUtil.Application;
            foreach (var m in methods)
            {
                var name = m.GetCustomAttributes(typeof(ExcelFunctionAttribute), false).Cast<ExcelFunctionAttribute>().Select(a => a.Name).FirstOrDefault() ?? m.Name;
                var type = Expression.GetDelegateType(m.GetParameters().Select(p => p.ParameterType).Concat(new[] { m.ReturnType }).ToArray());
                app.Macros[name] = Delegate.CreateDelegate(type, m);
            }
        }
    }
}

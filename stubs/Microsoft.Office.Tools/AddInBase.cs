// Stand-in for the VSTO runtime: the add-in base class, its application factory and the loader that Office runs
// (make ThisAddIn, build its ribbons and raise their Load, then raise the add-in's Startup).
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using Microsoft.Office.Tools.Ribbon;

namespace Microsoft.VisualStudio.Tools.Applications.Runtime
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class StartupObjectAttribute : Attribute
    {
        public StartupObjectAttribute(int index) { Index = index; }
        public int Index { get; }
    }
}

namespace Microsoft.Office.Tools.Excel
{
    /// <summary>Hands the add-in its host application, its ribbon factory and task pane collections.</summary>
    public class ApplicationFactory
    {
        private readonly RibbonFactory _ribbons = new RibbonFactory();
        public ApplicationFactory(object application) { Application = application; }
        public object Application { get; }
        public RibbonFactory GetRibbonFactory() => _ribbons;
        public CustomTaskPaneCollection CreateCustomTaskPaneCollection(object host, object hostItem, string name, string cookie, object owner) => new CustomTaskPaneCollection();
    }
}

namespace Microsoft.Office.Tools
{
    using Microsoft.Office.Tools.Excel;

    public class DataHost
    {
        public bool IsCacheInitialized => false;
        public void FillCachedData(object hostItem) { }
        public void StartCaching(object hostItem, string member) { }
        public void StopCaching(object hostItem, string member) { }
        public bool IsCached(object hostItem, string member) => false;
        public bool NeedsFill(object hostItem, string member) => false;
    }

    public abstract class AddInBase : Component, ISupportInitialize
    {
        private readonly ApplicationFactory _factory;

        protected AddInBase(ApplicationFactory factory, IServiceProvider serviceProvider, string primaryCookie, string identifier)
        {
            _factory = factory;
        }

        public event EventHandler Startup;
        public event EventHandler Shutdown;

        protected DataHost DataHost => null;

        protected T GetHostItem<T>(Type type, string cookie) => (T)_factory.Application;

        protected virtual void Initialize() { }
        protected virtual void InitializeDataBindings() { }
        protected virtual void FinishInitialization() { }
        protected virtual void OnStartup() => Startup?.Invoke(this, EventArgs.Empty);
        protected virtual void OnShutdown() => Shutdown?.Invoke(this, EventArgs.Empty);

        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>What Office does on loading a VSTO add-in: makes the class marked StartupObject with a factory on the
        /// host application, initializes it, builds every ribbon class of the assembly (raising its Load), then raises Startup.</summary>
        public static AddInBase Load(Assembly addIn, object application)
        {
            var factory = new ApplicationFactory(application);
            Type[] types;
            try { types = addIn.GetTypes(); }
            catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); } // classes on a framework the host lacks (WPF under Mono)
            var type = types.First(t => t.IsDefined(typeof(Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute), false));
            var instance = (AddInBase)Activator.CreateInstance(type, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[] { factory, null }, null);
            instance.Initialize();
            instance.InitializeDataBindings();
            foreach (var ribbonType in types.Where(t => IsRibbon(t)))
                factory.GetRibbonFactory().Ribbons.Add((RibbonBase)Activator.CreateInstance(ribbonType, true));
            foreach (var ribbon in factory.GetRibbonFactory().Ribbons) ribbon.RaiseLoad();
            // The user's ribbon clicks: each button as a host macro "<Ribbon>.<button>" (what the host runner's --run fires),
            // also those added to the ribbon later.
            var macros = application.GetType().GetField("Macros")?.GetValue(application) as System.Collections.Generic.IDictionary<string, Delegate>;
            if (macros != null)
                foreach (var ribbon in factory.GetRibbonFactory().Ribbons)
                {
                    ribbon.Macros = macros;
                    ribbon.Register(ribbon, true);
                }
            instance.FinishInitialization();
            return instance;
        }

        private static bool IsRibbon(Type type)
        {
            try { return typeof(RibbonBase).IsAssignableFrom(type) && !type.IsAbstract; }
            catch (TypeLoadException) { return false; } // a class on a framework the host lacks
        }

        /// <summary>What Office does on unloading the add-in.</summary>
        public void Unload() => OnShutdown();
    }

    public class CustomTaskPane : IDisposable
    {
        public CustomTaskPane(System.Windows.Forms.UserControl control, string title) { Control = control; Title = title; }
        public System.Windows.Forms.UserControl Control { get; }
        public string Title { get; }
        public bool Visible { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public void Dispose() => Control?.Dispose();
    }

    public class CustomTaskPaneCollection : IEnumerable<CustomTaskPane>, IDisposable, ISupportInitialize
    {
        private readonly List<CustomTaskPane> _panes = new List<CustomTaskPane>();
        public CustomTaskPane Add(System.Windows.Forms.UserControl control, string title) { var p = new CustomTaskPane(control, title); _panes.Add(p); return p; }
        public bool Remove(CustomTaskPane pane) { pane.Dispose(); return _panes.Remove(pane); }
        public int Count => _panes.Count;
        public CustomTaskPane this[int index] => _panes[index];
        public IEnumerator<CustomTaskPane> GetEnumerator() => _panes.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public void BeginInit() { }
        public void EndInit() { }
        public void Dispose() { foreach (var p in _panes) p.Dispose(); _panes.Clear(); }
    }
}

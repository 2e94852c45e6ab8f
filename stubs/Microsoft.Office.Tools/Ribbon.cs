// Stand-in for the VSTO ribbon model: the ribbon, its tabs, groups and controls as the ribbon designer builds them,
// and the factory that makes them. A button's Click is raised by PerformClick (the host runner's "user presses it").
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reflection;

namespace Microsoft.Office.Tools.Ribbon
{
    public enum RibbonControlIdType { Custom, Office }

    public class RibbonControlId { public RibbonControlIdType ControlIdType { get; set; } public string OfficeId { get; set; } }

    public class RibbonControlEventArgs : EventArgs
    {
        public RibbonControlEventArgs(RibbonControl control) { Control = control; }
        public RibbonControl Control { get; }
    }

    public class RibbonUIEventArgs : EventArgs { }
    public delegate void RibbonControlEventHandler(object sender, RibbonControlEventArgs e);
    public delegate void RibbonUIEventHandler(object sender, RibbonUIEventArgs e);

    public abstract class RibbonComponent : Component
    {
        public string Name { get; set; }
        public object Tag { get; set; }
        internal RibbonComponent Parent { get; set; }
        internal virtual RibbonBase Ribbon => Parent?.Ribbon;
        internal virtual IEnumerable<RibbonComponent> Children => Enumerable.Empty<RibbonComponent>();
        public void SuspendLayout() { }
        public void ResumeLayout(bool performLayout) { }
        public void PerformLayout() { }
    }

    public abstract class RibbonControl : RibbonComponent
    {
        public bool Visible { get; set; } = true;
        public bool Enabled { get; set; } = true;
        public string Label { get; set; }
        public string ScreenTip { get; set; }
        public string SuperTip { get; set; }
        public string KeyTip { get; set; }
        public Image Image { get; set; }
        public bool ShowImage { get; set; }
        public bool ShowLabel { get; set; } = true;
        public Microsoft.Office.Core.RibbonControlSize ControlSize { get; set; }
        public string OfficeImageId { get; set; }
    }

    public class RibbonButton : RibbonControl
    {
        public event RibbonControlEventHandler Click;
        public void PerformClick() => Click?.Invoke(this, new RibbonControlEventArgs(this));
    }

    public class RibbonCheckBox : RibbonControl
    {
        public bool Checked { get; set; }
        public event RibbonControlEventHandler Click;
        public void PerformClick() { Checked = !Checked; Click?.Invoke(this, new RibbonControlEventArgs(this)); }
    }

    public class RibbonLabel : RibbonControl { }
    public class RibbonSeparator : RibbonControl { }

    public class RibbonDropDownItem : RibbonComponent { public string Label { get; set; } }

    public class RibbonDropDown : RibbonControl
    {
        public List<RibbonDropDownItem> Items { get; } = new List<RibbonDropDownItem>();
        public RibbonDropDownItem SelectedItem { get; set; }
        public bool ShowItemLabel { get; set; } = true;
        /// <summary>
        /// SelectedItemIndex is read-only here, unlike VSTO's, which can also be set to choose an
        /// item.
        /// </summary>
        public int SelectedItemIndex => Items.IndexOf(SelectedItem);
        public event RibbonControlEventHandler SelectionChanged;
        public void Select(RibbonDropDownItem item) { SelectedItem = item; SelectionChanged?.Invoke(this, new RibbonControlEventArgs(this)); }
    }

    /// <summary>The controls of a ribbon, tab, group or menu: one added or taken off once Office has loaded the ribbon is
    /// registered or unregistered with the host there and then (as a menu filled while the add-in runs).</summary>
    public class RibbonCollection<T> : Collection<T> where T : RibbonComponent
    {
        private readonly RibbonComponent _owner;
        internal RibbonCollection(RibbonComponent owner) { _owner = owner; }
        protected override void InsertItem(int index, T item) { base.InsertItem(index, item); item.Parent = _owner; _owner.Ribbon?.Register(item, true); }
        protected override void RemoveItem(int index) { _owner.Ribbon?.Register(this[index], false); base.RemoveItem(index); }
        protected override void ClearItems() { foreach (var item in this) _owner.Ribbon?.Register(item, false); base.ClearItems(); }
    }

    public class RibbonMenu : RibbonControl
    {
        public RibbonMenu() { Items = new RibbonCollection<RibbonControl>(this); }
        public RibbonCollection<RibbonControl> Items { get; }
        /// <summary>
        /// Dynamic is only stored here, and the items of any menu, group or tab can change after
        /// load, while VSTO lets only a menu whose Dynamic is true take new items at run time.
        /// </summary>
        public bool Dynamic { get; set; }
        internal override IEnumerable<RibbonComponent> Children => Items;
    }

    public class RibbonGroup : RibbonControl
    {
        public RibbonGroup() { Items = new RibbonCollection<RibbonControl>(this); }
        public RibbonCollection<RibbonControl> Items { get; }
        internal override IEnumerable<RibbonComponent> Children => Items;
    }

    public class RibbonTab : RibbonControl
    {
        public RibbonTab() { Groups = new RibbonCollection<RibbonGroup>(this); }
        public RibbonControlId ControlId { get; } = new RibbonControlId();
        public RibbonCollection<RibbonGroup> Groups { get; }
        internal override IEnumerable<RibbonComponent> Children => Groups;
    }

    public class RibbonFactory
    {
        internal List<RibbonBase> Ribbons { get; } = new List<RibbonBase>();
        public RibbonTab CreateRibbonTab() => new RibbonTab();
        public RibbonGroup CreateRibbonGroup() => new RibbonGroup();
        public RibbonButton CreateRibbonButton() => new RibbonButton();
        public RibbonCheckBox CreateRibbonCheckBox() => new RibbonCheckBox();
        public RibbonDropDown CreateRibbonDropDown() => new RibbonDropDown();
        public RibbonDropDownItem CreateRibbonDropDownItem() => new RibbonDropDownItem();
        public RibbonLabel CreateRibbonLabel() => new RibbonLabel();
        public RibbonMenu CreateRibbonMenu() => new RibbonMenu();
        public RibbonSeparator CreateRibbonSeparator() => new RibbonSeparator();
    }

    public class RibbonBase : RibbonComponent
    {
        public RibbonBase(RibbonFactory factory) { Factory = factory; Tabs = new RibbonCollection<RibbonTab>(this); }
        public RibbonFactory Factory { get; }
        public RibbonCollection<RibbonTab> Tabs { get; }
        public string RibbonType { get; set; }
        public event RibbonUIEventHandler Load;
        internal void RaiseLoad() => Load?.Invoke(this, new RibbonUIEventArgs());
        internal override RibbonBase Ribbon => this;
        internal override IEnumerable<RibbonComponent> Children => Tabs;

        /// <summary>The host's macros, once Office has loaded the ribbon.</summary>
        internal IDictionary<string, Delegate> Macros { get; set; }

        /// <summary>The user's clicks: a button (with the buttons under a tab, group or menu) as the host macro
        /// "&lt;Ribbon&gt;.&lt;button&gt;", a click being PerformClick; False takes them off.</summary>
        internal void Register(RibbonComponent control, bool add)
        {
            if (Macros == null) return;
            if (control is RibbonButton button)
            {
                if (add) Macros[GetType().Name + "." + Key(button)] = new Action(button.PerformClick);
                else Macros.Remove(GetType().Name + "." + Key(button));
            }
            foreach (var child in control.Children) Register(child, add);
        }

        // A control's name, else the ribbon's field that holds it (VB's WithEvents field stands behind its property),
        // else its label under its menu or group: "menuGenerate.Sales".
        private string Key(RibbonComponent control) =>
            !string.IsNullOrEmpty(control.Name) ? control.Name
            : GetType().GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).Where(f => ReferenceEquals(f.GetValue(this), control))
                       .Select(f => f.GetCustomAttribute<System.Runtime.CompilerServices.AccessedThroughPropertyAttribute>()?.PropertyName ?? f.Name).FirstOrDefault()
              ?? Key(control.Parent) + "." + (control as RibbonControl)?.Label;
    }

    public abstract class RibbonCollectionBase
    {
        private readonly RibbonFactory _factory;
        protected RibbonCollectionBase(RibbonFactory factory) { _factory = factory; }
        protected T GetRibbon<T>() where T : RibbonBase => _factory.Ribbons.OfType<T>().FirstOrDefault();
    }
}

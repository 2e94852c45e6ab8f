// Stand-in for the Office core type library: the host's menu and context-menu bars, their buttons and pop-ups.
// A control's OnAction names the macro the host runs when the user picks it.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Core
{
    public enum MsoControlType { msoControlButton = 1, msoControlPopup = 10 }

    public enum MsoButtonStyle { msoButtonCaption = 2 }

    public class CommandBars : IEnumerable
    {
        private readonly List<CommandBar> bars = new List<CommandBar>();

        /// <summary>The host's bars, in the host's order (the first is the menu bar).</summary>
        public CommandBars(params string[] names)
        {
            foreach (var name in names) bars.Add(new CommandBar(name));
        }

        public int Count => bars.Count;

        /// <summary>By 1-based position or by name (any case).</summary>
        public CommandBar this[object Index] => Index is string name
            ? bars.Find(b => string.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("No command bar " + name)
            : bars[Convert.ToInt32(Index) - 1];

        public IEnumerator GetEnumerator() => bars.GetEnumerator();
    }

    public class CommandBar
    {
        internal CommandBar(string name) { Name = name; }

        public string Name { get; }
        public CommandBarControls Controls { get; } = new CommandBarControls();
    }

    public class CommandBarControls : IEnumerable
    {
        internal readonly List<CommandBarControl> Items = new List<CommandBarControl>();

        public int Count => Items.Count;

        /// <summary>1-based, as in Office.</summary>
        public CommandBarControl this[object Index] => Items[Convert.ToInt32(Index) - 1];

        /// <summary>A button unless Type says pop-up; put before the 1-based position Before, else at the end (nothing outlives the host here, so all are temporary).</summary>
        public CommandBarControl Add(object Type = null, object Id = null, object Parameter = null, object Before = null, object Temporary = null)
        {
            var control = Type != null && !(Type is System.Reflection.Missing) && Convert.ToInt32(Type) == (int)MsoControlType.msoControlPopup
                ? (CommandBarControl)new CommandBarPopup(this) : new CommandBarButton(this);
            if (Before != null && !(Before is System.Reflection.Missing)) Items.Insert(Convert.ToInt32(Before) - 1, control);
            else Items.Add(control);
            return control;
        }

        public IEnumerator GetEnumerator() => Items.ToArray().GetEnumerator();
    }

    public class CommandBarControl
    {
        private readonly CommandBarControls owner;

        internal CommandBarControl(CommandBarControls owner) { this.owner = owner; }

        public string Caption { get; set; } = "";
        public string Tag { get; set; } = "";
        public string OnAction { get; set; } = "";
        public bool Visible { get; set; } = true;

        public void Delete() => owner.Items.Remove(this);
    }

    public delegate void _CommandBarButtonEvents_ClickEventHandler(CommandBarButton Ctrl, ref bool CancelDefault);

    public class CommandBarButton : CommandBarControl
    {
        internal CommandBarButton(CommandBarControls owner) : base(owner) { }

        public MsoButtonStyle Style { get; set; } = MsoButtonStyle.msoButtonCaption;

        /// <summary>Raised when the user picks the button (an add-in's handler, where OnAction names no macro).</summary>
        public event _CommandBarButtonEvents_ClickEventHandler Click;

        /// <summary>The user's pick of the button: raises Click.</summary>
        public void Execute()
        {
            bool cancel = false;
            Click?.Invoke(this, ref cancel);
        }
    }

    public class CommandBarPopup : CommandBarControl
    {
        internal CommandBarPopup(CommandBarControls owner) : base(owner) { }

        public CommandBarControls Controls { get; } = new CommandBarControls();
    }
}

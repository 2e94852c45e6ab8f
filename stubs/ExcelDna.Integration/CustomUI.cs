// Stand-in for Excel-DNA's ExcelDna.Integration.CustomUI task panes: a pane is a WinForms control of the type asked for,
// kept with its place and size; no Excel window shows it here.
using System;
using System.Windows.Forms;

namespace ExcelDna.Integration.CustomUI
{
    public enum MsoCTPDockPosition
    {
        msoCTPDockPositionLeft = 0, msoCTPDockPositionTop = 1, msoCTPDockPositionRight = 2,
        msoCTPDockPositionBottom = 3, msoCTPDockPositionFloating = 4
    }

    public class CustomTaskPane
    {
        internal CustomTaskPane(Control content, string title, object window)
        {
            ContentControl = content;
            Title = title;
            Window = window;
        }

        public Control ContentControl { get; }
        public string Title { get; }
        public object Window { get; }
        public MsoCTPDockPosition DockPosition { get; set; } = MsoCTPDockPosition.msoCTPDockPositionRight;
        public int Width { get => ContentControl.Width; set => ContentControl.Width = value; }
        public int Height { get => ContentControl.Height; set => ContentControl.Height = value; }
        public bool Visible { get; set; }
    }

    public static class CustomTaskPaneFactory
    {
        public static CustomTaskPane CreateCustomTaskPane(Type userControlType, string title, object parent = null) =>
            new CustomTaskPane((Control)Activator.CreateInstance(userControlType), title, parent);
    }
}

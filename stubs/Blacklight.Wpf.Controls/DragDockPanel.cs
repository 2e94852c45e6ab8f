// Compile-only stand-in for the Blacklight WPF controls: a draggable tile, the panel that hosts the tiles, the shared style dictionary.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace Blacklight.Wpf.Controls
{
    public class DragDockPanel : HeaderedContentControl
    {
        /// <summary>A left click on the tile (raised when the button is released).</summary>
        public event MouseButtonEventHandler Click;

        /// <summary>A right click on the tile (raised when the button is released).</summary>
        public event MouseButtonEventHandler RightClick;

        protected override void OnMouseLeftButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonUp(e);
            Click?.Invoke(this, e);
        }

        protected override void OnMouseRightButtonUp(MouseButtonEventArgs e)
        {
            base.OnMouseRightButtonUp(e);
            RightClick?.Invoke(this, e);
        }
    }

    public class DragDockPanelHostCustom : Panel
    {
        public Brush BorderBrush { get; set; }
        public Thickness BorderThickness { get; set; }

        /// <summary>Adds the tile after the others; top and left are where the tile would start its slide in.</summary>
        public void AddPanel(DragDockPanel panel, double top, double left)
        {
            Canvas.SetTop(panel, top);
            Canvas.SetLeft(panel, left);
            Children.Add(panel);
        }

        public void RemovePanel(DragDockPanel panel)
        {
            Children.Remove(panel);
        }
    }

    public class CommonDictionary : ResourceDictionary
    {
    }
}

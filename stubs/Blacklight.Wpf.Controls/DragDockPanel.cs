// Compile-only stand-in for the Blacklight WPF controls: a draggable tile, the panel that hosts the tiles, the shared style dictionary.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Blacklight.Wpf.Controls
{
    public class DragDockPanel : HeaderedContentControl
    {
    }

    public class DragDockPanelHostCustom : Panel
    {
        public Brush BorderBrush { get; set; }
        public Thickness BorderThickness { get; set; }
    }

    public class CommonDictionary : ResourceDictionary
    {
    }
}

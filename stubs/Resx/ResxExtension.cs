// Compile-only stand-in for the Resx markup extension: {Resx ResxName=..., Key=...} gives the string of that key from the named resources.
using System;
using System.Reflection;
using System.Resources;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.microsoft.com/winfx/2006/xaml/presentation", "evdavia.editor.util.ui.wpf.resx")]

namespace evdavia.editor.util.ui.wpf.resx
{
    public class ResxExtension : MarkupExtension
    {
        public string ResxName { get; set; }
        public string Key { get; set; }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            foreach (var assembly in AppDomain.CurrentDomain.GetAssemblies())
                if (Array.IndexOf(assembly.GetManifestResourceNames(), ResxName + ".resources") >= 0)
                    return new ResourceManager(ResxName, assembly).GetString(Key);
            return Key;
        }
    }
}

using System;

namespace Evdavia.NET.WpfUi.Publishing
{
    /// <summary>
    /// Localized text through the resource provider that the host keeps in the AppDomain slot
    /// "GlobalResourceForOtherDesignerDLLs" (its GetResValue(key, default), by reflection);
    /// the default text when there is none.
    /// </summary>
    internal static class LangResource
    {
        internal static string GetResValue(string key, string defaultValue)
        {
            object provider = AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs");
            if (provider == null)
                return defaultValue;
            object value = provider.GetType().InvokeMember("GetResValue", System.Reflection.BindingFlags.InvokeMethod,
                null, provider, new object[] { key, defaultValue });
            return value == null ? "" : value.ToString();
        }
    }
}

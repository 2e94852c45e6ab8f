/*
 * Looks up localized text by calling GetResValue, through reflection, on an object found in the
 * application-domain data slot "GlobalResourceForOtherDesignerDLLs". If no object is registered
 * there, the caller's default text is returned.
 */
using System;

namespace Evdavia.NET.WPFUI.Metro
{
    internal class LangResource
    {
        internal static string GetResValue(string key, string defaultValue)
        {
            object theglobalres = AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs");
            if (theglobalres != null)
            {
                object tval = theglobalres.GetType().InvokeMember("GetResValue",
                    System.Reflection.BindingFlags.InvokeMethod, null, theglobalres,
                    new object[] { key, defaultValue });
                // A null result from the registered object gives an empty string, not the default,
                // so that key displays blank.
                if (tval != null)
                    return tval.ToString();
                else
                    return "";
            }
            return defaultValue;
        }
    }
}

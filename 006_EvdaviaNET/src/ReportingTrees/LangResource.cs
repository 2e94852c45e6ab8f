/*
 * Gets a resource string through an object stored in the current AppDomain's data, calling that
 * object's GetResValue(key, defaultValue) method by reflection. If the call returns null, the
 * result is an empty string. If no object is stored under that name, the caller's default is
 * returned.
 */
using System;

namespace Evdavia.NET.ReportingTrees
{
    class LangResource
    {
        internal static string GetResValue(string key, string defaultValue)
        {
            object resAccessor = AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs");
            if (resAccessor != null)
            {
                object resValue;
                if ((resValue = resAccessor.GetType().InvokeMember("GetResValue", System.Reflection.BindingFlags.InvokeMethod, null, resAccessor, new object[] { key, defaultValue })) != null)
                {
                    return resValue.ToString();
                }

                return "";
            }
            return defaultValue;
        }
    }
}

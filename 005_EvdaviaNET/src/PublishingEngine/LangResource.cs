/*
 * Looks up a localized string through a resource object that another component stores in the app
 * domain slot GlobalResourceForOtherDesignerDLLs, calling its GetResValue method by late binding.
 */
using System;

namespace Evdavia.NET.PublishingEngine
{
    internal class LangResource
    {
        internal static string GetResValue(string key, string defaultValue)
        {
            object publisherPubSprLang = System.AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs");
            // With no such object the default is returned. With one, a null result gives an empty
            // string rather than the default.
            if (publisherPubSprLang != null)
            {
                object GetValueResult = publisherPubSprLang.GetType().InvokeMember("GetResValue", System.Reflection.BindingFlags.InvokeMethod, null, publisherPubSprLang, new object[] { key, defaultValue });

                if (!(GetValueResult == null))
                {
                    return GetValueResult.ToString();
                }
                else
                {
                    return "";
                }
            }
            else
            {
                return defaultValue;
            }
        }
    }
}

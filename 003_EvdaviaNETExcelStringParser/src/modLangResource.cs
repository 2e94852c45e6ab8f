/*
 * Looks up a localized string through a provider object stored in the current AppDomain's data,
 * and falls back to the given default when no provider is registered.
 */
using System;
using Microsoft.VisualBasic.CompilerServices;

namespace Evdavia.NET.ExcelStringParser
{

    internal static class modLangResource
    {

        public const string PARSER_INVALIDSHEETREF = "PARSER_INVALIDSHEETREF";
        public static string GetResValue(string Key, string DefaultValue)
        {
            object values = AppDomain.CurrentDomain.GetData("GlobalResourceForOtherDesignerDLLs");
            if (values !=  null)
            {
                object[] argsArray;
                // Calls the provider's own GetResValue by name, passing both arguments by
                // reference, and converts its result to a string. What comes back for an unknown
                // key depends on the provider.
                object result = NewLateBinding.LateGet(values, null, "GetResValue", argsArray = new object[] {
                Key,
                DefaultValue
            }, null, null, new bool[] {
                    true,
                    true });
                Key = (string)Conversions.ChangeType(argsArray[0], typeof(string));
                DefaultValue = (string)Conversions.ChangeType(argsArray[1], typeof(string));
                return Conversions.ToString(result);
            }
            else
            {
                return DefaultValue;
            }
        }
    }
}

using Evdavia.NET.Integration.Interfaces;
using System.Collections.Generic;

namespace Evdavia.NET
{
	/// <summary>
	/// Process-wide settings shared by every caller in the AppDomain, so a value set for one
	/// session is seen by all the others until PurgeState runs.
	/// </summary>
	internal static class GlobalSessionState
	{
		#region " Properties "

        private static string _CorePath = "";

        /// <summary>
        /// Gets or Sets the core path used by libraries such as in the expand process
        /// </summary>
        public static string CorePath
        {
            get
            {
                return _CorePath;
            }
            set
            {
                _CorePath = value;
            }
        }

        private static string _CultureCode = "";

        /// <summary>
        /// Gets or Sets the culturecode for libraries that require this to be set
        /// </summary>
        public static string CultureCode
        {
            get
            {
                return _CultureCode;
            }
            set
            {
                _CultureCode = value;
            }
        }

        private static string _TenantCode = "";

        /// <summary>
        /// Gets or sets the tenant code.
        /// </summary>
        public static string TenantCode
        {
            get
            {
                return _TenantCode;
            }
            set
            {
                _TenantCode = value;
            }
        }

        private static string _SystemUser = "";

        /// <summary>
        /// Gets or Sets the SystemUser for libraries that require this to be set
        /// </summary>
        public static string SystemUser
        {
            get
            {
                return _SystemUser;
            }
            set
            {
                _SystemUser = value;
            }
        }

        private static string _SystemUserPassword = "";

        /// <summary>
        /// Gets or Sets the SystemUserPassword for libraries that require this to be set
        /// </summary>
        public static string SystemUserPassword
        {
            get
            {
                return _SystemUserPassword;
            }
            set
            {
                _SystemUserPassword = value;
            }
        }


        /// <summary>
        /// -1 is the unset value, and PurgeState restores it.
        /// </summary>
        private static int _UserLevel = -1;

        /// <summary>
        /// Gets or Sets the UserLevel for libraries that require this to be set
        /// </summary>
        public static int UserLevel
        {
            get
            {
                return _UserLevel;
            }
            set
            {
                _UserLevel = value;
            }
        }


        private static string _ReportMaintenanceLevel = "";

        /// <summary>
        /// Gets or Sets the ReportMaintenanceLevel for libraries that require this to be set
        /// </summary>
        public static string ReportMaintenanceLevel
        {
            get
            {
                return _ReportMaintenanceLevel;
            }
            set
            {
                _ReportMaintenanceLevel = value;
            }
        }

        private static string _ReportUpdatePath = "";

        /// <summary>
        /// Gets or sets the report update path.
        /// </summary>
        public static string ReportUpdatePath
        {
            get 
            {
                return _ReportUpdatePath;
            }
            set
            {
                _ReportUpdatePath = value;
            }
        }

        /// <summary>
        /// Starts as null, not as an empty dictionary, and PurgeState sets it back to null. Callers
        /// must check for null before using it.
        /// </summary>
        private static Dictionary<string, ISessionVariable> _SessionVariables;

        /// <summary>
        /// Gets or sets the session variables.
        /// </summary>
        public static Dictionary<string, ISessionVariable> SessionVariables
        {
            get
            {
                return _SessionVariables;
            }
            set
            {
                _SessionVariables = value;
            }
        }

        /// <summary>
        /// Starts as true so that the first use builds the connection string. PurgeState sets it
        /// back to true.
        /// </summary>
        private static bool _RebuildConnectionStringRequired = true;

        /// <summary>
        /// Gets or sets the rebuild connection string required flag.
        /// </summary>
        public static bool RebuildConnectionStringRequired
        {
            get
            {
                return _RebuildConnectionStringRequired;
            }
            set
            {
                _RebuildConnectionStringRequired = value;
            }
        }

		#endregion

		#region " Methods "
        /// <summary>
        /// This routine empties all global state information for all the values that are not somewhere else in the API
        /// </summary>
        public static void PurgeState()
		{
            // Restores every field to the value it was declared with, so the state after a purge
            // matches a fresh start.
            _SessionVariables = null;
            _CorePath = "";
            _CultureCode = "";
            _TenantCode = "";
            _SystemUser = "";
            _SystemUserPassword = "";
            _RebuildConnectionStringRequired = true;
            _ReportUpdatePath = "";
            _UserLevel = (int)-1;
            _ReportMaintenanceLevel = "";

		}


        /// <summary>
        /// returns the path of the bin files
        /// </summary>
        /// <remarks>This is used for external processes that require path qualifiers in order to locate resouces such as templates or executables</remarks>
        public static string ExecutingPath()
        {
            
            string S = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase);
            S = S.Replace("file:\\", "").Replace("file:", "");
            return S;
        }

        /// <summary>
        /// returns the path and name of the Expanded file exe, and applies the core path if it exisits
        /// </summary>
        /// <remarks>This is used for external processes that require path qualifiers in order to locate resouces such as templates or executables</remarks>
        public static string ExpandFilePath()
        {

            string S;
            // An empty CorePath means no core path has been set, so the folder of the executing
            // assembly is used instead.
            if (CorePath == "")
            {
                S = GlobalSessionState.ExecutingPath();
            }
            else
            {
                S = GlobalSessionState.CorePath;
            }
            // The result has no trailing separator, so the relative part is added with its own
            // leading backslash.
            S = S + @"\UR\expand.exe";
            return S;
        }

        /// <summary>
        /// Returns ReportUpdatePath as it was given when it is set. Otherwise it returns the core
        /// or executing path plus "\ReportUpdate\", which always ends with a backslash.
        /// </summary>
        public static string ReportUpdateFilePath()
        {
            string S;
            if (ReportUpdatePath == "")
            {
                if (CorePath == "")
                {
                    S = GlobalSessionState.ExecutingPath();
                }
                else
                {
                    S = GlobalSessionState.CorePath;
                }
                S = S + @"\ReportUpdate\";
            }
            else
            {
                S = ReportUpdatePath;
            }
            return S;
        }
		#endregion
	}
}

using System.Collections.Generic;
using Evdavia.NET.Interfaces;
using Evdavia.NET.Integration.Interfaces;
using Evdavia.NET.Integration.SDK;

namespace Evdavia.NET.InternalConnectivity
{
    /// <summary>
    /// The repository metabase (evdavia.svd) of the session: its folder is the one the licensor
    /// plug-in names (loaded by the integration SDK from LOAD.INI in CorePath, else beside the program).
    /// </summary>
    internal static class Connectivity
    {
        /// <summary>An integrator for the session: licensor loaded, tenant and session variables set.</summary>
        internal static Integrator SessionIntegrator(Dictionary<string, ISessionVariable> sessionVariables)
        {
            Integrator it = new Integrator();
            it.LoadLicenseIntegrationLibrary(GlobalSessionState.CorePath);
            it.TenantCode = GlobalSessionState.TenantCode;
            if (sessionVariables != null)
            {
                foreach (SessionVariable sv in sessionVariables.Values)
                {
                    it.AddSessionVariable(sv.Name, sv.Value, sv.VisibleAsSystemVariable);
                }
            }
            return it;
        }

        /// <summary>Makes the SDK create evdavia.svd in the repository folder when it is not there.</summary>
        public static void EnsureMetaDataExists(Dictionary<string, ISessionVariable> sessionVariables)
        {
            SessionIntegrator(sessionVariables).Launcher.EnsureMetaDataExists();
        }

        /// <summary>The Jet connection string of evdavia.svd in the given folder.</summary>
        public static string ConnectionString(string location)
        {
            return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + BackupRoutines.WrapPath(location) + "evdavia.svd;";
        }

        /// <summary>The connection string of the metabase that holds the object.</summary>
        public static string SVDConnectionString(IEvdaviaObject caller)
        {
            return ConnectionString(RepositoryLocation.GetLocation(caller));
        }
    }

    internal static class RepositoryLocation
    {
        /// <summary>The repository folder that the licensor names for the current session.</summary>
        public static string GetRepositoryFolderLocation()
        {
            return Connectivity.SessionIntegrator(GlobalSessionState.SessionVariables).Specifics.Repository.Path;
        }

        /// <summary>The folder of the repository that holds the object (one repository per session).</summary>
        public static string GetLocation(IEvdaviaObject caller)
        {
            return GetRepositoryFolderLocation();
        }

        /// <summary>The repository's Templates folder, ending with a backslash.</summary>
        public static string GetTemplatesFolderLocation()
        {
            return BackupRoutines.WrapPath(GetRepositoryFolderLocation()) + "Templates\\";
        }
    }
}

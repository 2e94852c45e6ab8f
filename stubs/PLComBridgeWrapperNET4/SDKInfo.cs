// Stand-in for PLComBridgeWrapperNET4.SDKInfo, the product's COM wrapper that gives 031 the
// integration SDK's answers: 019's Integrator, loaded from the product folder through 022's
// Bridge, with the licensor plug-in that LOAD.INI in that folder names, answers the metadata
// path, the integration key and the integrated database connection (the licensor read through its interfaces).
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Evdavia.NET.Integration.Interfaces;
using Evdavia.NET4.COM;

namespace PLComBridgeWrapperNET4
{
    [ComVisible(true)]
    [ProgId("PLComBridgeWrapperNET4.SDKInfo")]
    public class SDKInfo
    {
        private readonly List<object[]> _variables = new List<object[]>();
        private dynamic _sdk;

        /// <summary>Kept until Initialise hands them to the SDK (and handed on at once after it).</summary>
        public void AddSessionVariable(string Name, string Value, bool IsPublic)
        {
            _variables.Add(new object[] { Name, Value, IsPublic });
            if (_sdk != null) _sdk.AddSessionVariable(Name, Value, IsPublic);
        }

        /// <summary>The SDK of the product folder Path (Evdavia.NET.Integration.SDK.dll there) with its licensor.</summary>
        public void Initialise(string Path, string Language)
        {
            _sdk = new Bridge().GetObject(Path + "\\Evdavia.NET.Integration.SDK.dll", "Evdavia.NET.Integration.SDK.Integrator");
            _sdk.LanguageCode = Language;
            foreach (object[] v in _variables) _sdk.AddSessionVariable((string)v[0], (string)v[1], (bool)v[2]);
            _sdk.LoadLicenseIntegrationLibrary(Path);
        }

        /// <summary>The licensor's repository folder (where evdavia.svd is), ending in a separator.</summary>
        public string MetadataPath => ((IIntegrator)_sdk.Specifics).Repository.Path.TrimEnd('\\', '/') + "\\";

        public string IntegrationKey => ((IIntegrator)_sdk.Specifics).Licensing.IntegrationKey;

        /// <summary>True when the licensor names the integrated database's connection type.</summary>
        public bool UsesIntegratedDatabaseConnection => (int)_sdk.DatabaseConnectionDetails.ConnectionType != 0;

        public string GetIntegratedDatabaseConnectionString() => _sdk.Launcher.IntegratedDatabaseConnectionString;
    }
}

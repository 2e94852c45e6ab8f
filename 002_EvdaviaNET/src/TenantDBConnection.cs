/*
 * Holds a tenant's database connection settings as plain auto-properties, and does no connecting,
 * checking or decrypting itself.
 */
using Evdavia.NET.Interfaces;
using Evdavia.NET.Types;

using Al = ALDATA;
using ALEnc = GARMEFEN;

namespace Evdavia.NET
{
    public class TenantDBConnection : EvdaviaObject, ITenantDBConnection
    {
        #region Properties

        public string DBCatalog { get; set; }

        public eConnectionTypes DBConnType { get; set; }

        public string DBPasswordEncrypted { get; set; }

        public string DBServer { get; set; }

        public string DBUser { get; set; }

        #endregion Properties


    }
}

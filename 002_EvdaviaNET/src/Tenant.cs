/*
 * Holds a tenant that is reached through its parent repository, and whose code lives either in the
 * process-wide session state or, for a db-native tenant, in the instance itself.
 */
using System;

using Evdavia.NET.Interfaces;

using ed = Evdavia.NET.Integration.Interfaces;

namespace Evdavia.NET
{
    public class Tenant : EvdaviaObject, ITenant
    {

        #region Constructors
        /// <summary>
        /// Initializes a new instance of this type
        /// </summary>
        public Tenant()
            : base()
        {
            
        }

        public Tenant(Boolean dbNative)
            : base()
        {
            // Marks the tenant as db-native, so Code reads and writes the private field instead of
            // the global session state.
            _dbNative = true;
            _tenantdbconn = null;
        }
        #endregion

        public IApplication Application
        {
            get
            {
                if (this.Parent != null)
                {
                    // The parent must be a repository; any other non-null parent makes this cast
                    // throw InvalidCastException.
                    IRepository repository = (IRepository)this.Parent;

                    return (IApplication)repository.Application;

                }
                return null;
            }
        }

        public IRepository Repository
        {
            get
            {
                if (this.Parent != null)
                {
                    return (IRepository)Parent;
                }
                return null;
            }
        }

        public string Code
        {
            get
            {
                // When the tenant is not db-native, every such tenant shares
                // GlobalSessionState.TenantCode, so setting Code on one changes it for all of
                // them.
                if (!_dbNative)
                    return GlobalSessionState.TenantCode;
                else
                    return _tenantcode;
            }
            set
            {
                if (!_dbNative)
                    GlobalSessionState.TenantCode = value;
                else
                    _tenantcode = value;
            }
        }

        public ITenantDBConnection DBConnection
        {
            get
            {
                return _tenantdbconn;
            }
            set
            {
                _tenantdbconn = value;
            }
        }

        private Boolean _dbNative;
        private string _tenantcode;
        private ITenantDBConnection _tenantdbconn;
    }
}

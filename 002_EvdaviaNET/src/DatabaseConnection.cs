using Evdavia.NET.Types;
using Evdavia.NET.Interfaces;

namespace Evdavia.NET
{
    /// <summary>
    /// Provides the DBConnection objects with a container.
    /// </summary>
    public class DatabaseConnection : IDatabaseConnectionDetails
    {
        //private member variables
        private eConnectionTypes dbType;
        /// <summary>
        /// A plain data holder that does no validation, so any value, null included, is stored as
        /// given.
        /// </summary>
        private string dbServer;
        private string dbCatalog;
        private string dbUser;
        /// <summary>
        /// The password is kept and returned as plain text, exactly as it was set.
        /// </summary>
        private string dbPassword;

        /// <summary>
        /// Gets or sets the name of the database catalog.
        /// </summary>
        public string Catalog
        {
            get
            {
                return dbCatalog;
            }
            set
            {
                dbCatalog = value;
            }
        }

        /// <summary>
        /// Gets or sets the type of database e.g. SQL Server.
        /// </summary>
        public eConnectionTypes ConnectionType
        {
            get
            {
                return dbType;
            }
            set
            {
                dbType = value;
            }
        }

        /// <summary>
        /// Gets or sets the database\'s password.
        /// </summary>
        public string Password
        {
            get
            {
                return dbPassword;
            }
            set
            {
                dbPassword = value;
            }
        }

        /// <summary>
        /// Gets or sets the database\'s server name.
        /// </summary>
        public string Server
        {
            get
            {
                return dbServer;
            }
            set
            {
                dbServer = value;
            }
        }

        /// <summary>
        /// Gets or sets the database\'s user id.
        /// </summary>
        public string User
        {
            get
            {
                return dbUser;
            }
            set
            {
                dbUser = value;
            }
        }
    }
}

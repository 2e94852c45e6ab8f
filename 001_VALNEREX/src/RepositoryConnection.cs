/*
 * Carries the server, catalog, user ID and password for a repository's database as four string
 * properties. The XmlAttribute markers make XmlSerializer write each one as an attribute with the
 * lowercase names server, catalog, userid and password on the connection's element, rather than as
 * child elements.
 */
using System.Xml.Serialization;

namespace VALNEREX
{
    /// <summary>
    /// Defines AX Raltaza 2008 database connection details
    /// </summary>
    public class RepositoryConnection
    {
        #region Public Properties

        [XmlAttribute("server")]
        public string Server
        {
            get
            {
                return mstrServer;
            }
            set
            {
                mstrServer = value;
            }
        }

        [XmlAttribute("catalog")]
        public string Catalog
        {
            get
            {                
                return mstrCatalog;
            }
            set
            {
                mstrCatalog = value;
            }
        }

        [XmlAttribute("userid")]
        public string UserID
        {
            get
            {
                return mstrUserID;
            }
            set
            {
                mstrUserID = value;
            }
        }

        [XmlAttribute("password")]
        public string Password
        {
            get
            {
                return mstrPassword;
            }
            set
            {
                mstrPassword = value;
            }
        }

        #endregion Public Properties

        #region Private Members

        /// <summary>
        /// These fields stay null until set. XmlSerializer omits an attribute whose string value is
        /// null.
        /// </summary>
        string mstrServer;
        string mstrCatalog;
        string mstrUserID;
        string mstrPassword;

        #endregion Private Members
    }
}

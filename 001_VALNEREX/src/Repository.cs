/*
 * Holds the settings of one repository as plain read-write properties exposed to COM: template and
 * cube paths, an engine name, a code, a storage type and connection details. Code outside the
 * assembly cannot call the constructor and gets new instances through
 * RepositoryManager.GetNewRepository.
 */
using System;
using System.Xml.Serialization;
using Microsoft.VisualBasic;
using System.Runtime.InteropServices;

namespace VALNEREX
{
    [ComVisible(true)]
    public class Repository
    {
        /// <summary>
        /// Internal, so instances are created inside the assembly, for example by
        /// RepositoryManager.GetNewRepository.
        /// </summary>
        internal Repository()
        {
        }

        #region Public Properties

        public string TemplatesPath
        {
            get
            {
                return mstrTemplatesPath;
            }
            set
            {
                mstrTemplatesPath = value;
            }
        }
        
        public string CubesPath
        {
            get
            {
                return mstrCubesPath;
            }
            set
            {
                mstrCubesPath = value;
            }
        }
        
        public string BIEngine
        {
            get
            {
                return mstrBIEngine;
            }
            set
            {
                mstrBIEngine = value;
            }
        }        

        public RepositoryType Type
        {
            get
            {
                return mRepositoryType;
            }
            set
            {
                mRepositoryType = value;
            }
        }
        
        /// <summary>
        /// The field initialiser supplies a new, empty RepositoryConnection, so a new repository
        /// returns a non-null connection until a caller assigns null.
        /// </summary>
        public RepositoryConnection Connection
        {
            get
            {
                return mobjRepositoryConnection;
            }
            set
            {
                mobjRepositoryConnection = value;
            }
        }

        public string Code
        {
            get
            {
                return mstrCode;
            }
            set
            {
                mstrCode = value;
            }
        }
        #endregion Properties

        #region Methods

        public void Delete()
        {
        }

        public void Backup(string backupPathWithName)
        {
        }

        public void Serialise()
        {
        }
        #endregion Methods

        #region Public Enumerations

        /// <summary>
        /// ACCESS and SQL have the explicit values 1 and 2. A new Repository's Type is therefore 0,
        /// which matches neither member until it is set.
        /// </summary>
        public enum RepositoryType
        {
            ACCESS = 1,
            SQL = 2
        }

        #endregion

        #region Private Members
        
        private string mstrTemplatesPath;
        private string mstrCubesPath;        
        private string mstrBIEngine;
        private string mstrCode;

        private RepositoryConnection mobjRepositoryConnection = new RepositoryConnection();

        private RepositoryType mRepositoryType;
        
        #endregion

    }
}

using System;
using System.Linq;
using System.Xml.Serialization;
using System.Collections.ObjectModel;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using System.IO;

namespace VALNEREX
{
    /// <summary>
    /// The manager of a set of repositories as defined in the repository configuration
    /// </summary>
    [ComVisible(true)]
    public abstract class RepositoryManager
    {
        #region Constructors and Destructors

        /// <summary>
        /// The nested instance that XmlSerializer builds while loading also runs this constructor.
        /// </summary>
        protected RepositoryManager(string productID, string repositoriesFileName)
        {
            mstrRepositoriesFile = repositoriesFileName;
            mstrProductID = productID;            
            
            // only load if the file exists - otherwise we'll be creating a new one
            if (File.Exists(mstrRepositoriesFile))
            {
                // the following line stops failure of the repostory manager object while the mananger app holds to important data.
                if (AppDomain.CurrentDomain.GetData("ReposDBBusy") == null)
                {
                    LoadFromFile();
                }
            }
        }

        #endregion Constructors and Destructors
               
        #region Public Properties        
        
        [XmlAttribute("productid")]
        public string ProductID
        {
            get
            {
                return mstrProductID;
            }
            set
            {
                mstrProductID = value;
            }
        }

        /// <summary>
        /// The collection of repositories that this product uses
        /// </summary>
        public Repository[] Repositories
        {
            get
            {
                return marrRepositories;
            }
            set
            {
                // Assigning the whole array keeps RepositoriesCollection in step, but replacing
                // one element of the array does not.
                marrRepositories = value;
                SyncCOM_Repositories();
            }
        }

        /// <summary>
        /// A smart collection of repositories that can be accessed from COM
        /// </summary>
        [XmlIgnore]
        public Microsoft.VisualBasic.Collection RepositoriesCollection
        {
            get
            {
                return mclnRepositories;
            }
        }

        #endregion Public Properties

        #region Public Methods

        /// <summary>
        /// Saves the repository details to the physical file
        /// </summary>
        public void Save()
        {
            // The empty default namespace keeps the root element free of a target namespace.
            XmlSerializer objSerializer = new XmlSerializer(this.GetType(), "");
            StreamWriter objWriter;
            
            // This overwrites any existing file, so the file always holds the full current list.
            objWriter = new StreamWriter(mstrRepositoriesFile); 
            
            objSerializer.Serialize(objWriter, this);            
            objWriter.Close();
        }

        /// <summary>
        /// Add the specified repository to the array of repositories
        /// </summary>
        /// <param name="newRepository">Repository to add</param>
        public void AddRepository(Repository newRepository)
        {
            // Grows the array by exactly one slot per call. For example, with 3 entries the upper
            // bound is 2, the array is resized to 4, and the new item goes to index 3.
            if (marrRepositories == null)
            {
                // no elements yet                
                marrRepositories = new Repository[1];
            }
            else
            {
                // resize, add the additional space                
                Array.Resize(ref marrRepositories, marrRepositories.GetUpperBound(0) + 1 + 1);
            }

            marrRepositories[marrRepositories.GetUpperBound(0)] = newRepository;
            // Rebuilds the COM collection so it matches the enlarged array.
            SyncCOM_Repositories();
        }

        /// <summary>
        /// Repository's constructor is internal, so code outside this library, including COM
        /// clients, gets new instances here.
        /// </summary>
        public Repository GetNewRepository()
        {
            return new Repository();
        }

        #endregion Public Methods

        #region Non-Public methods

        /// <summary>
        /// Loads repository information from file.
        /// </summary>
        void LoadFromFile()
        {
            XmlSerializer objSerializer = new XmlSerializer(this.GetType());
            StreamReader objReader;            

            // The serializer builds a separate RepositoryManager. Only its Repositories are copied
            // across, and this instance keeps its own file name and ProductID.
            objReader = new StreamReader(mstrRepositoriesFile);
            
            RepositoryManager repManager;
            try
            {
                // trips the reading of the repositories from file, until we're done. Then setting to null.
                AppDomain.CurrentDomain.SetData("ReposDBBusy", "TRUE");    
                repManager = (RepositoryManager)objSerializer.Deserialize(objReader);
            }
            finally
            {
                // Cleared straight after deserializing so that managers created later load normally.
                AppDomain.CurrentDomain.SetData("ReposDBBusy", null);            

                objReader.Close();
            }

            // Goes through the property setter so the COM collection is refilled.
            this.Repositories = repManager.Repositories;
        }

        /// <summary>
        /// Read the array of repositories into the smart collection
        /// </summary>
        void SyncCOM_Repositories()
        {
            // Cleared first, so a null array leaves an empty collection rather than stale items.
            mclnRepositories.Clear();

            if (marrRepositories == null)
            {
                return;
            }

            for (int iRepository = 0; iRepository <= marrRepositories.Length - 1; iRepository++)
            {
                // Items are added without keys, so COM callers reach them by 1-based position, in
                // array order.
                mclnRepositories.Add(marrRepositories[iRepository], null, null, null);
            }
        }

        #endregion Non public methods
        
        #region Private Members

        /// <summary>
        /// The file where all the repositories are recorded
        /// </summary>
        private string mstrRepositoriesFile;
        /// <summary>
        /// The array of Repository objects
        /// </summary>
        private Repository[] marrRepositories;
        /// <summary>
        /// A smart collection based on the underlying array of repositories
        /// </summary>
        private Microsoft.VisualBasic.Collection mclnRepositories = new Microsoft.VisualBasic.Collection();

        /// <summary>
        /// The unique ID for the product - defined as an integer in enum BICore.
        /// </summary>
        private string mstrProductID;


        #endregion Private Members
    }

    public class EvdaviaStandard_RepositoryManager : RepositoryManager
    {
        static string GetRepositoriesPath()
        {
            return "";
        }

        internal EvdaviaStandard_RepositoryManager()
            : base (new EvdaviaStandard().UniqueID, GetRepositoriesPath())
        {
        }        
    }

    public class RaltazaIntelligence_RepositoryManager : RepositoryManager
    {
        static string GetRepositoryFilePath()
        {
            // Reads SharedData under HKLM. An empty string is used as the default when the value
            // is absent.
            string data = (string)new Microsoft.VisualBasic.Devices.Computer().Registry.GetValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\RALTAZA International, Inc.\\RALTAZA\\Configuration", "SharedData", "");

            // Adds a trailing separator if the registry value lacks one.
            if (!string.IsNullOrEmpty(data) && data.Substring(data.Length - 1, 1) != "\\")
            { 
                data += "\\";
            }
            
            return data + "\\BXDATA\\BXRepositories.xml";
        }

        internal RaltazaIntelligence_RepositoryManager()
            : base(new RaltazaIntelligence().UniqueID, GetRepositoryFilePath())
        {
        }
    }
}

/*
 * Base for the products that BICore hands out. Each subclass supplies an ID string and a factory
 * for its own RepositoryManager. The RepositoryManager property calls that factory only on first
 * access and returns the stored result afterwards.
 */
namespace VALNEREX
{
    public abstract class BIProduct
    {
        #region Internal Properties

        /// <summary>
        /// Set by BICore when it builds the product, and read by BICore's cache lookup.
        /// </summary>
        internal BICore.ProductTypes ProductType
        {
            get
            {
                return mProductType;
            }
            set
            {
                mProductType = value;
            }
        }
        internal abstract string UniqueID { get; }
        
        #endregion

        #region Internal Methods

        protected internal abstract RepositoryManager GetMyRepositoryManager();

        #endregion

        #region Public Properties

        public RepositoryManager RepositoryManager
        {
            get
            {
                if (mobjRepositoryManager == null)
                {
                    mobjRepositoryManager = GetMyRepositoryManager();
                }
                return mobjRepositoryManager;
            }
        }

        #endregion

        #region Private Members
        /// <summary>
        /// The RepositoryManager for this product
        /// </summary>
        private RepositoryManager mobjRepositoryManager;
        /// <summary>
        /// The type of product
        /// </summary>
        private BICore.ProductTypes mProductType;

        #endregion
    }
}

/*
 * Hands out one shared product object per product type, but only after the caller has set
 * EntryPassword to the kernel's constant. Product checks the password, returns a product already
 * built for the requested type if there is one, and otherwise builds one through
 * GetInstanceOfProduct, sets its type and caches it. The cache belongs to the instance, so each
 * BICore keeps its own set of products.
 */
using System;
using System.Collections.Generic;

namespace VALNEREX
{
    /// <summary>
    /// The BI kernel. Delivers:
    ///     
    ///     1. Instantiation of requested products
    ///     2. Instance checking
    /// 
    /// Each product will encapsulate common data across all internal 
    /// </summary>
    public class BICore
    {
        #region Constructors and Destructors
        
        public BICore()
        {
        }

        #endregion Constructors and Destructors

        #region Public Properties

        /// <summary>
        /// Write-only. It must be set before any call to Product, because an unset value is null,
        /// differs from the constant and makes the check throw.
        /// </summary>
        public string EntryPassword
        {
            set { this.mstrSuppliedPassword = value; }
        }

        #endregion Public Properties
        
        #region Public Methods

        public BIProduct Product(ProductTypes type)
        {
            // The check runs before the cache is searched, so a wrong password yields no product,
            // not even one already built.
            AssertEntryPasswordValid();

            // A linear search that returns the first product whose type matches, so repeated calls
            // with the same type return the same object.
            foreach (BIProduct objProduct in mlstInstantiatedProducts)
            {
                if (objProduct.ProductType == type)
                {
                    return objProduct;
                }
            }

            BIProduct objNewProduct = GetInstanceOfProduct(type);
            this.mlstInstantiatedProducts.Add(objNewProduct);

            return objNewProduct;
        }

        #endregion Public Methods

        #region Internal/ Private Methods

        private void AssertEntryPasswordValid()
        {
            if (this.mstrSuppliedPassword != KERNEL_PASSWORD)
            {
                throw new Exception("Unauthorised access to kernel attempted");
            }
        }

        /// <summary>
        /// Maps each enum member to its concrete class and sets ProductType on the new object,
        /// which the cache search in Product relies on. A value matching neither case returns null.
        /// </summary>
        private BIProduct GetInstanceOfProduct(ProductTypes type)
        {
            BIProduct objBI = null;

            switch (type)
            {
                case ProductTypes.EvdaviaStandard:
                    objBI = new EvdaviaStandard();
                    break;
                case ProductTypes.RaltazaIntelligence:
                    objBI = new RaltazaIntelligence();
                    break;
            }

            if (objBI != null)
            {
                objBI.ProductType = type;
            }

            return objBI;
        }

        #endregion Internal Methods

        #region Public Enumerations

        public enum ProductTypes
        {
            EvdaviaStandard = 1,
            RaltazaIntelligence = 2
        }

        #endregion Public Enumerations

        #region Private Members

        /// <summary>
        /// Compared with the supplied password by ordinal string equality.
        /// </summary>
        const string KERNEL_PASSWORD = "*#_(81=~~";

        /// <summary>
        /// A list of products already created after calling Kernel.Product() for the first time
        /// to prevent product re-creation.
        /// </summary>
        private List<BIProduct> mlstInstantiatedProducts = new List<BIProduct>();
        
        private string mstrSuppliedPassword;
        #endregion Private Members

    }
}

namespace VALNEREX
{
    /// <summary>
    /// Product whose repositories are managed by EvdaviaStandard_RepositoryManager.
    /// </summary>
    internal class EvdaviaStandard : BIProduct
    {
        internal override string UniqueID
        {
            get
            {
                return "1";
            }
        }

        /// <summary>
        /// Called only once per product, through BIProduct.RepositoryManager, which caches the
        /// result.
        /// </summary>
        protected internal override RepositoryManager GetMyRepositoryManager()
        {
            return new EvdaviaStandard_RepositoryManager();
        }
    }
}

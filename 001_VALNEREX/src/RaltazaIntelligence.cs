/*
 * A product whose ID string is "2" and whose repositories are managed by a new
 * RaltazaIntelligence_RepositoryManager, which BIProduct then caches.
 */
namespace VALNEREX
{
    internal class RaltazaIntelligence : BIProduct
    {
        internal override string UniqueID
        {
            get
            {
                return "2";
            }
        }

        protected internal override RepositoryManager GetMyRepositoryManager()
        {
            return new RaltazaIntelligence_RepositoryManager();
        }
    }
}

namespace Evdavia.NET.Interfaces.Metabase
{
    /// <summary>A set of updates to the repository metabase (evdavia.svd): SQL statements, run in order.</summary>
    public interface IMetabaseUpdateSet
    {
        string[] All();
    }
}

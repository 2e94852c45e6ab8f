/*
 * Lists the repository's report folders by reading id and name from the metabase folder table, and
 * gives each Folder the repository as its Parent.
 */
using Evdavia.NET.Interfaces;
using Evdavia.NET.InternalConnectivity;
using q = Evdavia.NET.InternalObjects.MetabaseQuery;

namespace Evdavia.NET.InternalFolderObjects
{
    internal static class ObjectFolderDataInterface
    {
        /// <summary>The repository's report folders, by name.</summary>
        public static FolderCollection GetFolderObjects(Repository repository)
        {
            FolderCollection folders = new FolderCollection();
            foreach (object[] r in q.Rows(Connectivity.SVDConnectionString(repository), "SELECT [id], [name] FROM [folder] ORDER BY [name]"))
            {
                Folder f = new Folder();
                // The id is kept as text; GetReportObjects converts it back to a number for its
                // folder filter.
                f.ID = q.Str(r[0]);
                f.Name = q.Str(r[1]);
                f.Parent = repository;
                folders.Add(f);
            }
            return folders;
        }
    }
}

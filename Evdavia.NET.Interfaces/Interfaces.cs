/*
 * Declares the object model's interfaces, each an IEvdaviaObject with an ID and Name. The upward
 * links run from report to folder, folder to repository, and repository to application.
 * IDatabaseConnectionDetails stands apart, holding a server, catalog, credentials and a connection
 * type from Evdavia.NET.Types.
 */
using Evdavia.NET.Types;

namespace Evdavia.NET.Interfaces
{
    public interface IApplication : IEvdaviaObject { }

    public interface IRepository : IEvdaviaObject
    {
        IApplication Application { get; }
    }

    public interface IFolder : IEvdaviaObject
    {
        IRepository Repository { get; }
    }

    public interface IReport : IEvdaviaObject
    {
        /// <summary>
        /// A report offers its repository and application directly, besides the route through
        /// Folder.
        /// </summary>
        IFolder Folder { get; }
        IRepository Repository { get; }
        IApplication Application { get; }
    }

    public interface IParameter : IEvdaviaObject { }

    public interface ITenant : IEvdaviaObject
    {
        string Code { get; set; }
    }

    public interface ITenantDBConnection : IEvdaviaObject { }

    public interface IRequest : IEvdaviaObject { }

    public interface IImportFile : IEvdaviaObject { }

    public interface IConnection : IEvdaviaObject { }

    /// <summary>Where and how a database is reached.</summary>
    public interface IDatabaseConnectionDetails
    {
        eConnectionTypes ConnectionType { get; set; }
        string Server { get; set; }
        string Catalog { get; set; }
        string User { get; set; }
        string Password { get; set; }
    }
}

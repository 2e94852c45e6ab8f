using System;
using System.Collections.Generic;

namespace Evdavia.NET.Interfaces
{
    // The lists the object model hands out, each in the order its objects were read.
    [Serializable] public class RepositoryCollection : List<IRepository> { }
    [Serializable] public class FolderCollection : List<IFolder> { }
    [Serializable] public class ReportCollection : List<IReport> { }
    [Serializable] public class ParameterCollection : List<IParameter> { }
    [Serializable] public class TenantCollection : List<ITenant> { }
    [Serializable] public class RequestCollection : List<IRequest> { }
    [Serializable] public class ConnectionCollection : List<IConnection> { }
    [Serializable] public class ImportFilesCollection : List<IImportFile> { }
}

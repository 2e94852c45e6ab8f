-- The repository metabase (evdavia.svd): the tables and columns that the code reads and writes.
-- An id INTEGER PRIMARY KEY is numbered by the database, as an AutoNumber is.
CREATE TABLE [report] ([id] INTEGER PRIMARY KEY, [name] TEXT(255), [consolidator] INTEGER, [output_template] TEXT(255), [folder_id] INTEGER, [description] MEMO, [code] TEXT(50), [module_code] TEXT(50), [system_code] TEXT(50), [report_type] TEXT(50), [revision] INTEGER, [published] BIT DEFAULT 0, [is_cube] BIT DEFAULT 0, [is_etl] BIT DEFAULT 0, [show_only_no_row_masking] BIT DEFAULT 0, [locked] BIT DEFAULT 0, [unlock_password] TEXT(255), [unlock_on_copy] BIT DEFAULT 0);
CREATE TABLE [report_entity] ([id] INTEGER PRIMARY KEY, [report_id] INTEGER, [report_entity_type_id] INTEGER, [entity_id] INTEGER, [name] TEXT(255), [sequence_id] INTEGER, [operator_id] INTEGER, [default_value] TEXT(255));
CREATE TABLE [container] ([id] INTEGER PRIMARY KEY, [name] TEXT(255), [connection_info_id] INTEGER, [source] MEMO);
CREATE TABLE [expression] ([id] INTEGER PRIMARY KEY, [container_id] INTEGER, [name] TEXT(255), [data_type] INTEGER, [lookup_sql] MEMO, [is_date_lookup] BIT DEFAULT 0);
CREATE TABLE [acl] ([id] INTEGER PRIMARY KEY, [object_type_id] INTEGER, [object_id] INTEGER);
CREATE TABLE [ace] ([acl_id] INTEGER);
CREATE TABLE [tenant] ([id] INTEGER PRIMARY KEY, [code] TEXT(50), [name] TEXT(255));
CREATE TABLE [tenant_access] ([tenant_id] INTEGER, [object_id] INTEGER, [object_type_id] INTEGER);
CREATE TABLE [tenant_conn_cache] ([tenant_id] INTEGER, [conn_type_id] INTEGER, [db_server] TEXT(255), [db_catalog] TEXT(255), [db_uid] TEXT(255), [db_pswd] TEXT(255));
CREATE TABLE [simple_schedule] ([report_id] INTEGER);
CREATE TABLE [request] ([ID] INTEGER PRIMARY KEY, [name] TEXT(50), [ReportID] INTEGER, [TimeLogged] DATETIME, [StartTime] DATETIME, [UserName] TEXT(255), [UserPassword] TEXT(255), [ParameterString] MEMO, [FileFormat] INTEGER, [ExternalDataFile] TEXT(255), [tenant_id] INTEGER, [Status] INTEGER DEFAULT 0, [ExecutionSeconds] INTEGER, [CompletionTime] DATETIME, [ExecutionStatus] TEXT(255), [Errordetails] MEMO, [ErrNumber] INTEGER, [OutputFile] TEXT(255), [ProcessServer] TEXT(255), [ProcessID] INTEGER, [ExcelProcessID] INTEGER, [RequestTerminate] INTEGER DEFAULT 0, [SysApp] TEXT(255), [SysMachine] TEXT(255), [SysUser] TEXT(255), [DeliveryMethod] INTEGER, [ScheduledFor] DATETIME);
CREATE TABLE [request_archive] ([ID] INTEGER, [name] TEXT(50), [ReportID] INTEGER, [TimeLogged] DATETIME, [StartTime] DATETIME, [UserName] TEXT(255), [UserPassword] TEXT(255), [ParameterString] MEMO, [FileFormat] INTEGER, [ExternalDataFile] TEXT(255), [tenant_id] INTEGER, [Status] INTEGER DEFAULT 0, [ExecutionSeconds] INTEGER, [CompletionTime] DATETIME, [ExecutionStatus] TEXT(255), [Errordetails] MEMO, [ErrNumber] INTEGER, [OutputFile] TEXT(255), [ProcessServer] TEXT(255), [ProcessID] INTEGER, [ExcelProcessID] INTEGER, [RequestTerminate] INTEGER DEFAULT 0, [SysApp] TEXT(255), [SysMachine] TEXT(255), [SysUser] TEXT(255), [DeliveryMethod] INTEGER, [ScheduledFor] DATETIME);
CREATE TABLE [company] ([name] TEXT(255), [std_licenses] INTEGER);
CREATE TABLE [connection_info] ([id] INTEGER PRIMARY KEY, [connection_type_id] INTEGER, [name] TEXT(255), [db_server] TEXT(255), [db_catalog] TEXT(255), [db_uid] TEXT(255), [db_pswd] TEXT(255), [is_auto] BIT DEFAULT 0, [is_consolidation] BIT DEFAULT 0);
CREATE TABLE [connection_type] ([id] INTEGER PRIMARY KEY, [format] TEXT(255));
CREATE TABLE [master] ([security_on] BIT);
CREATE TABLE [sec_user] ([id] INTEGER PRIMARY KEY, [name] TEXT(255), [role_name] TEXT(50), [password] TEXT(255), [tenant_id] INTEGER);
CREATE TABLE [folder] ([id] INTEGER PRIMARY KEY, [name] TEXT(255));

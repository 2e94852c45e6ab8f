using System;
using Evdavia.NET;
using Evdavia.NET.Integration.Interfaces;
using Evdavia.NET.Interfaces;
using Evdavia.NET.Types;

namespace Evdavia.NET
{
    /// <summary>
    /// Report Request Objects
    /// </summary>
	public class Request : EvdaviaObject, IRequest
    {

        /// <summary>
        /// Setters in this class are internal, so outside callers can read a request but cannot
        /// change it, except for TenantID.
        /// </summary>
        private eRequestStatus _Status;

        /// <summary>
        /// gets the request status from the context of the SubmitRequest function
        /// </summary>
        /// <remarks>
        /// Use to set the processing state of the request
        /// </remarks>
        public eRequestStatus Status
        {
            get
            {
                return _Status;
            }
            internal set
            {
                _Status = value;
            }
        }

        private long _ExecutionSeconds;

        /// <summary>
        /// gets the intermediary duration in seconds that the report took to process up to the status of report extraction
        /// </summary>
        public long ExecutionSeconds
        {
            get
            {
                return _ExecutionSeconds;
            }
            internal set
            {
                _ExecutionSeconds = value;
            }
        }

        private Int64 _ReportId;

        /// <summary>
        /// gets the report id to be run by the submit request function
        /// </summary>
        public Int64 ReportId
        {
            get
            {
                return _ReportId;
            }
            internal set
            {
                _ReportId = value;
            }
        }

        private DateTime _TimeLogged;

        /// <summary>
        /// gets the actual time that the submit request function was invoked
        /// </summary>
        public DateTime TimeLogged
        {
            get
            {
                return _TimeLogged;
            }
            internal set
            {
                _TimeLogged = value;
            }
        }

        private DateTime _StartTime;

        /// <summary>
        /// gets the timestamp that the processing of the report started
        /// </summary>
        public DateTime StartTime
        {
            get
            {
                return _StartTime;
            }
            internal set
            {
                _StartTime = value;
            }
        }

        private string _UserName;

        /// <summary>
        /// gets the user name that the report is to process under
        /// </summary>
        public string UserName
        {
            get
            {
                return _UserName;
            }
            internal set
            {
                _UserName = value;
            }
        }

        private string _UserPassword;

        /// <summary>
        /// gets the password of the userneme that the report is to process under
        /// </summary>
        public string UserPassword
        {
            get
            {
                return _UserPassword;
            }
            internal set
            {
                _UserPassword = value;
            }
        }

        private string _ParameterString;

        /// <summary>
        /// gets the parameterstring that the report depends on, can be used at runtime formation of emails and file names
        /// </summary>
        public string ParameterString
        {
            get
            {
                return _ParameterString;
            }
            internal set
            {
                _ParameterString = value;
            }
        }

        private DateTime _CompletionTime;

        /// <summary>
        /// gets the completion time of the report
        /// </summary>
        public DateTime CompletionTime
        {
            get
            {
                return _CompletionTime;
            }
            internal set
            {
                _CompletionTime = value;
            }
        }

        private string _ExecutionStatus;

        /// <summary>
        /// gets the execution status of the report, such as completed, failed or running
        /// </summary>
        public string ExecutionStatus
        {
            get
            {
                return _ExecutionStatus;
            }
            internal set
            {
                _ExecutionStatus = value;
            }
        }

        private string _Errordetails;

        /// <summary>
        /// gets the textual error description if the report failed to process succesfully
        /// </summary>
        public string Errordetails
        {
            get
            {
                return _Errordetails;
            }
            internal set
            {
                _Errordetails = value;
            }
        }

        private long _ErrNumber;

        /// <summary>
        /// gets the numeric value of the error type that the report failed on if it did not complete
        /// </summary>
        public long ErrNumber
        {
            get
            {
                return _ErrNumber;
            }
            internal set
            {
                _ErrNumber = value;
            }
        }

        private long _InstanceID;

        /// <summary>
        /// gets the unique identifier of the report request
        /// </summary>
        /// <remarks>Can be used to monitor progress or recall the report request result details</remarks>
        public long InstanceID
        {
            get
            {
                return _InstanceID;
            }
            internal set
            {
                _InstanceID = value;
            }
        }

        private string _OutputFile;

        /// <summary>
        /// gets the name of the file that the report produces. may be affected by the filename mask formats, but without any path details
        /// </summary>
        public string OutputFile
        {
            get
            {
                return _OutputFile;
            }
            internal set
            {
                _OutputFile = value;
            }
        }

        private string _ProcessServer;

        /// <summary>
        /// gets the name of the process server that processed the report
        /// </summary>
        public string ProcessServer
        {
            get
            {
                return _ProcessServer;
            }
            internal set
            {
                _ProcessServer = value;
            }
        }

        private long _ProcessID;

        /// <summary>
        /// gets the process id of the application during the report request time window
        /// </summary>
        /// <remarks>Can be used to identify active processes inside of an Operating System Process List or Task manager window</remarks>
        public long ProcessID
        {
            get
            {
                return _ProcessID;
            }
            internal set
            {
                _ProcessID = value;
            }
        }

        private long _ExcelProcessID;

        /// <summary>
        /// gets the process id of the spawned excel instance for processes utilising the Evdavia Excel Automation Plugin during the report request time window
        /// </summary>
        public long ExcelProcessID
        {
            get
            {
                return _ExcelProcessID;
            }
            internal set
            {
                _ExcelProcessID = value;
            }
        }

        /// <summary>
        /// Stored as a number rather than a bool, in the same form as the other numeric request
        /// fields.
        /// </summary>
        private long _RequestTerminate;

        /// <summary>
        /// indicates a request to terminate the request before it completes
        /// </summary>
        public long RequestTerminate
        {
            get
            {
                return _RequestTerminate;
            }
            internal set
            {
                _RequestTerminate = value;
            }
        }

        /// <summary>
        /// The value is an id from the file_format table, not an enum.
        /// </summary>
        private long _FileFormat;

        /// <summary>
        /// gets the fileformat id of the report request as defined in the file_format table
        /// </summary>
        public long FileFormat
        {
            get
            {
                return _FileFormat;
            }
            internal set
            {
                _FileFormat = value;
            }
        }

        private string _SysApp;

        /// <summary>
        /// gets the executable name of the application invoking the report request
        /// </summary>
        public string SysApp
        {
            get
            {
                return _SysApp;
            }
            internal set
            {
                _SysApp = value;
            }
        }

        private string _SysMachine;

        /// <summary>
        /// gets the machine name of the application invoking the report request
        /// </summary>
        public string SysMachine
        {
            get
            {
                return _SysMachine;
            }
            internal set
            {
                _SysMachine = value;
            }
        }

        private string _SysUser;

        /// <summary>
        /// gets the profile name of the application invoking the report request
        /// </summary>
        public string SysUser
        {
            get
            {
                return _SysUser;
            }
            internal set
            {
                _SysUser = value;
            }
        }

        /// <summary>
        /// The value is an id recorded in report_request, not an enum.
        /// </summary>
        private long _DeliveryMethod;

        /// <summary>
        /// gets the id of the delivery method from the report_request table that the report was delivered by
        /// </summary>
        public long DeliveryMethod
        {
            get
            {
                return _DeliveryMethod;
            }
            internal set
            {
                _DeliveryMethod = value;
            }
        }

        private DateTime _ScheduledFor;

        /// <summary>
        /// gets the scheduled for date recorded in the report_request table for the execution
        /// </summary>
        public DateTime ScheduledFor
        {
            get
            {
                return _ScheduledFor;
            }
            internal set
            {
                _ScheduledFor = value;
            }
        }
        private string _ExternalDataFile;

        /// <summary>
        /// gets the external data file reference that was used to populate the data in this report
        /// </summary>
        public string ExternalDataFile
        {
            get
            {
                return _ExternalDataFile;
            }
            internal set
            {
                _ExternalDataFile = value;
            }
        }

        /// <summary>
        /// Unlike the other properties here, this one has a public setter.
        /// </summary>
        private long _TenantID;

        /// <summary>
        /// Gets or sets the tenant ID.
        /// </summary>
        /// <value>The tenant ID.</value>
        public long TenantID
        {
            get 
            {
                return _TenantID;
            }
            set
            {
                _TenantID = value;
            }
        }
    }     
}

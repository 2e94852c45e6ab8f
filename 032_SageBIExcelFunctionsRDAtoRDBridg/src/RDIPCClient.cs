/*
 * Calls a server over a named pipe, as RDAIPCClient does, but under a different pipe-name prefix
 * and with RDAToRDRequest codes for reloading the add-in and working with layouts. Each method
 * clears Error, connects within one second, writes a framed request, waits, reads the Response,
 * closes the pipe and copies a FAIL reply's text into Error. Unlike RDAIPCClient, ConnectPipe
 * reuses the stream created by the constructor instead of building a new one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO.Pipes;
using System.Diagnostics;
using Sage.BI.Data.MemoryDB;

namespace Sage.BI.ExcelFunctions.RDAtoRDBridge
{
    public class RDIPCClient
    {
        const int TIMEOUT = 1000;

        #region Constants
        private const string PARAM_DELIMITER = "^%&PARAMDELIM&%^";
        /// <summary>
        /// Separates layout names in the GetListOfLayouts reply.
        /// </summary>
        private const string CONST_LIST_DELIMITER = "^%&LISTDELIMITER&%^";
        #endregion

        #region Variables
        private NamedPipeClientStream _pipeClient;

        private Exception _error;
        #endregion

        #region Constructors
        /// <summary>
        /// Targets a pipe named with the calling process's ID.
        /// </summary>
        public RDIPCClient()
        {
            SetupClient(Process.GetCurrentProcess().Id);
        }

        public RDIPCClient(int serverProcessID)
        {
            SetupClient(serverProcessID);
        }
        #endregion

        #region Properties
        public Exception Error
        {
            get { return _error; }
        }
        #endregion Properties

        #region Methods

        private void SetupClient(int processID)
        {

            // The name is a fixed prefix plus the process ID in decimal; the ID itself is not
            // kept.
            _pipeClient = new NamedPipeClientStream("RDASERVER_9629a2ae-0505-446e-b89f-98e7a4597066_" + processID);
        }

        /// <summary>
        /// Connects the stream held in _pipeClient. Only a timeout is caught and returned through
        /// error; other exceptions propagate.
        /// </summary>
        private bool ConnectPipe(ref Exception error)
        {
            try
            {
                _pipeClient.Connect(TIMEOUT);
                error = null;
                return true;
            }
            catch (TimeoutException tex)
            {

                error = tex;
                return false;
            }
        }

        /// <summary>
        /// Sends the config name as the payload; null or empty is sent as a zero-length payload.
        /// </summary>
        public void ReloadRDAAddIn(string multiversionConfigNameToActivate)
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(RDAToRDRequest.RequestTypes.ReloadRDAAddIn, multiversionConfigNameToActivate);
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
            }            
            
        }
       

        /// <summary>
        /// Returns the reply text, or an empty string both on timeout and on a FAIL reply, so only
        /// Error tells a failure apart from an empty success.
        /// </summary>
        public string ReloadRDAAddIn_GetMultiVerConfigNameToActivate()
        {
            string multiVersionConfigFileNameToActivate = "";
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return "";

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(RDAToRDRequest.RequestTypes.ReloadRDAAddIn_GetMultiVerConfigNameToActivate, " ");
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
                return "";
            }
            else
            {
                multiVersionConfigFileNameToActivate = response.Data;
            }

            return multiVersionConfigFileNameToActivate;
        }

        /// <summary>
        /// Returns null on timeout and an empty list on a FAIL reply. A successful reply is split
        /// on the list delimiter, keeping empty entries: "A", delimiter, "B" gives two names, while
        /// an empty reply gives one empty name.
        /// </summary>
        public List<string> GetListOfLayouts()
        {
            List<string> layouts = new List<string>();
            string unformattedList = "";

            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return null;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(RDAToRDRequest.RequestTypes.GetListOfLayouts, " ");
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
            }
            else
            {
                unformattedList = response.Data;
                layouts = unformattedList.Split(new string[] { CONST_LIST_DELIMITER }, StringSplitOptions.None).ToList();

            }

            return layouts;
        }

        /// <summary>
        /// Sends the layout name as the payload; failure is reported only through Error.
        /// </summary>
        public void GenerateThisLayout(string layoutName)
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(RDAToRDRequest.RequestTypes.GenerateThisLayout, layoutName);
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
            }
        }


        /// <summary>
        /// Sends the OpenManageLayouts code with a one-space payload; a FAIL reply sets Error.
        /// </summary>
        public void OpenManageLayouts()
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(RDAToRDRequest.RequestTypes.OpenManageLayouts, " ");
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
            }
        }


        #endregion

    }
}

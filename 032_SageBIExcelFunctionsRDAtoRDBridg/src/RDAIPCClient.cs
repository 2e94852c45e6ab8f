/*
 * Calls a server process over a named pipe whose name ends in that process's ID, with one request
 * per public method. Every method follows the same round trip: clear Error, connect within one
 * second, set the read mode from Protocol, write a framed request, wait, read the Response, close
 * the pipe, and copy a FAIL reply's text into Error. A connection timeout is also reported through
 * Error rather than thrown, so callers check Error after each call. The value returned on failure
 * differs by method: null, an empty string, zero or an empty list.
 */
using System;
using System.Collections.Generic;
using System.IO.Pipes;
using System.Diagnostics;
using Sage.BI.Data.MemoryDB;
using System.IO;
using System.Xml.Serialization;

namespace Sage.BI.ExcelFunctions.RDAtoRDBridge
{
    public class RDAIPCClient
    {
        /// <summary>
        /// Connection timeout in milliseconds, passed to NamedPipeClientStream.Connect.
        /// </summary>
        const int TIMEOUT = 1000;

        #region Constants
        private const string PARAM_DELIMITER = "^%&PARAMDELIM&%^";
        #endregion

        #region Variables
        private NamedPipeClientStream _pipeClient;
        /// <summary>
        /// Kept so ConnectPipe can rebuild the stream for the same server on each call.
        /// </summary>
        private int _serverProcessID;
       
        /// <summary>
        /// Last failure: either a TimeoutException from connecting or an Exception carrying a FAIL
        /// reply's text; null after a successful call.
        /// </summary>
        private Exception _error;
        #endregion

        #region Constructors
        /// <summary>
        /// Targets a server hosted in the calling process by using the current process ID.
        /// </summary>
        public RDAIPCClient()
        {
            SetupClient(Process.GetCurrentProcess().Id);
        }

        public RDAIPCClient(int serverProcessID)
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

        /// <summary>
        /// The pipe name is a fixed prefix plus the decimal process ID, so process 4242 connects to
        /// the prefix followed by 4242 on the local machine.
        /// </summary>
        private void SetupClient(int processID)
        {

            _serverProcessID = processID;
            _pipeClient = new NamedPipeClientStream("RDASERVER_0bf6a1a8-6a88-4653-ab43-01fc8f248c93_" + processID);
        }

        /// <summary>
        /// Creates a fresh stream before connecting because each public method closes the previous
        /// one. Only a timeout is caught and returned through error; any other exception from
        /// Connect propagates to the caller.
        /// </summary>
        private bool ConnectPipe(ref Exception error)
        {
            try
            {
                SetupClient(_serverProcessID);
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
        /// Sends the XML query text as the payload and turns the XML reply into an IResultSet.
        /// Returns null, with Error set, when the connection times out or the server answers FAIL.
        /// </summary>
        public IResultSet ExecuteXMLQuery(string xmlQuery)
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return null;

            IResultSet rs = null;                     

            // The read mode must be set after connecting, because the pipe handle does not exist
            // before Connect.
            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.ExecuteXMLQuery, xmlQuery);
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            // Where message mode exists, waits for the server to read the request and busy-waits on
            // IsMessageComplete before reading.
            Protocol.WaitForResponse(_pipeClient);

            // The whole reply must be read before the pipe is closed below.
            Response response = Protocol.GetResponse(_pipeClient);
            string xResultSet = response.Data;

            // The pipe is closed after each call; the next call on the same instance opens a new
            // stream in ConnectPipe.
            _pipeClient.Close();

            // A FAIL reply's data is the error text, which becomes Error's message.
            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(xResultSet);
                return null;
            }                    
           
            // Any reply other than FAIL is treated as serialized result-set XML.
            rs = Sage.BI.Data.MemoryDB.Serializer.DeserializeXMLToResultSet(xResultSet); 

            return rs;
        }

        /// <summary>
        /// Asks the server to show its task pane. The payload is a single space, and the reply's
        /// text is used only when the reply is FAIL.
        /// </summary>
        public void ShowTaskPane()
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.ShowTaskPane, " ");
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
        /// Same round trip with the StartRDAddInDataLoad code. Nothing is returned, so failure is
        /// visible only through Error.
        /// </summary>
        public void StartRDAddInDataLoad()
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.StartRDAddInDataLoad, " ");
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
        /// Sends the TurnOnAutoDataLoad code with a one-space payload; a FAIL reply sets Error.
        /// </summary>
        public void TurnOnAutoDataLoad()
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.TurnOnAutoDataLoad, " ");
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
        /// Sends the TurnOffAutoDataLoad code and otherwise mirrors TurnOnAutoDataLoad.
        /// </summary>
        public void TurnOffAutoDataLoad()
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.TurnOffAutoDataLoad, " ");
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
        /// Returns the reply text as the config text. A timeout returns an empty string but a FAIL
        /// reply returns null, so callers must handle both.
        /// </summary>
        public string GetRDAConfigText()
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return "";

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.GetConfigFileText, "GETCONFIGFILETEXT");
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            string configText = response.Data;
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
                return null;
            }
            return configText;
        }

        /// <summary>
        /// Passes -1 as the account limit, which is sent to the server as the text "-1".
        /// </summary>
        public List<string[]> GetAccountsForLink(string link)
        {
            return GetAccountsForLink(link, -1);
        }

        /// <summary>
        /// Returns null when the connection times out, an empty list when the server answers FAIL,
        /// and otherwise the XML-deserialized list of string arrays.
        /// </summary>
        public List<string[]> GetAccountsForLink(string link, int maxAccountsToReturn)
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return null;

            List<string[]> accounts = new List<string[]>();
         
            _pipeClient.ReadMode = Protocol.TransmissionMode;

            // Joins the two parameters with the delimiter; link "L1" and limit 50 give
            // "L1^%&PARAMDELIM&%^50".
            string requestText = Request.MakeParamsString(link, maxAccountsToReturn.ToString());
            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.GetAccountsForLink, requestText);
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            string xAccounts = response.Data;
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
                return accounts;
            }

            // The reply data must be XmlSerializer output for List<string[]>; malformed XML throws
            // from Deserialize instead of setting Error.
            XmlSerializer x = new XmlSerializer(typeof(List<string[]>));
            StringReader sr = new StringReader(xAccounts);

            accounts = (List<string[]>)x.Deserialize(sr);
            sr.Close();

            return accounts;

            
        }

        public List<string[]> GetAccountsForAttribute(string attributeName, string attributeValue)
        {
            return GetAccountsForAttribute(attributeName, attributeValue, -1);
        }

        /// <summary>
        /// Same contract as GetAccountsForLink, but with three parameters: name, value and limit.
        /// </summary>
        public List<string[]> GetAccountsForAttribute(string attributeName, string attributeValue, int maxAccountsToReturn)
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return null;

            List<string[]> accounts = new List<string[]>();

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            // Yields name, delimiter, value, delimiter, limit. If attributeName is empty,
            // MakeParamsString adds no delimiter before the value, so the server sees two
            // parameters instead of three.
            string requestText = Request.MakeParamsString(attributeName, attributeValue, maxAccountsToReturn.ToString());            
            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.GetAccountsForAttribute, requestText);
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            string xAccounts = response.Data;
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
                return accounts;
            }

            XmlSerializer x = new XmlSerializer(typeof(List<string[]>));
            StringReader sr = new StringReader(xAccounts);

            accounts = (List<string[]>)x.Deserialize(sr);
            sr.Close();

            return accounts;


        }


        /// <summary>
        /// Returns 0 on timeout, on a FAIL reply, and when the reply text is not an integer, since
        /// TryParse leaves returnValue at 0.
        /// </summary>
        public int GetMaxSizeInBytesForAllAccountsLink()
        {
            int returnValue = 0;

            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return 0;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.GetMaxSizeInBytesForAllAccountsLink, " ");
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            string maxSize = response.Data;
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
                return returnValue;
            }
            int.TryParse(maxSize, out returnValue);
            return returnValue;
        }

        /// <summary>
        /// Sends the UpdateLayoutsList code with a one-space payload; a FAIL reply sets Error.
        /// </summary>
        public void UpdateLayoutsList()
        {
            _error = null;

            //connect to the pipe first. Allow for TIMEOUT connection time.
            if (!ConnectPipe(ref _error))
                return;

            _pipeClient.ReadMode = Protocol.TransmissionMode;

            byte[] requestMessageBytes = Protocol.MakeRequestMessage(Request.RequestTypes.UpdateLayoutsList, " ");
            _pipeClient.Write(requestMessageBytes, 0, requestMessageBytes.Length);

            Protocol.WaitForResponse(_pipeClient);

            Response response = Protocol.GetResponse(_pipeClient);
            _pipeClient.Close();

            if (response.ResponseType == Response.ResponseTypes.FAIL)
            {
                _error = new Exception(response.Data);
            }


        }

        #endregion Methods

    }
}

/*
 * Holds one request code and its text for the requests RDAIPCClient sends, as rebuilt by
 * Protocol.GetRequest. It also packs parameters into one delimited string and back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO.Pipes;
using Sage.BI.Data.MemoryDB;

namespace Sage.BI.ExcelFunctions.RDAtoRDBridge
{
    public class Request
    {
        #region Constants
        private const string PARAM_DELIMITER = "^%&PARAMDELIM&%^";
        #endregion Constants

        #region Constructors
        public Request(RequestTypes requestType, string data)
        {
            this.Data = data;
            this.RequestType = requestType;
        }
        #endregion Constructors

        #region Properties
        public string Data
        {
            get;
            private set;
        }

        public RequestTypes RequestType
        {
            get;
            private set;
        }
        #endregion Properties

        #region Methods
        /// <summary>
        /// Same join as RDAToRDRequest, with the same delimiter text. The delimiter is added only
        /// after a non-empty prefix, so ("", "x", "5") gives x, delimiter, 5: two parameters rather
        /// than three.
        /// </summary>
        public static string MakeParamsString(params string[] parameters)
        {
            string retVal = "";
            foreach (string param in parameters)
            {
                if (!string.IsNullOrEmpty(retVal))
                {
                    retVal += PARAM_DELIMITER;
                }
                retVal += param;
            }
            return retVal;
        }

        /// <summary>
        /// Splits on the delimiter and keeps empty entries as "". For example, "5", delimiter,
        /// delimiter yields "5", "", "", while null or empty input yields no parameters.
        /// </summary>
        public static string[] GetParamsFromString(string parameterString)
        {
            List<string> parameters = new List<string>();
            if (!string.IsNullOrEmpty(parameterString))
            {
                string[] splitRetVal = parameterString.Split(new string[] { PARAM_DELIMITER }, StringSplitOptions.None);
                foreach (string val in splitRetVal)
                {
                    if (!string.IsNullOrEmpty(val))
                    {
                        parameters.Add(val);
                    }
                    else
                    {
                        parameters.Add("");
                    }
                }
            }

            return parameters.ToArray();
        }
        #endregion Methods


        /// <summary>
        /// Codes 1 to 10 are written as the frame's type field, and GetRequest casts that field
        /// back to this enum.
        /// </summary>
        public enum RequestTypes
        {
            ExecuteXMLQuery = 1,
            ShowTaskPane = 2,
            GetConfigFileText = 3,
            GetAccountsForLink = 4,
            GetMaxSizeInBytesForAllAccountsLink = 5,
            StartRDAddInDataLoad = 6,
            TurnOnAutoDataLoad = 7,
            TurnOffAutoDataLoad = 8,
            GetAccountsForAttribute = 9,
            UpdateLayoutsList = 10
        }
    }
}

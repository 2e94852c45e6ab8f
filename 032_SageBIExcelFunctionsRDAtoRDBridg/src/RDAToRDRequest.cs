/*
 * Holds one request code and its text for the requests RDIPCClient sends. It also packs several
 * parameters into one string and back, using a fixed delimiter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO.Pipes;
using Sage.BI.Data.MemoryDB;

namespace Sage.BI.ExcelFunctions.RDAtoRDBridge
{
    public class RDAToRDRequest
    {
        #region Constants
        private const string PARAM_DELIMITER = "^%&PARAMDELIM&%^";
        #endregion Constants

        #region Constructors
        public RDAToRDRequest(RequestTypes requestType, string data)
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
        /// Joins parameters with the delimiter, adding it only once the result is non-empty. So
        /// ("a", "", "b") gives a, delimiter, delimiter, b, but a leading empty parameter adds
        /// nothing: ("", "b") gives just b.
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
        /// Splits on the delimiter and keeps empty entries, so a, delimiter, delimiter, b gives
        /// "a", "", "b"; null or empty input gives an empty array.
        /// </summary>
        public static string[] GetParamsFromString(string parameterString)
        {
            List<string> parameters = new List<string>();
            if (! string.IsNullOrEmpty(parameterString))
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
        /// Numbered from 1 and sent as the frame's type code; the numbers overlap
        /// Request.RequestTypes.
        /// </summary>
        public enum RequestTypes
        {
            ReloadRDAAddIn = 1,
            ReloadRDAAddIn_GetMultiVerConfigNameToActivate = 2,
            OpenManageLayouts = 3,
            GetListOfLayouts = 4,
            GenerateThisLayout = 5
        }
    }
}

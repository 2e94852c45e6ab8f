/*
 * Holds a reply's result code and text. On FAIL the clients turn Data into Error's message; on any
 * other code Data carries the result.
 */
using System.IO.Pipes;
using Sage.BI.Data.MemoryDB;

namespace Sage.BI.ExcelFunctions.RDAtoRDBridge

{
    public class Response
    {
        #region Constructors
        public Response(ResponseTypes responseType, string data)
        {
            this.Data = data;
            this.ResponseType = responseType;
        }
        #endregion Constructors

        #region Properties
        public string Data
        {
            get;
            private set;
        }

        public ResponseTypes ResponseType
        {
            get;
            private set;
        }
        #endregion Properties

        public enum ResponseTypes
        {
            SUCCESS = 1,
            FAIL = 2
        };
    }
}

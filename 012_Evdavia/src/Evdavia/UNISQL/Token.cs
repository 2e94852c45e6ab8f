/*
 * Pairs an integer id with a runtime type and builds a fresh ISQLEater from that type on each
 * GetNew call, so Type must be set first.
 */
using System;
using SQL_Planner.Interfaces;
using ADODB;
using System.Windows.Forms;
using Microsoft.SqlServer.Server;

namespace Evdavia.UNISQL
{
    public class Token 
    {
        #region [Props/Methods] 
        #region TokenID
        private int _tokenID;
        public int TokenID
        {
            get { return this._tokenID; }
            set { this._tokenID = value; }
        }
        #endregion TokenID
        #region Type
        private Type _type;
        public Type Type
        {
            get { return this._type; }
            set { this._type = value; }
        }
        public ISQLEater GetNew()
        {
            // Uses the type's parameterless constructor; an instance not implementing ISQLEater
            // yields null.
            return Type.Assembly.CreateInstance(Type.FullName) as ISQLEater;

        }

      
      
        #endregion Type
        #endregion [Props/Methods] 
    }
}

/*
 * Holds a table name plus the eaten text portion and its result, but refuses to parse SQL text
 * itself.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;
using System;
using Evdavia.UNISQL.Hints;

/* ====================================================
 * Beginning table :
 * syntax : schema.table name
 * ==================================================== */
namespace SQL_Planner.SQL_Token_Types.Database
{
    class TABLE : ISQLEater
    {
        public string TableName { get; set; }

        public string AtePortion { get; set; }
        public EatResult AteResult { get; set; }

        /// <summary>
        /// Every call throws, whatever the input, including null or empty text, so no result is
        /// ever returned.
        /// </summary>
        public EatResult TryEat(string SQLDinner)
        {
            throw new Exception("I cannot eat SQL statements directly");
        }


    }
}

/*
 * Recognises the NVARCHAR keyword at the start of SQL text and prints the type back out, with a
 * length if one is set. TryEat keeps its outcome on the instance as well as returning it. Size and
 * HasSize are set from outside and are read only by ToString.
 */
using Evdavia.UNISQL;
using Evdavia.UNISQL.Interfaces;

using SQL_Planner;
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.DataTypes
{
    public class NVARCHAR : ISQLEater ,IDataType_1Dimension
    {

        private int _size;
        public int Size
        {
            set
            {
                _size = value;
            }
            get
            {
                return _size;
            }
        }

        /// <summary>
        /// HasSize alone decides whether ToString shows Size, so a Size of 0 with HasSize true
        /// still prints "(0)".
        /// </summary>
        private bool _hasSize;
        public bool HasSize
        {
            set
          {
                _hasSize = value;
            }
            get
            {
                return _hasSize;
            }
        }


        private EatResult eateresult;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult er = new EatResult();
            er.Eater = this;
            er.AteSomething = false;
            er.AtePortion = "";
            // This guard stops Substring(0, 8) from throwing on text shorter than the keyword;
            // null text would throw here on Length.
            if (SQLDinner.Length >= 8)
            {
                if ( Utilities.IsBeginMatchAndFollowedByWhiteSpaceOrRoundBracketOrComma("NVARCHAR", SQLDinner) ) 
                {
                    er.AteSomething = true;
                    // The eight characters are copied from the input, so they keep their original
                    // casing.
                    er.AtePortion = SQLDinner.Substring(0, 8);
                }
            }
            // Each call overwrites the stored result, so a failed attempt leaves AtePortion empty.
            this.AtePortion = er.AtePortion;
            this.AteResult = er;
            return er;
        }

        public EatResult AteResult
        {
            set
            {
                eateresult = value;
            }
            get
            {
                return eateresult;
            }
        }

        private string atePortion;
        public string AtePortion
        {
            set
            {
                atePortion = value;
            }
            get
            {
                return atePortion;
            }
        }

        public override string ToString()
        {
            // With HasSize true and Size 50 this gives "NVARCHAR (50)"; with HasSize false it
            // gives plain "NVARCHAR".
            return "NVARCHAR" + (HasSize ? string.Format(" ({0})", Size.ToString()) : "");
        }
    }
}

/*
 * Recognises the CHAR keyword at the start of a SQL string and can hold an optional size. TryEat
 * builds an EatResult and copies it into AteResult and AtePortion, so those properties always
 * reflect the latest call.
 */
using System.Xml.Serialization;
using System.Drawing.Design;
using System.Data.SqlServerCe;
using SQL_Planner;

using SQL_Planner.SQL_Patterns;
using SQL_Planner.Interfaces;
using SQL_Planner.SQL_Token_Types.Keywords;
using Evdavia.UNISQL.Interfaces;


namespace Evdavia.UNISQL.SQL_Token_Types.DataTypes
{
    public class CHAR : ISQLEater, IDataType_1Dimension, IDataType
    {

        int size;
        public int Size
        {
            get { return size; }
            set { size = value; }
        }


        bool hasSize;
        public bool HasSize
        {
            get { return hasSize; }
            set { hasSize = value; }
        }


        public EatResult TryEat(string SQLDinner)
        {
            EatResult eatResult = new EatResult();
            eatResult.Eater = this;

            eatResult.AteSomething = false;
            eatResult.AtePortion = "";

            // Guards the four-character Substring below against shorter input.
            if (SQLDinner.Length >= 4)
            {
                if (Utilities.IsBeginMatchAndFollowedByWhiteSpaceOrRoundBracketOrComma("CHAR", SQLDinner))
                {
                    eatResult.AteSomething = true;
                    // Only the four keyword characters are consumed; whatever follows them is left
                    // in the input.
                    eatResult.AtePortion = SQLDinner.Substring(0, 4);

                }
            }

            // These are overwritten on every call, so a failed attempt leaves AtePortion as "".
            AtePortion = eatResult.AtePortion;
            AteResult = eatResult;

            return eatResult;
        }




        EatResult ateResult;
        public EatResult AteResult
        {

            get { return ateResult; }
            set { ateResult = value; }
        }

        string atePortion;
        public string AtePortion
        {

            get { return atePortion; }
            set { atePortion = value; }
        }

        public override string ToString()
        {
            // The size is appended only when HasSize is true, so HasSize true with Size 10 adds "
            // (10)".
            return "NCHAR" + (this.HasSize == true ? string.Format(" ({0})", this.Size.ToString()) : "");
        }

    }
}

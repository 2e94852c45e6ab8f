/*
 * Recognises a single SQL date-part keyword, such as a DATEADD unit, by comparing a whole input
 * string against a fixed list of names and abbreviations. TryEat builds an EatResult and, on a
 * match, records the input as the eaten portion. The result and the portion are then kept on the
 * instance, so AteResult, AtePortion and ToString reflect the most recent call. Alias is carried
 * for the argument role and is not read here.
 */
using SQL_Planner;
using SQL_Planner.Interfaces;
using System.Windows.Forms;


namespace Evdavia.UNISQL.SQL_Token_Types.Functions
{
    public class DATEADD_DATEPARTARG:ISQLEater,IArgument,IOperand
    {
        #region ISQLEater Members


        /// <summary>
        /// Holds the result of the latest TryEat call and stays null until TryEat first runs.
        /// </summary>
        EatResult _AteResult;

        public EatResult TryEat(string SQLDinner)
        {

            // Starts from a no-match result whose portion is an empty string, so a failed call
            // still leaves AtePortion non-null.
            EatResult _res=new EatResult();
            _res.Eater=this;
            _res.AteSomething=false;
            _res.AtePortion="";
            bool AteDatePart=false;
            
            // Matches the whole string exactly and case-sensitively: "dd" is accepted but "DD", "
            // dd" or "dd," are not, and a null input falls through to the default branch.
            switch (SQLDinner)
            {    case "year": { AteDatePart = true; break; }
                case "yyyy": { AteDatePart = true; break; }
                case "yy": { AteDatePart = true; break; }
                case "quarter": { AteDatePart = true; break; }
                case "qq": { AteDatePart = true; break; }
                case "q": { AteDatePart = true; break; }
                case "month": { AteDatePart = true; break; }
                case "mm": { AteDatePart = true; break; }
                case "m": { AteDatePart = true; break; }
                case "dayofyear": { AteDatePart = true; break; }
                case "dy": { AteDatePart = true; break; }
                case "y": { AteDatePart = true; break; }
                case "day": { AteDatePart = true; break; }
                case "dd": { AteDatePart = true; break; }
                case "d": { AteDatePart = true; break; }
                case "week": { AteDatePart = true; break; }
                case "wk": { AteDatePart = true; break; }
                case "ww": { AteDatePart = true; break; }
                case "hour": { AteDatePart = true; break; }
                case "hh": { AteDatePart = true; break; }
                case "minute": { AteDatePart = true; break; }
                case "mi": { AteDatePart = true; break; }
                case "n": { AteDatePart = true; break; }
                case "second": { AteDatePart = true; break; }
                case "ss": { AteDatePart = true; break; }
                case "s": { AteDatePart = true; break; }
                case "millisecond": { AteDatePart = true; break; }
                case "ms": { AteDatePart = true; break; }
                default:{ break;}

            }
            if (AteDatePart)
            { _res.AteSomething = true;
              _res.AtePortion=SQLDinner;    
            }

            // Both the portion and the whole result are stored even on a miss, overwriting any
            // earlier successful match.
            AtePortion = _res.AtePortion;
            AteResult = _res;
            return _res;
        }

        public EatResult AteResult
        {
            get
            {
                return _AteResult;
            }
            set
            {
                _AteResult = value; 
            }
        }
        string _AtePortion;

        public string AtePortion
        {
            get
            {
                return _AtePortion;
            }

            set
            { _AtePortion = value; }
        }


        #endregion

        /// <summary>
        /// Returns the last eaten keyword, an empty string after a failed TryEat, or null before
        /// any call.
        /// </summary>
        public override string ToString()
        {
            return AtePortion;
        }
     

        #region IArgument Members

        private string _Alias;

        public string Alias
        {
            get
            {
                return _Alias;
            }
            set
            {
                _Alias = value;
            }
        }

        #endregion
    }
}

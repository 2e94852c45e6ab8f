/*
 * Accepts a single asterisk as a token, but only where the token eaten before it and the text
 * after it allow one. IsSTARValid reads the shared Utilities.LastEaten and tests the text after
 * the asterisk with new CloseRoundBracket, WhiteSpace and Comma eaters. TryEat then takes exactly
 * one character and keeps the result on the instance.
 */
using Evdavia.UNISQL;

using SQL_Planner;
using SQL_Planner.Interfaces;

namespace Evdavia.UNISQL.SQL_Token_Types.Database
{
    class STAR :   ISQLEater
    {

        private EatResult eater_result;

        /// <summary>
        /// Returns false for empty text, for a first character other than '*', and when no token
        /// has been eaten yet.
        /// </summary>
        private bool IsSTARValid(string SQLDinner)
        {
            bool b = true;
            if (SQLDinner.Length > 0)
            {
                if (SQLDinner[0].ToString() == "*")
                {
                    //the previous token must be white space, a period, a comma or an open round bracket
                    if (Utilities.LastEaten != null)
                    {
                        // The types are compared exactly, so a subclass of any of these four token
                        // types is rejected.
                        if (Utilities.LastEaten.GetType() != typeof(WhiteSpace) && Utilities.LastEaten.GetType() != typeof(Period) && Utilities.LastEaten.GetType() != typeof(Comma) && Utilities.LastEaten.GetType() != typeof(OpenRoundBracket)) 
                        {
                            //this is no good
                            b = false; 
                        } 
                        else
                        {
                            string next_to_come = SQLDinner;
                            next_to_come = next_to_come.Substring(1);
                            // An asterisk at the end of the text passes without any check of what
                            // follows.
                            if (next_to_come != "")
                            {
                                // After an open bracket, the CloseRoundBracket eater must accept
                                // the text after the asterisk, as in "(*)".
                                if (Utilities.LastEaten.GetType() == typeof(OpenRoundBracket))
                                {
                                    CloseRoundBracket crb = new CloseRoundBracket();
                                    EatResult er = crb.TryEat(next_to_come);
                                    if (!er.AteSomething)
                                        b = false;
                                }
                                else
                                {
                                    // In every other allowed case, either the WhiteSpace eater or
                                    // the Comma eater must accept the text that follows.
                                    WhiteSpace ws = new WhiteSpace();
                                    Comma comma = new Comma();
                                    EatResult er3 = ws.TryEat(next_to_come);
                                    EatResult er4 = comma.TryEat(next_to_come);
                                    if (!er3.AteSomething && !er4.AteSomething)
                                        b = false;
                                }
                            }
                        }
                    }
                    else
                    {
                        // With no token eaten before, an asterisk at the very start of the text is
                        // refused.
                        b = false;
                    }
                }
                else
                {
                    //* not found
                    b = false;
                }
            }
            else
            {
                b = false;
            }
            return b;
        }

        public EatResult TryEat(string SQLDinner)
        {
            EatResult er = new EatResult();
            er.Eater = this;
            er.AteSomething = false;
            er.AtePortion = "";
            if ( IsSTARValid(SQLDinner) )
            {
                er.AteSomething = true;
                // Only the asterisk is taken; the character after it was checked but stays in the
                // text.
                er.AtePortion = SQLDinner.Substring(0, 1);
            }
           
            this.AtePortion = er.AtePortion;
            this.AteResult = er;
            return er;
        }

        public EatResult AteResult
        {
            set
            {
                eater_result = value;
            }
            get
            {
                return eater_result;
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
            return "*";
        }
    }
}

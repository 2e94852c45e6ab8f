namespace SQL_Planner.SQL_Token_Types.Literals
{
    using System;
    using System.Globalization;
    using SQL_Planner;
    using SQL_Planner.Interfaces;
    using SQL_Planner.SQL_Token_Types;

	/// <summary>
	/// Access date literal written between # signs. It renders unchanged for native execution,
	/// otherwise as an ODBC timestamp escape.
	/// </summary>
	internal class ACCESSDateLiteral : ISQLEater, SQL_Planner.Interfaces.IArgument, SQL_Planner.Interfaces.IOperand, SQL_Planner.Interfaces.IValue
    {
        private EatResult _eResult;

        private string _atePortion;

        public EatResult TryEat(string SQLDinner)
        {
            EatResult eResult = new EatResult();
            eResult.Eater = this;
            eResult.AteSomething = false;
            eResult.AtePortion = "";

            bool consume = false;
            // if first char is a # then this means everything up till the next # is part of the date
            if (SQLDinner[0].ToString() == "#")
            {
                consume = true;
            }
            int i = 0;
            // Eats from the opening # through the next #. Index 0 is never taken as the closing #.
            // Example: "#x# AND" eats "#x#". Without a closing # the rest of the input is eaten,
            // so "#x" eats "#x".
            while (consume)
            {
                // we have more than 1 character and the first char does not 
                // denote the string beginning and the seconf char is a # , it means that this is the ending hash.
                if (i > 0)
                {
                    if (SQLDinner[i].ToString() == "#")
                    {
                        consume = false;
                    }
                }

                eResult.AteSomething = true;
                eResult.AtePortion = SQLDinner.Substring(0, i + 1);

                i = i + 1;
                // Stopping at the end of input keeps SQLDinner[i] from being read past its length.
                if (i >= SQLDinner.Length)
                {
                    consume = false;
                    break;
                }

            }
            _atePortion = eResult.AtePortion;
            _eResult = eResult;
            return eResult;
        }

        public EatResult AteResult
        {
            get { return _eResult; }
            set { _eResult = value; }
        }

        public string AtePortion
        {
            get { return _atePortion; }
            set { _atePortion = value; }
        }

        public override string ToString()
        {
            if (Utilities.CurrentSQLExecutionContext == Utilities.SQLExecutionContext.Native)
            {
                return this.AtePortion;
            }
            // Both # signs are removed before DateTime.Parse, which reads month-first with the
            // invariant culture, as Access does, and throws FormatException on text it cannot read.
            string muf = this.AtePortion.Replace("#", "");
            return "{ts '" + DateTime.Parse(muf, CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'}";
        }

        #region IArgument Members

        /// <summary>
        /// Access date literals are unaliable
        /// </summary>
        public string Alias
        {
            get
            {
                throw new Exception("Alias not allowed on " + this.GetType().Name);
            }
            set
            {
                throw new Exception("Alias not allowed on " + this.GetType().Name);
            }
        }

        #endregion
    }
}

using System;
using System.Text;
using System.Collections.Generic;
using System.Collections;
using Evdavia.UNISQL.SQL_Token_Types;
using Evdavia.UNISQL.SQL_Token_Types.NonSQLFunctions;
using Evdavia.UNISQL.SQL_Token_Types.Functions;
using Evdavia.UNISQL.SQL_Token_Types.DataTypes;
using Evdavia.UNISQL.SQL_Token_Types.Keywords;
using Evdavia.UNISQL.SQL_Token_Types.Database;
using SQL_Planner.Interfaces;
using SQL_Planner;
using SQL_Planner.Parser;
using SQL_Planner.SQL_Token_Types.Aggregate_Functions;
using SQL_Planner.SQL_Token_Types.Keywords;
using SQL_Planner.SQL_Token_Types.Literals;
using SQL_Planner.SQL_Token_Types.Unknown;

namespace Evdavia.UNISQL
{

  /// <summary>
  /// Turns SQL text into ISQLEater units in three passes: a character scanner fills lstOutTokens,
  /// Parse makes one eater per token and merges runs, and a last pass tags date-part arguments. All
  /// working state is static, so two scans running at once would share and overwrite the same
  /// lists.
  /// </summary>
  public class TokenScanner2
  {

		/// <summary>
		/// Keys are the characters that count as whitespace for literal detection and token
		/// boundaries; the value is only a token id and is never read back.
		/// </summary>
		private static Dictionary<char, int> _lstWhiteSpace = new Dictionary<char, int>();

		/// <summary>
		/// Only ASCII 0 to 9 are keys, so digits from other scripts fall through to the
		/// unknown-word buffering.
		/// </summary>
		private static Dictionary<char, int> _lstDigits = new Dictionary<char, int>();

		private static Hashtable _ht = new Hashtable();

		/// <summary>
		/// Ordered list, not a dictionary, because the same text can appear twice (LEFT and RIGHT
		/// are both a keyword and a function) and Scan takes the first entry whose follow-on checks
		/// pass.
		/// </summary>
		private static List<KeyValuePair<string, Token>> lstTokens = new List<KeyValuePair<string, Token>>();

		private static Dictionary<string, string> htokens = new Dictionary<string, string>();

		private static List<string> lstOut = new List<string>();

		/// <summary>
		/// Output of Scan. Setup clears it at the start of every Parse, so it only ever holds the
		/// tokens of the latest query.
		/// </summary>
		private static List<TokenInfo> lstOutTokens = new List<TokenInfo>();

		private static List<Array> lstOutTokens2 = new List<Array>();

		private static List<int> lstTokenLengths = new List<int>();

		private static string stringToCheck = "";

		/// <summary>
		/// Set once Setup has filled the static tables. Without it a second Setup call would throw
		/// on the duplicate dictionary and hashtable keys.
		/// </summary>
		private static bool alreadysetup = false;
    

    #region "Token string constants"
		private const int TOKEN_WS = 0;

		private const int TOKEN_KEYWORD = 1;

		private const int TOKEN_FUNCTION = 2;

		private const int TOKEN_SEPARATOR = 3;

		private const int TOKEN_COMPARATOR = 4;

		private const int TOKEN_OPERATOR = 5;

		private const int TOKEN_OPENROUNDBRACKET = 7;

		private const int TOKEN_CLOSEROUNDBRACKET = 8;

		private const int TOKEN_PERIOD = 9;

		private const int TOKEN_DATATYPE = 10;
    
		private const int TOKEN_ODBC_ESCAPESEQUENCE = 11;
    
		private const int TOKEN_ACCESSDATE = 12;

		private const int TOKEN_DQUOT_STRING = 13;

		private const int TOKEN_SQUOT_STRING = 14;

		private const int TOKEN_SQUAREBRACKET_STRING = 15;

		private const int TOKEN_WHOLENUMBER = 16;

		private const int TOKEN_DECIMALNUMBER = 17;

		private const int TOKEN_WILDCARDSTAR = 18;

		private const int TOKEN_UNKNOWN = 19;
    #endregion

    private static bool IsWhiteSpace(char c)
    {
      return _lstWhiteSpace.ContainsKey(c);
    }

    private static bool IsDigit(char c)
    {
      return _lstDigits.ContainsKey(c);
    }
		

    /// <summary>
    /// A character that, when seen with more than one character already buffered, flushes the
    /// buffer as an unknown word before the character itself is matched.
    /// </summary>
    private static bool IsUnknownBufferingStopChar(char c)
    {
      //simply add any other chars you want to stop the buffering of the by list
      return (IsWhiteSpace(c) || c == "," [0] || c == "," [0] || c == "(" [0] || c == ")" [0] || c == "+" [0] || c == "-" [0] || c == "/" [0] || c == "*" [0] ||
      c == "=" [0] || c == "<" [0] || c == ">" [0] || c == "." [0]);
    }
		
		/// <summary>
		/// Walks the text one character at a time. Quote, bracket, hash, brace and digit starts are
		/// only honoured when the unknown-word buffer is empty, so a quote or digit inside a word
		/// such as ab1 stays part of that word. Everything else is buffered and compared against
		/// lstTokens after each character, emitting a token as soon as the buffer equals one.
		/// </summary>
		private static void Scan(string toscan)
		{
			bool matched = false;
			stringToCheck = toscan;
			
			int isDecimal = 0;
			StringBuilder sb = new StringBuilder();
			List<char> by = new List<char>();
			int i = 0;
			
			// On every branch i is left on the last character consumed; the shared i++ at the
			// bottom of the loop then moves to the next character.
			while ((i < toscan.Length))
			{
				
				//check to see if we are going into double quote string literal mode
				if ((by.Count == 0 && toscan[i] == "\"" [0]))
				{
					bool foundclosingquote = false;
					sb.Length = 0;
					sb.Append(toscan[i]);
					i++;
					while ((i < toscan.Length))
					{
						sb.Append(toscan[i]);
						if ((toscan[i] == "\"" [0]))
						{
							foundclosingquote = true;
							break;
						}
						i++;
					}
					// i points at the closing quote here, so StartPos is one before the opening
					// quote. For "ab" starting at 0, i is 3 and sb has 4 chars, giving StartPos -1
					// and EndPos 3.
					lstOutTokens.Add(new TokenInfo() { 
						Token = sb.ToString(), 
						TokenID = (int)TOKEN_DQUOT_STRING, 
						StartPos = i - sb.Length, 
						EndPos = i, 
						Type = typeof(SQL_Planner.SQL_Token_Types.Literals.DoubleQuoteStringLiteral) });
					
					// An unterminated literal runs to the end of the text and is kept as one
					// token, retyped as an unknown word.
					if ((!foundclosingquote))
					{
						lstOutTokens[ (lstOutTokens.Count - 1)].Type = typeof(SQL_Planner.SQL_Token_Types.Unknown.UNKOWNWord);
					}
				}
				//check to see if we are going into single quote string literal mode
				else if ((by.Count == 0 && toscan[i] == "'" [0]))
				{
					bool foundclosingquote = false;
					sb.Length = 0;
					sb.Append(toscan[i]);
					i++;
					while ((i < toscan.Length))
					{
						sb.Append(toscan[i]);
						if ((toscan[i] == "'" [0]))
						{
							// A doubled single quote is an escaped quote inside the literal. For
							// 'it''s' the pair is appended and skipped, and only the final quote
							// closes the literal.
							bool isdouble = true;
							if ((i < toscan.Length - 1))
							{
								if (toscan[i + 1] == "'" [0])
								{
									sb.Append(toscan[i + 1]);
									i++;
									isdouble = false;
								}
							}
							if (isdouble){
								foundclosingquote = true;
								break;
							}
						}
						i++;
					}
					lstOutTokens.Add(new TokenInfo() { Token = sb.ToString(), 
						TokenID = TOKEN_SQUOT_STRING, 
						StartPos = i - sb.Length, EndPos = i, 
						Type = typeof(SQL_Planner.SQL_Token_Types.Literals.SingleQuoteStringLiteral)});
					
					if ((!foundclosingquote))
					{
						lstOutTokens[ (lstOutTokens.Count - 1)].Type = typeof(SQL_Planner.SQL_Token_Types.Unknown.UNKOWNWord);
					}
				}
				//check to see if we are going into square bracket string literal mode
				else if ((by.Count == 0 && toscan[i] == "[" [0]))
				{
					bool foundclosingquote = false;
					sb.Length = 0;
					sb.Append(toscan[i]);
					i++;
					while ((i < toscan.Length))
					{
						sb.Append(toscan[i]);
						if ((toscan[i] == "]" [0]))
						{
							foundclosingquote = true;
							break;
						}
						i++;
					}
					lstOutTokens.Add(new TokenInfo() { 
						Token = sb.ToString(), 
						TokenID = (int)TOKEN_SQUAREBRACKET_STRING, 
						StartPos = (i - sb.Length), 
						EndPos = i, 
						Type = typeof(SQL_Planner.SQL_Token_Types.Literals.SquareBracketStringLiteral) });
					
					if ((!foundclosingquote))
					{
						lstOutTokens[ (lstOutTokens.Count - 1)].Type = typeof(SQL_Planner.SQL_Token_Types.Unknown.UNKOWNWord);
					}
				}
				//check to see if we are going into ACCESS date literal mode
				else if ((by.Count == 0 && toscan[i] == "#" [0]))
				{
					bool foundclosingquote = false;
					sb.Length = 0;
					sb.Append(toscan[i]);
					i++;
					while ((i < toscan.Length))
					{
						sb.Append(toscan[i]);
						if ((toscan[i] == "#" [0]))
						{
							foundclosingquote = true;
							break;
						}
						i++;
					}
					// The token id is shared with square bracket strings; only the Type tells
					// Access date literals apart, and Type is what Parse uses.
					lstOutTokens.Add(new TokenInfo() { 
						Token = sb.ToString(), 
						TokenID = (int)TOKEN_SQUAREBRACKET_STRING, 
						StartPos = (i - sb.Length), 
						EndPos = i, 
						Type = typeof(SQL_Planner.SQL_Token_Types.Literals.ACCESSDateLiteral) });
					
					if ((!foundclosingquote))
					{
						lstOutTokens[ (lstOutTokens.Count - 1)].Type = typeof(SQL_Planner.SQL_Token_Types.Unknown.UNKOWNWord);
					}
				}
				//check to see if we are going into ODBC date/timestamp literal mode
				else if ((by.Count == 0 && toscan[i] == "{" [0]))
				{
					bool foundclosingquote = false;
					sb.Length = 0;
					sb.Append(toscan[i]);
					i++;
					while ((i < toscan.Length))
					{
						sb.Append(toscan[i]);
						if ((toscan[i] == "}" [0]))
						{
							foundclosingquote = true;
							break;
						}
						i++;
					}
					lstOutTokens.Add(new TokenInfo() { 
						Token = sb.ToString(), 
						TokenID = (int)TOKEN_SQUAREBRACKET_STRING, 
						StartPos = i - sb.Length, 
						EndPos = i, 
						Type = typeof(SQL_Planner.SQL_Token_Types.Literals.ODBCDateLiteral) });
					
					// The "{ts" prefix, matched ignoring case, selects the timestamp type, but the
					// unterminated check below still wins and can overwrite it.
					if ((lstOutTokens[ (lstOutTokens.Count - 1)].Token.StartsWith("{ts", StringComparison.CurrentCultureIgnoreCase))){
						lstOutTokens[ (lstOutTokens.Count - 1)].Type = typeof(SQL_Planner.SQL_Token_Types.Literals.ODBCTimestampLiteral);
					}
					if ((!foundclosingquote))
					{
						lstOutTokens[ (lstOutTokens.Count - 1)].Type = typeof(SQL_Planner.SQL_Token_Types.Unknown.UNKOWNWord);
					}
				}
				//check to see if we are going into number literal mode
				else if ((by.Count == 0 && IsDigit(toscan[i])))
				{
					sb.Length = 0;
					sb.Append(toscan[i]);
					isDecimal = 0;
					i++;
					// Reads digits and at most one decimal point, and only if a digit follows the
					// point. For "12.5x" the token is 12.5; for "12.x" the token is 12 and the
					// period is scanned again as its own token.
					while ((i < toscan.Length))
					{
						if ((IsDigit(toscan[i])))
						{
							sb.Append(toscan[i]);
						}
						else if ((toscan[i] == "." [0]))
						{
							if ((isDecimal == 0))
							{
								if ((i + 1 < toscan.Length))
								{
									if ((IsDigit(toscan[i + 1])))
									{
										sb.Append(toscan[i]);
										isDecimal = 1;
									}
									else
									{
										//end of decimal number
										i--;
										break;
									}
								}
								else
								{
									//end of decimal number
									i--;
									break;
								}
							}
							else
							{
								//end of decimal number
								i--;
								break;
							}
						}
						else
						{
							//end of number
							i--;
							break;
						}
						i++;
					}
					// i is on the last digit, so StartPos is one less than the index of the first
					// digit; for "42" at 0 it gives StartPos 0 and EndPos 1.
					lstOutTokens.Add(new TokenInfo() { 
						Token = sb.ToString(), 
						TokenID = (isDecimal == 1) ? TOKEN_DECIMALNUMBER : TOKEN_WHOLENUMBER, 
						StartPos = i - sb.Length, 
						EndPos = i, 
						Type = typeof(SQL_Planner.SQL_Token_Types.Literals.NumberLiteral) });
				}
				else
				{
					bool wildcardAdded = false;

					//check for wildcard character
					if ((by.Count == 0 && toscan[i] == "*" [0]))
					{
						if ((i+1 == toscan.Length))
						{
							//the * must be followed by some char
							//so then do nothing
						}
						else if (lstOutTokens.Count == 0)
						{
							//the * cannot be first character
							//so then do nothing
						}
						//special processing if * is preceded by . or whitespace or comma or brackets
						else if ( (lstOutTokens[(lstOutTokens.Count - 1)].Type == typeof(WhiteSpace)) || (lstOutTokens[(lstOutTokens.Count - 1)].Type == typeof(Period))
						         || (lstOutTokens[(lstOutTokens.Count - 1)].Type == typeof(Comma)) || (lstOutTokens[(lstOutTokens.Count - 1)].Type == typeof(OpenRoundBracket)))
						{
							if ((lstOutTokens[(lstOutTokens.Count - 1)].Type == typeof(OpenRoundBracket)))
							{
								// This is the count(*) case; "(*" followed by anything else is
								// read as an operator.
								if ((toscan[i+1] == ")" [0]))
								{
									//if the * is immediatley followed by the closing round bracket then we take it that
									//the * is a wildcard char
									//processed here for, e.g. count(*)
									lstOutTokens.Add(new TokenInfo() { 
										Token = "*", 
										TokenID = (int)TOKEN_WILDCARDSTAR, 
										StartPos = (i - 1), 
										EndPos = i, 
										Type = typeof(STAR) });
									wildcardAdded = true;
								}
							}
							else
							{
								//if the * is followed by whitespace or comma then we take it that
								//the * is a wildcard char
								//processed here for, e.g.   ...,*, ...  or   SELECT *
								if ((IsWhiteSpace(toscan[i+1])) || 
								     (toscan[i+1] == "," [0]))
								{
									lstOutTokens.Add(new TokenInfo() { 
										Token = "*", 
										TokenID = (int)TOKEN_WILDCARDSTAR, 
										StartPos = (i - 1), 
										EndPos = i, 
										Type = typeof(STAR) });
									wildcardAdded = true;
								}
							}
						}
					}

					if (!wildcardAdded)
					{
						//otherwise collect up the chars of unknown words in the buffer list - 'by'
						//when we find a char that stops the buffering
						//then store any unknown chars in the buffer
						if ((by.Count > 1 || (by.Count == 1 && by[0] != "<" [0] && by[0] != ">" [0])) && IsUnknownBufferingStopChar(toscan[i]))
						{
							sb.Length = 0;
							for (int bylistindex = 0; bylistindex < by.Count; bylistindex++)
							{
								sb.Append(by[bylistindex]);
							}
							//store these unknown chars as TOKEN_UNKNOWN
							lstOutTokens.Add(new TokenInfo() { 
								Token = sb.ToString(), 
								TokenID = (int)TOKEN_UNKNOWN, 
								StartPos = i - sb.Length, 
								EndPos = i, 
								Type = typeof(SQL_Planner.SQL_Token_Types.Unknown.UNKOWNWord) });
							by.Clear();
						}
						
						//if still here add the char we looked at to the buffer list - 'by'
						by.Add(toscan[i]);
						
						//for each token
						for (int k = 0; k < lstTokens.Count; k++)
						{
							
							matched = false;

							//compare this token with all the chars (to the last char we looked at)
							if ((lstTokens[k].Key.Length == by.Count))
							{
								matched = true;
								for (int j = 0; j < by.Count; j++)
								{
									//is this a match?
									if ((String.Compare(by[j].ToString(), lstTokens[k].Key[j].ToString(), true) == 0))
									{ }
									else
									{
										matched = false;
										break;
									}
								}
							}
							else
							{
								continue; // goto the next token
							}

							//we have a match
							//if the match is a keyword, function etc
							//then we need to check if the following chars 
							//in the stringToCheck are acceptable for this token
							//we conside a function to only be a function if it is followed by
							//a bracket
							if ((matched && lstTokens[k].Value.TokenID == (int)TOKEN_FUNCTION)){
								// NOW may also be used without brackets when followed by a comma
								// or whitespace. When NOW is the last character of the text no
								// follow-on check runs and it is accepted.
								if ((lstTokens[k].Value.Type == typeof(NOW))){
									if (toscan.Length > i + 1){
										if ((toscan[i+1] == "(" [0])){
											
											//now() - accept, do nothing and let fall through
											
										}else if ((toscan[i+1] == "," [0])){
											
											//now, - accept, do nothing and let fall through
											
										}else if ((IsWhiteSpace(toscan[i+1]))){
											
											//now- whitespace - accept, do nothing and let fall through
											
										}else{
											
											//anything else - do not accept, set matched flag to false
											//go back to top of for loop
											matched = false;
											continue;
											
										}
									}
								}else{
									// Any other function name counts only when "(" follows at
									// once, so a column called COUNT or "MAX (" stays an unknown
									// word.
									if (toscan.Length > i + 1 && toscan[i+1] == "(" [0]){
										
										//any other function with (, accept, do nothing and let fall straight thru to the bottom
										
									}else{
										
										//anything else - do not accept, set matched flag to false
										//go back to top of for loop
										matched = false;
										continue;
										
									}
								}
							}

							//for keywords the keyword must be immediately followed by whitespace
							if ((matched && lstTokens[k].Value.TokenID == (int)TOKEN_KEYWORD )){
								// A keyword at the very end of the text is accepted with no
								// following character, while elsewhere it must be followed by
								// whitespace, except END, which may also be followed by ")" or
								// ",".
								if ((toscan.Length > i+1)){
									if ((IsWhiteSpace(toscan[i+1]))){
										
										//keyword followed by whitespace - accept, do nothing and let fall through
										
									}else{
										
										//for END keyword match it is valid if the END has a close bracket or a comma after it
										if (((lstTokens[k].Value.Type == typeof(END)) && (
										      (toscan[i+1] == ")" [0]) || 
										      (toscan[i+1] == "," [0])))){
											
											//END) or END, - accept, do nothing and let fall through
											
										}else{
											
											//anything else - do not accept, set matched flag to false
											//go back to top of for loop
											matched = false;
											continue;
											
										}
									}
								}
							}
							
							//for data types NUMERIC has a form of  e.g. NUMERIC(10,3)
							//to find out if this is happening check the char following
							//all other datatypes must be followed by whitespace or a closing bracket
							if ((matched && lstTokens[k].Value.TokenID == (int)TOKEN_DATATYPE )){
								// A data type at the very end of the text is rejected, because
								// this check needs a following character.
								if (((toscan.Length > i+1) && (IsWhiteSpace(toscan[i+1]) || toscan[i+1] == ")" [0]))){
									
									//datatype followed by whitespace - accept, do nothing and let fall through
									//datatype followed by ")" - accept, do nothing and let fall through
									
								}else{
									// Only NUMERIC may be followed directly by "(", as in
									// NUMERIC(10,3); DECIMAL(10,3) or VARCHAR(20) fail here and
									// are left to buffer as unknown text.
									if ((matched && lstTokens[k].Value.Type == typeof(NUMERIC))){
										if (((toscan.Length > i+1) && (toscan[i+1] == "(" [0]))){
											
											//NUMERIC datatype has form e.g. NUMERIC(10,3)
											
										}else{
											
											//anything else - do not accept, set matched flag to false
											//go back to top of for loop
											matched = false;
											continue;
											
										}
									}else{
										
										//anything else - do not accept, set matched flag to false
										//go back to top of for loop
										matched = false;
										continue;
										
									}
								}
							}
							
							if ((matched && lstTokens[k].Value.TokenID == (int)TOKEN_COMPARATOR )){
								//for comparators make sure a < is not followed by > or =
								//and a > is not followed by =
								if (((toscan.Length > i+1)&&(toscan[i] == "<" [0]) && ((toscan[i+1] == ">" [0]) || (toscan[i+1] == "=" [0])))){
									
									//set matched flag to false and go back to top of for loop
									//so that <> and <= will be matched with the next char
									
									matched = false;
									continue;
								}else if (((toscan.Length > i+1)&&(toscan[i] == ">" [0]) && (toscan[i+1] == "=" [0]))){
									
									//set matched flag to false and go back to top of for loop
									//so that >= will be matched with the next char
									
									matched = false;
									continue;
								}
							}

							if (matched){

								//yes we have a match - store this keyword/operator/function as a token
								lstOutTokens.Add(new TokenInfo() { 
									Token = lstTokens[k].Key, 
									TokenID = lstTokens[k].Value.TokenID, 
									StartPos = i - lstTokens[k].Key.Length, 
									EndPos = i, 
									Type = lstTokens[k].Value.Type });

								//clear the buffer
								by.Clear();

								// The first accepted entry wins; the order of lstTokens decides
								// between keyword and function forms of the same word.
								break; // goto the next char
							}
							
						}
					}
				}
				i++;
			}//while
			
			//if any chars still in the buffer store them as TOKEN_UNKNOWN
			if (by.Count > 0){
				sb.Length = 0;
				for (int bylistindex = 0; bylistindex < by.Count; bylistindex++)
				{
					sb.Append(by[bylistindex]);
				}
				lstOutTokens.Add(new TokenInfo() { 
					Token = sb.ToString(), 
					TokenID = (int)TOKEN_UNKNOWN, 
					StartPos = toscan.Length - sb.Length, 
					EndPos = toscan.Length, 
					Type = typeof(SQL_Planner.SQL_Token_Types.Unknown.UNKOWNWord) });
				by.Clear();
			}
			
		}//Scan
    

    /// <summary>
    /// Runs Scan, then builds the eater list. Square bracket and double quote literals become
    /// unknown words without their delimiters, consecutive whitespace becomes one
    /// WhiteSpaceSequence, and consecutive UNKNOWNChar eaters become one UNKOWNWord. Each merged
    /// unit keeps the AteResult of its first piece, so its OriginalBeforeEatPtr is the start of
    /// that piece.
    /// </summary>
    public List<ISQLEater> Parse (string sql)
    {
    	
      List<ISQLEater> lst1 = new List<ISQLEater>();
      List<ISQLEater> lst2 = new List<ISQLEater>();

      //setup the tokeniser
      Setup();
      
      //start tokenising
      Scan(sql);
      

      //convert the output from the tokeniser into a list of ISQLEaters
      ISQLEater tmpi1;
      foreach (TokenInfo tmp in lstOutTokens)
			{
			//make object of type eater based on tokens type
			  tmpi1 = null;
				
			  if (tmp.Type == typeof(DoubleQuoteStringLiteral)){
			    tmpi1 = new DoubleQuoteStringLiteral("");
			  }else if (tmp.Type == typeof(SingleQuoteStringLiteral)){
			    //single quote literals must be initialised because they would fail since the
			    //constructor checks for a closing quote which atm isnt in the AtePortion string
			    tmpi1 = new SingleQuoteStringLiteral("''");
			  }else{
			    // Every other token type must have a public parameterless constructor and
			    // implement ISQLEater; otherwise the cast yields null and the assignment below
			    // throws.
			    tmpi1 = tmp.Type.Assembly.CreateInstance(tmp.Type.FullName) as ISQLEater;
			  }

			  //set the atePortion and AteResult
			  tmpi1.AtePortion = tmp.Token;
			  tmpi1.AteResult = new EatResult();
			  tmpi1.AteResult.AtePortion = tmp.Token;
			  tmpi1.AteResult.AteSomething = true;
			  tmpi1.AteResult.OriginalBeforeEatPtr = tmp.StartPos;
			  lst1.Add(tmpi1);
        
			}//foreach
      
      
      
      //create some references out of the loop
      UNKOWNWord aueaterUnknown = null;
      WhiteSpaceSequence aueaterWhiteSpace = null;
      ISQLEater eater;

		  foreach (ISQLEater eater2 in lst1)
      {
        eater = eater2;
        
        if (eater is UNKNOWNChar){
          //the unknown bits are added together into one UNKOWNWord so first close the whitespace sequence if we were hooking one of those
          if ((aueaterWhiteSpace != null))
          {
            lst2.Add(aueaterWhiteSpace);
          }
          aueaterWhiteSpace = null;
          //add this char to the unknown string
          if ((aueaterUnknown == null))
            {
            aueaterUnknown = new UNKOWNWord();
            aueaterUnknown.AtePortion = "";
            // The merged word shares the first piece's AteResult object, so the portion stored
            // there stays that of the first piece only.
            aueaterUnknown.AteResult = eater.AteResult;
          }
          aueaterUnknown.AtePortion = aueaterUnknown.AtePortion + eater.AtePortion;
        
        }else if (eater is WhiteSpace){
          //add whitespaces into a sequence
          if ((aueaterUnknown != null))
          {
            lst2.Add(aueaterUnknown);
          }
          aueaterUnknown = null;
          if ((aueaterWhiteSpace == null))
            {
            aueaterWhiteSpace = new WhiteSpaceSequence();
            aueaterWhiteSpace.AtePortion = "";
            aueaterWhiteSpace.AteResult = eater.AteResult;
          }
          aueaterWhiteSpace.AtePortion = aueaterWhiteSpace.AtePortion + eater.AtePortion;

        }else if (eater is SquareBracketStringLiteral){
          if ((aueaterUnknown != null))
          {
            lst2.Add(aueaterUnknown);
          }
          aueaterUnknown = null;
          if ((aueaterWhiteSpace != null))
          {
            lst2.Add(aueaterWhiteSpace);
          }
          aueaterWhiteSpace = null;
          //convert the square bracket string into an unknown word
          //first remove the square brackets
          UNKOWNWord temp2 = new UNKOWNWord();
          // Strips the first and last character. An unterminated literal was retyped as unknown in
          // Scan and does not come through here, so both brackets are present.
          temp2.AtePortion = eater.AtePortion.Remove(0, 1);
          temp2.AtePortion = temp2.AtePortion.Remove(temp2.AtePortion.Length - 1, 1);
          temp2.AteResult = eater.AteResult;
          lst2.Add(temp2);
          
        
        }else if (eater.GetType() == typeof(DoubleQuoteStringLiteral)){
          if ((aueaterUnknown != null))
          {
            lst2.Add(aueaterUnknown);
          }
          aueaterUnknown = null;
          if ((aueaterWhiteSpace != null))
          {
            lst2.Add(aueaterWhiteSpace);
          }
          aueaterWhiteSpace = null;
          //convert the double quote string into an unknown word
          //first remove the double quotes
          UNKOWNWord temp3 = new UNKOWNWord();
          temp3.AtePortion = eater.AtePortion.Remove(0, 1);
          temp3.AtePortion = temp3.AtePortion.Remove(temp3.AtePortion.Length - 1, 1);
          temp3.AteResult = eater.AteResult;
          lst2.Add(temp3);
          
        }else{

          //wrap it up first
          if ((aueaterUnknown != null))
          {
            lst2.Add(aueaterUnknown);
          }
          aueaterUnknown = null;
          if ((aueaterWhiteSpace != null))
          {
            lst2.Add(aueaterWhiteSpace);
          }
          aueaterWhiteSpace = null;
          //add the eater to the list

          lst2.Add(eater);
        }        

      }//foreach

      // Tags the first argument of DATEPART and DATEADD. The sequence is the function, optional
      // whitespace, "(", optional whitespace, then an unknown word. Any other eater resets every
      // flag, so the word must come immediately after the bracket, whitespace aside.
      List<ISQLEater> lst3 = new List<ISQLEater>();
			bool slevelflag = false;
			bool smonthflag = false;
			bool atclevelflag = false;
			bool padatypeflag = false;
			foreach (ISQLEater eater2 in lst2)
      {
        eater = eater2;
        //match the datepart argument of DATEPART and DATEADD
        if (eater.GetType() == typeof(DATEPART)){
          smonthflag = true;
          padatypeflag = true;
          lst3.Add(eater);
          
        }else if (eater.GetType() == typeof(DATEADD)){
          atclevelflag = true;
          padatypeflag = true;
          lst3.Add(eater);
        }else if (eater.GetType() == typeof(WhiteSpaceSequence)){
          lst3.Add(eater);
        }else if (eater.GetType() == typeof(OpenRoundBracket) && padatypeflag){
						lst3.Add(eater);
						slevelflag = true;
			  }else if (eater.GetType() == typeof(UNKOWNWord)  && slevelflag){
			    if (smonthflag){
										DATEPART_DATEPARTARG month = new DATEPART_DATEPARTARG();
										// The word is replaced only when the date-part eater
										// accepts it; otherwise the unknown word is kept as it
										// was.
										EatResult er = month.TryEat(eater.AtePortion);
										if(er.AteSomething){
										  lst3.Add(month);
										}else{
										  lst3.Add(eater);
										}
						}else if(atclevelflag){
										DATEADD_DATEPARTARG tlevel = new DATEADD_DATEPARTARG();
										EatResult er = tlevel.TryEat(eater.AtePortion);
										if(er.AteSomething){
										  lst3.Add(tlevel);
										}else{
										  lst3.Add(eater);
										}
						}else{
							  //unexpected, do nothing
								lst3.Add(eater);
			    }
			    // Cleared after the first word so later unknown words in the same call are not
			    // tagged.
			    atclevelflag = false;
			    smonthflag = false;
			    slevelflag = false;
			    padatypeflag = false;
			  }else{
			    atclevelflag = false;
			    smonthflag = false;
			    slevelflag = false;
			    padatypeflag = false;
			    lst3.Add(eater);
			  }
			}
			
			
      return lst3;
    }//Parse


    
    /// <summary>
    /// Build the token strings needed to evaluate tokens
    /// </summary>
    private static void Setup()
    {
      // Cleared before the setup guard so every Parse starts from an empty token list even after
      // the first call.
      lstOutTokens.Clear();
      
      if ((alreadysetup))
      {
        return;
      }
      #region define tokens
      _lstWhiteSpace.Add("\r" [0], (int)TOKEN_WS);
      _lstWhiteSpace.Add("\n" [0], (int)TOKEN_WS);
      _lstWhiteSpace.Add("\t" [0], (int)TOKEN_WS);
      _lstWhiteSpace.Add(" " [0], (int)TOKEN_WS);

			// The hashtable mirrors the whitespace set. Nothing in this class reads it back.
			foreach(char c in _lstWhiteSpace.Keys)
			{
				_ht.Add(c, (int)TOKEN_WS);
			}
			        
      _lstDigits.Add("0" [0], 0);
      _lstDigits.Add("1" [0], 0);
      _lstDigits.Add("2" [0], 0);
      _lstDigits.Add("3" [0], 0);
      _lstDigits.Add("4" [0], 0);
      _lstDigits.Add("5" [0], 0);
      _lstDigits.Add("6" [0], 0);
      _lstDigits.Add("7" [0], 0);
      _lstDigits.Add("8" [0], 0);
      _lstDigits.Add("9" [0], 0);

      //now define the base tsql tokens
      lstTokens.Add(new KeyValuePair<string, Token>(" ", new Token(){ TokenID= TOKEN_WS, Type = typeof(WhiteSpace)}));
      lstTokens.Add(new KeyValuePair<string, Token>("\r", new Token(){ TokenID= TOKEN_WS, Type = typeof(WhiteSpace)}));
      lstTokens.Add(new KeyValuePair<string, Token>("\t", new Token(){ TokenID= TOKEN_WS, Type = typeof(WhiteSpace)}));
      lstTokens.Add(new KeyValuePair<string, Token>("\n", new Token(){ TokenID= TOKEN_WS, Type = typeof(WhiteSpace)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>(",", new Token(){ TokenID= TOKEN_SEPARATOR, Type = typeof(Comma)}));
      lstTokens.Add(new KeyValuePair<string, Token>("+", new Token(){ TokenID= TOKEN_OPERATOR, Type = typeof(SQL_Planner.Operator)}));
      lstTokens.Add(new KeyValuePair<string, Token>("-", new Token(){ TokenID= TOKEN_OPERATOR, Type = typeof(SQL_Planner.Operator)}));
      lstTokens.Add(new KeyValuePair<string, Token>("*", new Token(){ TokenID= TOKEN_OPERATOR, Type = typeof(SQL_Planner.Operator)}));
      lstTokens.Add(new KeyValuePair<string, Token>("/", new Token(){ TokenID= TOKEN_OPERATOR, Type = typeof(SQL_Planner.Operator)}));
      lstTokens.Add(new KeyValuePair<string, Token>("(", new Token(){ TokenID= TOKEN_OPENROUNDBRACKET, Type = typeof(OpenRoundBracket)}));
      lstTokens.Add(new KeyValuePair<string, Token>(")", new Token(){ TokenID= TOKEN_CLOSEROUNDBRACKET, Type = typeof(CloseRoundBracket)}));
      lstTokens.Add(new KeyValuePair<string, Token>(".", new Token(){ TokenID= TOKEN_PERIOD, Type = typeof(Period)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("SELECT", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SELECT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("TOP", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Token_Types.Keywords.TOP)}));
      lstTokens.Add(new KeyValuePair<string, Token>("DISTINCT", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(Evdavia.UNISQL.SQL_Token_Types.Keywords.DISTINCT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("FROM", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.FROM)}));
      lstTokens.Add(new KeyValuePair<string, Token>("WHERE", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.WHERE)}));
      lstTokens.Add(new KeyValuePair<string, Token>("GROUP", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.GROUP)}));
      lstTokens.Add(new KeyValuePair<string, Token>("BY", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.BY)}));
      lstTokens.Add(new KeyValuePair<string, Token>("HAVING", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.HAVING)}));
      lstTokens.Add(new KeyValuePair<string, Token>("ORDER", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.ORDER)}));
      lstTokens.Add(new KeyValuePair<string, Token>("ASC", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.ASC)}));
      lstTokens.Add(new KeyValuePair<string, Token>("DESC", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.DESC)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("AND", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.AND)}));
      lstTokens.Add(new KeyValuePair<string, Token>("OR", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.OR)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("FULL", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.FULL)}));
      lstTokens.Add(new KeyValuePair<string, Token>("INNER", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.INNER)}));
      lstTokens.Add(new KeyValuePair<string, Token>("OUTER", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.OUTER)}));
      lstTokens.Add(new KeyValuePair<string, Token>("LEFT", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.LEFT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("RIGHT", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.RIGHT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("JOIN", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.JOIN)}));
      lstTokens.Add(new KeyValuePair<string, Token>("ON", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.ON)}));
      lstTokens.Add(new KeyValuePair<string, Token>("AS", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.AS)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("CASE", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.CASE)}));
      lstTokens.Add(new KeyValuePair<string, Token>("WHEN", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.WHEN)}));
      lstTokens.Add(new KeyValuePair<string, Token>("THEN", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.THEN)}));
      lstTokens.Add(new KeyValuePair<string, Token>("ELSE", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.ELSE)}));
      lstTokens.Add(new KeyValuePair<string, Token>("END", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(SQL_Planner.SQL_Token_Types.Keywords.END)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("=", new Token(){ TokenID= TOKEN_COMPARATOR, Type = typeof(Comparator)}));
      lstTokens.Add(new KeyValuePair<string, Token>(">=", new Token(){ TokenID= TOKEN_COMPARATOR, Type = typeof(Comparator)}));
      lstTokens.Add(new KeyValuePair<string, Token>("<=", new Token(){ TokenID= TOKEN_COMPARATOR, Type = typeof(Comparator)}));
      lstTokens.Add(new KeyValuePair<string, Token>("<>", new Token(){ TokenID= TOKEN_COMPARATOR, Type = typeof(Comparator)}));
      lstTokens.Add(new KeyValuePair<string, Token>("<", new Token(){ TokenID= TOKEN_COMPARATOR, Type = typeof(Comparator)}));
      lstTokens.Add(new KeyValuePair<string, Token>(">", new Token(){ TokenID= TOKEN_COMPARATOR, Type = typeof(Comparator)}));
      lstTokens.Add(new KeyValuePair<string, Token>("IN", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(Comparator)}));
      lstTokens.Add(new KeyValuePair<string, Token>("LIKE", new Token(){ TokenID= TOKEN_KEYWORD, Type = typeof(Comparator)}));
      
      
      lstTokens.Add(new KeyValuePair<string, Token>("SUM", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Planner.SQL_Token_Types.Aggregate_Functions.SUM)}));
      lstTokens.Add(new KeyValuePair<string, Token>("AVG", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Planner.SQL_Token_Types.Aggregate_Functions.AVG)}));
      lstTokens.Add(new KeyValuePair<string, Token>("MIN", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Planner.SQL_Token_Types.Aggregate_Functions.MIN)}));
      lstTokens.Add(new KeyValuePair<string, Token>("MAX", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Planner.SQL_Token_Types.Aggregate_Functions.MAX)}));
      lstTokens.Add(new KeyValuePair<string, Token>("COUNT", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Planner.SQL_Token_Types.Aggregate_Functions.COUNT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("SUBSTRING", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.SUBSTRING)}));
      lstTokens.Add(new KeyValuePair<string, Token>("CONCAT", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(Evdavia.UNISQL.SQL_Token_Types.Functions.CONCAT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("COALESCE", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(Evdavia.UNISQL.SQL_Token_Types.Functions.COALESCE)}));
      lstTokens.Add(new KeyValuePair<string, Token>("ISNULL", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.ISNULL)}));
      lstTokens.Add(new KeyValuePair<string, Token>("LOWER", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.LOWER)}));
      lstTokens.Add(new KeyValuePair<string, Token>("UPPER", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.UPPER)}));
      lstTokens.Add(new KeyValuePair<string, Token>("LTRIM", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.LTRIM)}));
      lstTokens.Add(new KeyValuePair<string, Token>("RTRIM", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.RTRIM)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("TOLONG", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.TOLONG)}));
      lstTokens.Add(new KeyValuePair<string, Token>("TOSTRING", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.TOSTRING)}));
      lstTokens.Add(new KeyValuePair<string, Token>("TODECIMAL", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.TODECIMAL)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("DATEPART", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.DATEPART)}));
      lstTokens.Add(new KeyValuePair<string, Token>("DATEADD", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.DATEADD)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("ABS", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.ABS)}));
      lstTokens.Add(new KeyValuePair<string, Token>("SIGN", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.SIGN)}));
      lstTokens.Add(new KeyValuePair<string, Token>("CAST", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.CAST)}));
      lstTokens.Add(new KeyValuePair<string, Token>("YEAR", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.YEAR)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("MONTH", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.MONTH)}));
      lstTokens.Add(new KeyValuePair<string, Token>("DAY", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.DAY)}));
      lstTokens.Add(new KeyValuePair<string, Token>("GETDATE", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.GETDATE)}));
      lstTokens.Add(new KeyValuePair<string, Token>("ROUND", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.ROUND)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("LEN", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.LEN)}));
      lstTokens.Add(new KeyValuePair<string, Token>("CHARINDEX", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.CHARINDEX)}));
      lstTokens.Add(new KeyValuePair<string, Token>("PATINDEX", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.PATINDEX)}));
      lstTokens.Add(new KeyValuePair<string, Token>("REPLACE", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.REPLACE)}));
			      
      lstTokens.Add(new KeyValuePair<string, Token>("CBOOL", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.CBOOL)}));
      lstTokens.Add(new KeyValuePair<string, Token>("CDATE", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.CDATE)}));
      lstTokens.Add(new KeyValuePair<string, Token>("CINT", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.CINT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("CLNG", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.CLNG)}));
      lstTokens.Add(new KeyValuePair<string, Token>("CSTR", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.CSTR)}));
      lstTokens.Add(new KeyValuePair<string, Token>("IIF", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.IIF)}));
      lstTokens.Add(new KeyValuePair<string, Token>("LCASE", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.LCASE)}));
      // LEFT and RIGHT also appear earlier as keywords. The keyword entry is tried first, so
      // "LEFT(" fails the keyword rule, because "(" is not whitespace, and falls through to this
      // function entry.
      lstTokens.Add(new KeyValuePair<string, Token>("LEFT", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.LEFTFn)}));
      lstTokens.Add(new KeyValuePair<string, Token>("MID", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.MID)}));
      lstTokens.Add(new KeyValuePair<string, Token>("NOW", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.NOW)}));
      lstTokens.Add(new KeyValuePair<string, Token>("RIGHT", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.RIGHTFn)}));
      lstTokens.Add(new KeyValuePair<string, Token>("UCASE", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.NonSQLFunctions.UCASE)}));

      lstTokens.Add(new KeyValuePair<string, Token>("INSTR", new Token(){ TokenID= TOKEN_FUNCTION, Type = typeof(SQL_Token_Types.Functions.INSTR)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("BIGINT", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.BIGINT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("BIT", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.BIT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("CHAR", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.CHAR)}));
      lstTokens.Add(new KeyValuePair<string, Token>("DATETIME", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.DATETIME)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("DECIMAL", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.DECIMAL)}));
      lstTokens.Add(new KeyValuePair<string, Token>("FLOAT", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.FLOAT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("INT", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.INT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("MONEY", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.MONEY)}));
      lstTokens.Add(new KeyValuePair<string, Token>("NCHAR", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.NCHAR)}));
      
      lstTokens.Add(new KeyValuePair<string, Token>("NUMERIC", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.NUMERIC)}));
      lstTokens.Add(new KeyValuePair<string, Token>("SMALLINT", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.SMALLINT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("TINYINT", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.TINYINT)}));
      lstTokens.Add(new KeyValuePair<string, Token>("VARCHAR", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Token_Types.DataTypes.VARCHAR)}));
      
      // NULL is filed under the data type rule, so it must be followed by whitespace or ")";
      // "NULL," is not recognised and buffers as unknown text.
      lstTokens.Add(new KeyValuePair<string, Token>("NULL", new Token(){ TokenID= TOKEN_DATATYPE, Type = typeof(SQL_Planner.SQL_Token_Types.Literals.NULL)}));
      #endregion

      // One length per entry, kept in the same order as lstTokens. Nothing in this class reads it.
      foreach (KeyValuePair<string, Token> tmp in lstTokens)
      {
        lstTokenLengths.Add(tmp.Key.Length);
      }
      
      alreadysetup = true;
    }


  }//TokenScanner2
}//Evdavia.UNISQL

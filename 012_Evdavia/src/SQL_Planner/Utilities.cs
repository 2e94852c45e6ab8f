/*
 * Holds process-wide parser settings and helpers that the SQL eater classes share while tokenizing
 * and matching SQL. The static execution context and standard ID decide which delimiters wrap
 * table or field names and whether the old join style applies, so callers must set them before
 * asking. LastEaten records the previous eaten token and gates the keyword-prefix tests, which
 * check a case-insensitive prefix and then probe the following text with throwaway eaters. The
 * pattern methods compare sequences of eaten parts against arrays of Types, creating pattern
 * eaters by reflection and handing them new lists built from the tail of the part list.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;

using SQL_Planner.Interfaces;
using Evdavia.UNISQL;

#endregion  

namespace SQL_Planner
{
  public class Utilities
  {
    /// <summary>
    /// Native uses per-standard delimiters; WorkerDB always gets double quotes and never the old
    /// join style.
    /// </summary>
    public enum SQLExecutionContext
    {
      Native,
      WorkerDB
    }

    /// <summary>
    /// Passed through GetCorrectToString to objects that expose a ToString taking a Renamer; it
    /// maps a pattern part to a string.
    /// </summary>
    public delegate string Renamer(ISQLPatternEater part);

    /// <summary>
    /// Static, so one value serves every caller in the process, and changing it changes delimiter
    /// and join-style answers everywhere.
    /// </summary>
    private static SQLExecutionContext mySQLExecutionContext;
    public static SQLExecutionContext CurrentSQLExecutionContext
    {
      get { return Utilities.mySQLExecutionContext; }
      set { Utilities.mySQLExecutionContext = value; }
    }

    /// <summary>
    /// The static constructor sets -1, which no case matches, so it falls to the default branches:
    /// double quotes and no old join style.
    /// </summary>
    private static int myEvdaviaSQLStandardID;
    public static int EvdaviaSQLStandardID
    {
      get { return Utilities.myEvdaviaSQLStandardID; }
      set { Utilities.myEvdaviaSQLStandardID = value; }
    }

    private static string myWorkerDBType;
    public static string WorkerDBType
    {
      get { return Utilities.myWorkerDBType; }
      set { Utilities.myWorkerDBType = value; }
    }

    static Utilities()
    {
      CurrentSQLExecutionContext = SQLExecutionContext.Native;
      EvdaviaSQLStandardID      = -1;
    }

    /// <summary>
    /// True only in the Native context with standard ID 1, 5, 6 or 7; any other ID, including the
    /// initial -1, and the WorkerDB context give false.
    /// </summary>
    public static bool IsOldSQLJoinStyle()
    {
      if (Utilities.CurrentSQLExecutionContext == SQLExecutionContext.Native)
      {
        switch (Utilities.EvdaviaSQLStandardID)
        {
          case 1:
          case 5:
          case 6:
          case 7:
            return true;
            
          default :
            return false;
        }
      }
      else
      {
        return false;
      }
    }

    /// <summary>
    /// Example: in Native with ID 0 the name Orders becomes [Orders], with ID 3 it comes back bare,
    /// and in WorkerDB it becomes "Orders".
    /// </summary>
    public static string WrapSQLTableOrField(string tableorfield)
    {
      return Utilities.GetCorrectOpenDelimiter() + tableorfield + Utilities.GetCorrectCloseDelimiter();
    }

    /// <summary>
    /// Must stay in step with GetCorrectCloseDelimiter case for case, because WrapSQLTableOrField
    /// pairs their results; IDs 0 and 6 give a bracket, 3 gives an empty string, and every other ID
    /// gives a double quote.
    /// </summary>
    public static string GetCorrectOpenDelimiter()
    {
      if (Utilities.CurrentSQLExecutionContext == SQLExecutionContext.Native)
      {
        string strReturn = "\"";
        switch (Utilities.EvdaviaSQLStandardID)
        {
          case 0:
            strReturn = "[";
            break;
          case 1:
          case 2:
          case 4:
          case 5:
          case 7:
          case 8:
            strReturn = "\"";
            break;
          case 3:
            strReturn = "";
            break;
          case 6:
            strReturn = "[";
            break;
          default:
            strReturn = "\"";
            break;
        }
        return strReturn;
      }
      else
      {
        return "\"";
      }
    }

    /// <summary>
    /// Mirror of GetCorrectOpenDelimiter, returning the matching closing delimiter for each ID and
    /// context.
    /// </summary>
    public static string GetCorrectCloseDelimiter()
    {
      if (Utilities.CurrentSQLExecutionContext == SQLExecutionContext.Native)
      {
        string strReturn = "\"";
        switch (Utilities.EvdaviaSQLStandardID)
        {
          case 0:
            strReturn = "]";
            break;
          case 1:
          case 2:
          case 4:
          case 5:
          case 7:
          case 8:
            strReturn = "\"";
            break;
          case 3:
            strReturn = "";
            break;
          case 6:
            strReturn = "]";
            break;
          default:
            strReturn = "\"";
            break;
        }
        return strReturn;
      }
      else
      {
        return "\"";
      }
    }

    /// <summary>
    /// Uses reflection to look for a public method whose string form equals the exact text compared
    /// below; if found it invokes ToString by name with the renamer as the single argument,
    /// otherwise it falls back to the plain ToString. obj must not be null, since GetType is called
    /// on it.
    /// </summary>
    public static string GetCorrectToString(object obj, Renamer renamer)
    {
      string returnString = "";
      System.Type t = obj.GetType();

      MemberInfo[] mis = t.GetMethods();

      bool foundToString = false;
      if (mis != null)
      {
        foreach (MemberInfo mi in mis)
        {
          // An exact string match on the member's signature text, so a method written with a
          // different return or parameter type is not found.
          if (mi.ToString() == "System.String ToString(Renamer)")
          {
            foundToString = true;
            break;
          }
        }
      }

      if (!foundToString)
      {
        returnString = obj.ToString();
      }
      else
      {
        // InvokeMember chooses the ToString overload that fits the one-element argument array, so
        // the overload taking the renamer is called rather than the parameterless one.
        object o = t.InvokeMember
          (
          "ToString",
          BindingFlags.InvokeMethod | BindingFlags.Default,
          null,
          obj,
          new object[] { renamer }
          );
        returnString = (string)o;
      }


      return returnString;
    }


    /// <summary>
    /// Set by callers to the most recently eaten token; null means nothing has been eaten yet,
    /// which lets the prefix tests below pass their first check.
    /// </summary>
    private static ISQLEater myLastEaten;
    public static ISQLEater LastEaten
    {
      get { return Utilities.myLastEaten; }
      set { Utilities.myLastEaten = value; }
    }

    /// <summary>
    /// True when wholeString starts with matchString, ignoring case, and the prefix is either the
    /// whole string or followed by text a WhiteSpace eater can eat; the previous eaten token, if
    /// any, must also be WhiteSpace, so a match can only begin at the start or after whitespace.
    /// </summary>
    public static bool IsBeginMatchAndFollowedByWhiteSpace(string matchString, string wholeString)
    {
      bool isMatch = true;

      if (Utilities.LastEaten != null)
      {
        if (Utilities.LastEaten.GetType() != typeof(WhiteSpace))
        {
          return false;
        }
      }

      // Guards the Substring below, which would throw when the string is shorter than the prefix.
      if (wholeString.Length < matchString.Length)
      {
        return false;
      }

      string remainingToEat = wholeString;

      if (String.Compare(remainingToEat.Substring(0, matchString.Length), matchString, true) == 0)
      {
        remainingToEat = remainingToEat.Substring(matchString.Length);

        // An empty remainder means the prefix ends the input, which counts as a match.
        if (remainingToEat != "")
        {
          WhiteSpace space = new WhiteSpace();
          EatResult spaceRes = space.TryEat(remainingToEat);
          if (!spaceRes.AteSomething)
          {
            isMatch = false;
          }
        }
      }
      else
      {
        isMatch = false;
      }

      return isMatch;
    }

    /// <summary>
    /// Same test with wider borders: the previous token may also be a Comma or OpenRoundBracket,
    /// and the text after the prefix may begin with anything a WhiteSpace, CloseRoundBracket, Comma
    /// or OpenRoundBracket eater takes. Example: COUNT in "count(x)" can pass through the
    /// OpenRoundBracket probe, while "counter" is rejected when none of the four eaters take "er".
    /// </summary>
    public static bool IsBeginMatchAndFollowedByWhiteSpaceOrRoundBracketOrComma(string matchString, string wholeString)
    {
      bool isMatch = true;

      if (Utilities.LastEaten != null)
      {
        if ((Utilities.LastEaten.GetType() != typeof(WhiteSpace))
          && (Utilities.LastEaten.GetType() != typeof(Comma))
          && (Utilities.LastEaten.GetType() != typeof(OpenRoundBracket))
          )
        {
          return false;
        }
      }

      if (wholeString.Length < matchString.Length)
      {
        return false;
      }

      string remainingToEat = wholeString;

      if (String.Compare(remainingToEat.Substring(0, matchString.Length), matchString, true) == 0)
      {
        remainingToEat = remainingToEat.Substring(matchString.Length);

        if (remainingToEat != "")
        {
          // The probes run in order and stop at the first eater that eats something; each is a new
          // instance used only to test the remainder.
          WhiteSpace space = new WhiteSpace();
          EatResult spaceRes = space.TryEat(remainingToEat);
          if (!spaceRes.AteSomething)
          {
            CloseRoundBracket rightBracket = new CloseRoundBracket();
            EatResult rightBracketRes = rightBracket.TryEat(remainingToEat);
            if (!rightBracketRes.AteSomething)
            {
              Comma comma = new Comma();
              EatResult commaRes = comma.TryEat(remainingToEat);
              if (!commaRes.AteSomething)
              {
                OpenRoundBracket leftBracket = new OpenRoundBracket();
                EatResult leftBracketRes = leftBracket.TryEat(remainingToEat);
                if (!leftBracketRes.AteSomething)
                {
                  isMatch = false;
                }
              }
            }
          }
        }
      }
      else
      {
        isMatch = false;
      }

      return isMatch;
    }

    /// <summary>
    /// Walks pattern and sqlParts in parallel from index 0. A pattern Type listing ISQLEater must
    /// equal the part's exact runtime type; one listing ISQLPatternEater is instantiated and given
    /// every part from i onward, and fails the match if it eats nothing. Parts beyond the pattern's
    /// length are ignored.
    /// </summary>
    public static bool DoesSQLPatternMatch(Type[] pattern, List<ISQLEater> sqlParts)
    {
      bool isMatch = true;
      for (int i = 0; i < pattern.Length; i++)
      {
        // Example: a pattern of 3 Types against 2 parts fails when i reaches 2.
        if (i > (sqlParts.Count - 1))
        {
          isMatch = false;
          break;
        }

        Type[] intarfaces = pattern[i].GetInterfaces();
        bool isISQLEater = false;
        bool isISQLPatternEater = false;
        foreach (Type intarface in intarfaces)
        {
          if (intarface == typeof(ISQLEater))
          {
            isISQLEater = true;
            break;
          }

          if (intarface == typeof(ISQLPatternEater))
          {
            isISQLPatternEater = true;
            break;
          }
        }

        if (isISQLEater)
        {
          if (sqlParts[i].GetType() != pattern[i])
          {
            isMatch = false;
            break;
          }
        }
        if (isISQLPatternEater)
        {
          // pattern[i] is a Type object, so an instance of the named type is created with its
          // parameterless constructor.
          ISQLPatternEater patternEater = System.Activator.CreateInstance(pattern[i]) as ISQLPatternEater;
          PatternEatResult patEater = patternEater.TryEat(Utilities.CopyListOfSQLEaters(sqlParts, i));
          if (!patEater.AteSomething)
          {
            isMatch = false;
            break;
          }
        }
      }

      return isMatch;
    }

    /// <summary>
    /// Same walk as DoesSQLPatternMatch, but pattern slot i is compared with part i + itsp, so
    /// matching starts at offset itsp. Example: itsp 2 with a pattern of 3 needs at least 5 parts.
    /// </summary>
    public static bool DoesSQLPatternMatch2(Type[] pattern, List<ISQLEater> sqlParts, int itsp)
    {
      bool isMatch = true;
      for (int i = 0; i < pattern.Length; i++)
      {
        if ((i + itsp) > (sqlParts.Count - 1))
        {
          isMatch = false;
          break;
        }

        Type[] intarfaces = pattern[i].GetInterfaces();
        bool isISQLEater = false;
        bool isISQLPatternEater = false;
        foreach (Type intarface in intarfaces)
        {
          if (intarface == typeof(ISQLEater))
          {
            isISQLEater = true;
            break;
          }

          if (intarface == typeof(ISQLPatternEater))
          {
            isISQLPatternEater = true;
            break;
          }
        }

        if (isISQLEater)
        {
          if (sqlParts[i + itsp].GetType() != pattern[i])
          {
            isMatch = false;
            break;
          }
        }
        if (isISQLPatternEater)
        {
          ISQLPatternEater patternEater = System.Activator.CreateInstance(pattern[i]) as ISQLPatternEater;
          PatternEatResult patEater = patternEater.TryEat(Utilities.CopyListOfSQLEaters(sqlParts, i + itsp));
          if (!patEater.AteSomething)
          {
            isMatch = false;
            break;
          }
        }
      }

      return isMatch;
    }

    /// <summary>
    /// Compares exact runtime types only, without creating pattern eaters. Example: a pattern of 3
    /// with itsp 2 against 4 items returns false at once, since items 2 to 4 would be needed.
    /// </summary>
    public static bool DoesMixedSQLPatternMatch(Type[] pattern, List<object> tokensOrPatterns, int itsp)
    {
      bool isMatch = true;
      if (pattern.Length + itsp > tokensOrPatterns.Count)
      {
        return false;
      }

      for (int i = 0; i < pattern.Length; i++)
      {
        if (pattern[i] != tokensOrPatterns[i + itsp].GetType())
        {
          isMatch = false;
          break;
        }
      }

      return isMatch;
    }

    /// <summary>
    /// Copies item references, not the items, so a change made to an item is seen through both
    /// lists.
    /// </summary>
    public static List<X> CopyList<X>(List<X> listToCopy)
    {
      return Utilities.CopyList<X>(listToCopy, 0, listToCopy.Count);
    }

    public static List<X> CopyList<X>(List<X> listToCopy, int copyFromIndex)
    {
      return Utilities.CopyList<X>(listToCopy, copyFromIndex, listToCopy.Count - copyFromIndex);
    }

    /// <summary>
    /// Example: five items, copyFromIndex 1 and howManyToCopy 2 yield items 1 and 2.
    /// </summary>
    public static List<X> CopyList<X>(List<X> listToCopy, int copyFromIndex, int howManyToCopy)
    {
      List<X> newList = new List<X>();
      int count = 0;

      for (int i = copyFromIndex; i < listToCopy.Count; i++)
      {
        newList.Add(listToCopy[i]);
        count++;
        if (count >= howManyToCopy)
        {
          break;
        }
      }

      return newList;
    }

    public static List<ISQLEater> CopyListOfSQLEaters(List<ISQLEater> listToCopy)
    {
      return Utilities.CopyListOfSQLEaters(listToCopy, 0);
    }

    /// <summary>
    /// A copyFromIndex at or beyond Count gives an empty list rather than throwing.
    /// </summary>
    public static List<ISQLEater> CopyListOfSQLEaters(List<ISQLEater> listToCopy, int copyFromIndex)
    {
      List<ISQLEater> newList = new List<ISQLEater>();

      for (int i = copyFromIndex; i < listToCopy.Count; i++)
      {
        newList.Add(listToCopy[i]);
      }

      return newList;
    }

    public static List<ISQLPatternEater> CopyListOfSQLPatternEaters(List<ISQLPatternEater> listToCopy)
    {
      return Utilities.CopyListOfSQLPatternEaters(listToCopy, 0);
    }

    public static List<ISQLPatternEater> CopyListOfSQLPatternEaters(List<ISQLPatternEater> listToCopy, int copyFromIndex)
    {
      List<ISQLPatternEater> newList = new List<ISQLPatternEater>();

      for (int i = copyFromIndex; i < listToCopy.Count; i++)
      {
        newList.Add(listToCopy[i]);
      }

      return newList;
    }

    /// <summary>
    /// Same parallel walk as DoesSQLPatternMatch, but tests each interface with IsAssignableFrom,
    /// so for a Type implementing both interfaces both checks run.
    /// </summary>
    public static bool DoesSQLMixedPatternMatch(Type[] pattern, List<ISQLEater> sqlParts)
    {
      bool isMatch = true;
      for (int i = 0; i < pattern.Length; i++)
      {
        if (i > (sqlParts.Count - 1))
        {
          isMatch = false;
          break;
        }

        // pattern[i] is a Type object, so these checks test which interface the named type
        // implements.
        if (typeof(ISQLEater).IsAssignableFrom(pattern[i]))
        {
          if (sqlParts[i].GetType() != pattern[i])
          {
            isMatch = false;
            break;
          }
        }
        if (typeof(ISQLPatternEater).IsAssignableFrom(pattern[i]))
        {
          ISQLPatternEater patternEater = System.Activator.CreateInstance(pattern[i]) as ISQLPatternEater;
          PatternEatResult patEater = patternEater.TryEat(Utilities.CopyListOfSQLEaters(sqlParts, i));
          if (!patEater.AteSomething)
          {
            isMatch = false;
            break;
          }
        }
      }

      return isMatch;
    }

    /// <summary>
    /// Matches sqlParts against a sequence of slots, each an array of alternative Types tried in
    /// order; the first alternative that matches takes the slot. A null in a slot makes it
    /// optional. An ISQLEater Type consumes exactly the next part when its runtime type is equal;
    /// any other Type is created as an ISQLPatternEater and consumes what it ate. Parts left after
    /// the last slot stay in Remaining without failing the match.
    /// </summary>
    public static MixedBagEatResult TryEatMixedBag(Type[][] mixedBag, List<ISQLEater> sqlParts)
    {
      MixedBagEatResult mber = new MixedBagEatResult();
      mber.IsMatch = true;

      // An empty input never matches, even when every slot is optional.
      if (sqlParts.Count == 0)
      {
        mber.IsMatch = false;
        return mber;
      }

      // Works on a new list so eaten parts can be dropped from Remaining without changing the
      // caller's list.
      mber.Remaining = Utilities.CopyListOfSQLEaters(sqlParts, 0);
      for (int i = 0; i < mixedBag.Length; i++)
      {

        bool containsNull = false;
        bool isMatch = false;
        for (int j = 0; j < mixedBag[i].Length; j++)
        {

          if (mixedBag[i][j] == null)
          {
            containsNull = true;
            continue;
          }

          Type tempType = mixedBag[i][j];

          Type[] intarfaces = tempType.GetInterfaces();
          bool isISQLEater = false;
          foreach (Type intarface in intarfaces)
          {
            if (intarface == typeof(ISQLEater))
            {
              isISQLEater = true;
              break;
            }
          }

          if (isISQLEater)
          {
            // Remaining is never empty here, because the loop stops as soon as it empties.
            if (tempType == mber.Remaining[0].GetType())
            {
              isMatch = true;
              mber.Consumed.Add(mber.Remaining[0]);
              mber.MatchParts.Add(mber.Remaining[0]);
              mber.Remaining = Utilities.CopyListOfSQLEaters(mber.Remaining, 1);
              break;
            }
          }
          else
          {
            ISQLPatternEater patternEater = System.Activator.CreateInstance(tempType) as ISQLPatternEater;
            PatternEatResult per = patternEater.TryEat(mber.Remaining);
            if (per.AteSomething)
            {
              isMatch = true;
              // Consumed collects the raw parts eaten, while MatchParts gets one entry per slot:
              // the part itself, the pattern eater, or null.
              mber.Consumed.AddRange(per.AtePortion);
              mber.MatchParts.Add(per.PatternEater);
              mber.Remaining = per.Remaining;
              break;
            }
          }
        }
        if (!isMatch && containsNull)
        {
          // The null placeholder keeps MatchParts aligned with slot positions when an optional
          // slot is skipped.
          mber.MatchParts.Add(null);
        }
        if (!isMatch && !containsNull)
        {
          mber.IsMatch = false;
          break;
        }
        // Running out of parts ends the loop; it is a match only when every later slot is
        // optional (holds a null).
        if (mber.Remaining.Count == 0)
        {
          // Example: with three slots and every part eaten in slot 0, slots 1 and 2 must each hold
          // a null, otherwise IsMatch becomes false.
          for (int k = i + 1; k < mixedBag.Length; k++)
          {
            if (Array.IndexOf(mixedBag[k], null) < 0) mber.IsMatch = false;
          }
          break;
        }
        if (!(mber.IsMatch))
        {
          break;
        }
      }

      return mber;
    }
  }
}

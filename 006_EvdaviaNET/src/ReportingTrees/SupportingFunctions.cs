/*
 * Provides two static checks of a path or file name against the characters reported by
 * Path.GetInvalidFileNameChars. ContainsIllegalFileNameChars treats its input as a full path. It
 * uses Uri to tell UNC paths from others and lets folder separators and a drive colon through. For
 * non-UNC paths it also requires a drive-letter or root prefix. ContainsIllegalFileNameChars2
 * treats its input as a single name, so any backslash counts as illegal.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Evdavia.NET.ReportingTrees
{
    public abstract class SupportingFunctions
       {
           /// <summary>
           /// Checks a path for characters from Path.GetInvalidFileNameChars, treating backslash (and the folder separator) as
           /// a separator; Uri throws if Value is not an absolute path or URI.
           /// </summary>
           public static bool ContainsIllegalFileNameChars(string Value)
           {
               char InvalidFileNameChar = '\0';
               // Uri parses the whole path first, so a relative path or null throws here before
               // any character is tested; UNC paths skip this block and go to the second one.
               if (!new Uri(Value).IsUnc)
               {
                   foreach (char FileNameChar in System.IO.Path.GetInvalidFileNameChars())
                      {
                      InvalidFileNameChar = FileNameChar;
                          if (InvalidFileNameChar == System.IO.Path.DirectorySeparatorChar)
                          {
                              continue;
                          }
                          switch (InvalidFileNameChar)
                          {
                              case '\\':
                                  continue;
                              case ':':
                                  // Skipping the first two characters allows the colon of a drive
                                  // prefix such as "C:", while "C:\a:b" still returns true.
                                  if (Value.Remove(0, 2).Contains(InvalidFileNameChar))
                                  {
                                      return true;
                                  }
                                  else
                                  {
                                      continue;
                                  }
                              default:
                                  if (Value.Contains(InvalidFileNameChar))
                                  {
                                      return true;
                                  }
                                  else
                                  {
                                      continue;
                                  }
                          }
                      }
                   // A non-UNC path passes only if it starts with a drive letter and colon, e.g.
                   // "C:\Reports\a.xls" gives false, or (where '/' separates folders) with '/'.
                   if ((Char.IsLetter(Value[0]) && Value[1] == ':') || (System.IO.Path.DirectorySeparatorChar == '/' && Value[0] == '/'))
                   {
                       return false;
                   }
                   return true;
               }
               // Reached only for UNC paths, since the first block always returns. Backslashes are
               // allowed here, and any other invalid character, e.g. ':' in "\\server\share\a:b",
               // gives true.
               if (new Uri(Value).IsUnc)
               {
                   foreach (char FileNameChar in System.IO.Path.GetInvalidFileNameChars())
                      {
                      InvalidFileNameChar = FileNameChar;
                          if (InvalidFileNameChar != '\\' && Value.Contains(InvalidFileNameChar))
                          {
                              return true;
                          }
                          else
                          {
                              continue;
                          }
                      }
               }
               return false;
           }

           public static bool ContainsIllegalFileNameChars2(string Value)
           {
               char InvalidFileNameChar = '\0';
               // Any backslash counts as illegal, so "dir\a.xls" returns true and the loop below
               // only ever checks single names.
               if (Value.Contains("\\"))
               {
                   return true;
               }
               else
               {
                   // Returns true on the first invalid character found; an empty string contains
                   // none and gives false.
                   foreach (char FileNameChar in System.IO.Path.GetInvalidFileNameChars())
                      {
                      InvalidFileNameChar = FileNameChar;
                          if (InvalidFileNameChar != '\\' && Value.Contains(InvalidFileNameChar))
                          {
                              return true;
                          }
                          else
                          {
                              continue;
                          }
                      }
               }
               return false;
           }
    }
}

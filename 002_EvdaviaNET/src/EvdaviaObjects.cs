using System;
using System.Text;
using System.IO;
using Evdavia.NET;
using Evdavia.NET.Interfaces;
using Evdavia.NET.Types;
using Evdavia.NET.Integration.Interfaces;

namespace Evdavia.NET
{
	internal abstract class CommonRoutines
	{
		/// <summary>
		/// 	 This function searches for the last occurence of '\' and returns
		///  the path up to and including it, or an empty string if there is none
		/// </summary>
		public static string StripPathFromFile(string FullPath)
		{
		    // Works on the reversed string, so the first backslash found is the last one in the
		    // original path.
		    int L = 0;
		    string Parse = null;

			Parse = StrReverse(FullPath);
			L = Parse.IndexOf("\\");
			
			// A result of zero means the path ends in a backslash; that case, like having no
			// backslash at all (-1), returns an empty string. For "C:\a\b.txt" the reversed index
			// is 5, so "C:\a\" is returned.
			if ((L > 0))
			{
				// Cutting the reversed string from L keeps the backslash and everything before it
				// in the original order, so the result ends with the separator.
				Parse = Parse.Substring(L);
				Parse = StrReverse(Parse);
			}
			else
			{
				Parse = "";
			}
			
		return Parse;
		}

		/// <summary>
		/// 	VB.NET Equivalent of StrReverse
		/// </summary>
		public static string StrReverse(string Data)
		{
		    string Source = Data;

			StringBuilder sb = new StringBuilder();
			// Reverses one UTF-16 char at a time, so surrogate pairs come out in swapped order.
			for (int i = Source.Length - 1;i >= 0;i--)
				sb.Append(Source.Substring(i, 1));
				
			string Result = sb.ToString();
			
		return Result;
		}
		
        /// <summary>
        /// Recursively copies every file and subfolder from source into target, overwriting files
        /// that already exist and creating folders as needed.
        /// </summary>
        public static void CopyAll(DirectoryInfo source,DirectoryInfo target)
        {
            if (!Directory.Exists(target.FullName))
            {
                Directory.CreateDirectory(target.FullName);
            }

            foreach (FileInfo fi in source.GetFiles())
            {
                // Passing true to CopyTo replaces an existing file instead of throwing.
                fi.CopyTo(Path.Combine(target.ToString(), fi.Name), true);
            }

            foreach (DirectoryInfo diSourceSubDir in source.GetDirectories())
            {
                DirectoryInfo nextTargetSubDir = target.CreateSubdirectory(diSourceSubDir.Name);
                CopyAll(diSourceSubDir, nextTargetSubDir);
            }
        }

        /// <summary>
        /// Empties the folder but keeps the folder itself. Returns true only if at least one file
        /// or subfolder was removed, and false if the folder is missing or already empty.
        /// </summary>
        public static bool DeleteDirectoryContents(string Path)
        {
            bool bDone = false;
            if (Directory.Exists(Path))
            {
                foreach (string str in Directory.GetFiles(Path))
                {
                    File.Delete(str); bDone = true;
                }
                foreach (string str in Directory.GetDirectories(Path))
                {
                    // The recursive delete removes each subfolder even when it is not empty.
                    Directory.Delete(str, true); bDone = true;
                }

            }
            return bDone;
        }

	}

    /// <summary>
    /// Connection Objects
    /// </summary>
    /// <remarks>
    /// Connection encapsulates the details a database
    /// connection attributes.
    /// </remarks>
    public class Connection : EvdaviaObject, IConnection, Evdavia.NET.Interfaces.IDatabaseConnectionDetails
    {
        /// <summary>
        /// Indicates if this connection is an AutoConnection
        /// </summary>
        public bool IsAutoConnection { get; set; }

        /// <summary>
        /// indicates if this connection is for consolidation
        /// </summary>
        public bool IsConsolidationConnection { get; set; }

        /// <summary>
        /// specifies the name of the database on the connections server
        /// </summary>
        public string Catalog { get; set; }

        /// <summary>
        /// Connection Type
        /// </summary>
        /// <remarks>
        /// The connection type determines the mode of 
        /// authentication that isused to connect to the database
        /// </remarks>
        public eConnectionTypes ConnectionType { get; set; }

        /// <summary>
        /// password used to authenticate with the connection
        /// </summary>
        /// <remarks>SQL Server Connections Only</remarks>
        public string Password { get; set; }

        /// <summary>
        /// the name of the database server to connect to
        /// </summary>
        public string Server { get; set; }

        /// <summary>
        /// user used to authenticate with the connection
        /// </summary>
        public string User { get; set; }
        
    }
}

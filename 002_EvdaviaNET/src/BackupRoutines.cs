using System;
using System.IO;
using ALDATA;
using System.Windows.Forms;
using Evdavia.NET.InternalConnectivity;

namespace Evdavia.NET
{
    /// <summary>
    /// Provides back up and restore routines.
    /// </summary>
    internal class BackupRoutines
    {
        /// <summary>
        /// Backs up the Metadata to the specified file
        /// without prompting to overwrite an existing file.
        /// </summary>
        public bool Backup(string BackupFile)
        {
            // The parameterless overload always takes the configured repository folder and never
            // prompts, so an existing backup file is deleted.
            string reposistoryFolder = RepositoryLocation.GetRepositoryFolderLocation();
            return (this.Backup(BackupFile, reposistoryFolder, false));
        }

        /// <summary>
        /// Restores the meta data back to the original
        /// location, overwriting the current contents.
        /// </summary>
        public bool Restore(string BackupFile)
        {
            // Passing false means an existing repository folder is emptied without asking before
            // the archive is extracted.
            string reposistoryFolder = RepositoryLocation.GetRepositoryFolderLocation();
            return (this.Restore(BackupFile, reposistoryFolder, false));
        }

        /// <summary>
        /// Uses the cabinet tool in the UR folder to back up
        /// the specified file and path.  If the
        /// repository or backup paths don\'t exist, then
        /// this function will fail.
        /// </summary>
        public bool Backup(string BackupFile, string RepositoryPath, bool PromptOverwrite)
        {
            string templatesFolder = null;
            string repository = null;
            string backupFile = null;
            string cabFolder = null;
            string cabEXE = null;
            string fileSpec;
            bool delFile = false;
            string tempFile = null;

            string folderLocation = null;
            string folderName = "";

            try
            {
                backupFile = BackupFile;
                // An empty path leaves repository null, and WrapPath then throws on it further
                // down; the error reaches the caller wrapped by the catch below.
                if (RepositoryPath.Length > 0)
                {
                    repository = RepositoryPath;
                }


                //Check for the CAB file.
                if (Directory.Exists(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR"))
                {
                    if (File.Exists(BackupRoutines.WrapPath(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR") + "cabarc.exe"))
                    {
                        cabFolder = BackupRoutines.WrapPath(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR");
                    }
                    else
                    {
                        throw (new Exception(BackupRoutines.WrapPath(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR") + "cabarc.exe file does not exist"));
                    }
                }
                else
                {
                    throw (new Exception(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR folder does not exist"));
                }

                //Does this folder exist?
                if (!Directory.Exists(RepositoryPath))
                {
                    throw (new Exception(RepositoryPath + " folder does not exist."));
                }

                //Check for the Templates folder
                templatesFolder = BackupRoutines.WrapPath(RepositoryPath) + "Templates";
                if (!Directory.Exists(templatesFolder))
                {
                    throw (new Exception(templatesFolder + " folder does not exist."));
                }

                //Check for the backup folder.
                folderLocation = CommonRoutines.StripPathFromFile(backupFile);
                if (!Directory.Exists(folderLocation))
                {
                    throw (new Exception("The specified backup folder " + folderLocation + " does not exist."));
                }

                // The old file is kept while the archiver writes to a new file, and is replaced
                // only once the new archive exists.
                if (File.Exists(backupFile))
                {
                    if (PromptOverwrite)
                    {
                        delFile = (MessageBox.Show("A file by the name [" + backupFile + "] already exists. Would you like to overwrite this file?", "Overwrite File", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes);
                    }
                    else
                    {
                        delFile = true;
                    }
                    if (delFile)
                    {
                        tempFile = Path.Combine(folderLocation, Path.GetRandomFileName());
                    }
                    else
                    {
                        // A declined overwrite returns false instead of throwing, so callers can
                        // tell a user cancel apart from a failure.
                        return false;
                    }
                }

                cabEXE = BackupRoutines.WrapPath(cabFolder) + "cabarc.exe";
                // The trailing *.* together with the -r switch picks up every file in every
                // subfolder, and the quotes keep paths with spaces as one argument.
                fileSpec = "\"" + BackupRoutines.WrapPath(repository) + "*.*\"";
                folderName = RepositoryPath;
                if (folderName.EndsWith("\\"))
                {
                    folderName = folderName.Substring(0, folderName.Length - 1);
                }
                // This drops the first three characters, which is a drive root such as "C:\". For
                // "C:\Data\Repo\" the prefix becomes "Data\Repo". The line assumes a drive-letter
                // path of at least three characters; anything shorter throws.
                folderName = folderName.Substring(3);
                Compress(cabEXE, fileSpec, tempFile ?? backupFile, " -r -p -P \"" + folderName + "\" N ");

                // The archiver's exit code is barely checked in Compress, so the file's existence
                // is the real success test.
                if (File.Exists(tempFile ?? backupFile))
                {
                    if (tempFile != null)
                    {
                        File.Delete(backupFile);
                        File.Move(tempFile, backupFile);
                    }
                    return true;
                }
                else
                {
                    throw new Exception("The backup was unsuccessful. " + System.Environment.NewLine + System.Environment.NewLine + "Please ensure that no one is currently logged in and holding the MetaData open and then try again.");
                }



            }
            catch (Exception ex)
            {

                if (tempFile != null && File.Exists(tempFile))
                {
                    File.Delete(tempFile);
                }

                // Every failure, the user-facing messages above included, is rethrown with the
                // original message text only, and the original stack trace is lost.
                throw ( new Exception ( "An error occurred attempting to perform the backup. The error was: " + System.Environment.NewLine + System.Environment.NewLine + ex.Message ) );
                
            }
        }

        /// <summary>
        /// Restores the backed up templates folder
        /// to the repository path and overwrites
        /// all existing templates.
        /// </summary>
        public bool Restore(string BackupFile, string RepositoryPath, bool PromptOverwrite)
        {
            string repository = null;
            string backupFile = null;
            string cabFolder = null;
            string cabEXE = null;
            string fileSpec;
            bool overwrite = false;
            string folderLocation = null;
            try
            {
                backupFile = BackupFile;


                // The overwrite is confirmed here; the repository contents are wiped only after
                // the archiver and the backup folder have been checked.
                if (Directory.Exists(RepositoryPath))
                {
                    if (PromptOverwrite)
                    {
                        overwrite = (MessageBox.Show("A folder by the name [" + RepositoryPath + "] already exists. Would you like to overwrite this folders contents?", "Overwrite File", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes);
                    }
                    else
                    {
                        overwrite = true;
                    }

                    if (!overwrite)
                    {
                        // As with Backup, a refused overwrite returns false rather than throwing.
                        return false;
                    }
                }

                //Get the repository path
                if (RepositoryPath.Length > 0)
                {
                    repository = RepositoryPath;
                }


                //Check for the CAB file.
                if (Directory.Exists(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR"))
                {
                    if (File.Exists(BackupRoutines.WrapPath(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR") + "cabarc.exe"))
                    {
                        cabFolder = BackupRoutines.WrapPath(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR");
                    }
                    else
                    {
                        throw (new Exception(BackupRoutines.WrapPath(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR") + "cabarc.exe file does not exist"));
                    }
                }
                else
                {
                    throw (new Exception(BackupRoutines.WrapPath(GlobalSessionState.ExecutingPath()) + "UR folder does not exist"));
                }

                //Does this folder exist?
                if (!Directory.Exists(RepositoryPath))
                {
                    throw (new Exception(RepositoryPath + " folder does not exist."));
                }

                folderLocation = CommonRoutines.StripPathFromFile(backupFile);
                if (!Directory.Exists(folderLocation))
                {
                    throw (new Exception("The specified backup folder " + folderLocation + " does not exist."));
                }


                if (overwrite)
                {
                    CommonRoutines.DeleteDirectoryContents(RepositoryPath);
                }

                cabEXE = BackupRoutines.WrapPath(cabFolder) + "cabarc.exe";
                fileSpec = "\"" + BackupRoutines.WrapPath(repository) + "\"";
                // Every backslash in the destination is doubled before it is handed to the
                // archiver, so "C:\Repo\" becomes "C:\\Repo\\".
                fileSpec = fileSpec.Replace("\\", "\\\\");
                // The same helper runs extraction; the X command with -o overwrites without
                // prompting. The argument order is switches, then the cabinet, then the
                // destination.
                Compress(cabEXE, fileSpec, backupFile, "-r -p -o X ");

                // Success is judged only by evdavia.svd being present in the restored folder.
                if (File.Exists(BackupRoutines.WrapPath(repository) + "evdavia.svd"))
                {
                    return true;
                }
                else
                {
                    throw new Exception("The restore was unsuccessful. " + System.Environment.NewLine + System.Environment.NewLine + "Please ensure that no one is currently logged in and holding the MetaData open and then try again.");
                }



            }
            catch (Exception ex)
            {
                throw ( new Exception ( "An error occurred attempting to perform the backup. The error was: " + System.Environment.NewLine + System.Environment.NewLine + ex.Message ) );
                
            }
        }

        /// <summary>
        /// Wraps the specified path in \\ if
        /// the path didn\'t already end in a slash
        /// </summary>
        public static string WrapPath(string Path)
        {
            // Throws on a null path. An empty string becomes "\".
            if (!Path.EndsWith("\\"))
            {
                Path = Path + "\\";
            }
            return Path;
        }


        /// <summary>
        /// Sets up and runs the Cabinet File Manager to compress file/s.
        /// </summary>
        /// <param name="CompressEXE">Full path to CABARC.EXE</param>
        /// <param name="ToCompress">Full path to file to compress (wildcards allowed)</param>
        /// <param name="CompressedFile">Full path to compressed file to create</param>
        /// <param name="Switches">Any command line switches to use (eg -r = recurse subdirectories)</param>
        /// <returns>true if succeeded</returns>
        private static bool Compress(string CompressEXE, string ToCompress, string CompressedFile, string Switches)
        {
            string Command1;
            string sErr;
            bool Unix = true;
            string cmLine;

            if (!File.Exists(CompressEXE))
            {
                throw (new Exception("The file [" + CompressEXE + "] does not exist."));
            }

            // The final command line is Switches, then the quoted archive path, then ToCompress.
            // Switches must therefore end with the command letter and a trailing space.
            cmLine = Switches + "\"" + CompressedFile + "\" " + ToCompress;
            Command1 = CompressEXE;

            int returned = ShellAndWait(Command1, cmLine);
            // Unix is always true, so only the first switch runs. In it, only exit code 1 produces
            // an error, and every other code counts as success.
            if (Unix)
            {
                switch (returned)
                {
                    case 1:
                        sErr = "Unknown error.";
                        break;
                    case 2:
                        sErr = "";
                        break;
                    default:
                        sErr = "";
                        break;
                }
            }
            else
            {
                switch (returned)
                {
                    case 1:
                        sErr = "No files specified.";
                        break;
                    case -1:
                        sErr = "Can\'t open input file.";
                        break;
                    case 0:
                    default:
                        sErr = "Unknown error.";
                        break;
                }
            }

            // An empty sErr means success. The message names only the executable, not the
            // arguments it was given.
            if (sErr.Length > 0)
            {
                sErr = CompressEXE + " Error: " + sErr + System.Environment.NewLine + "  The command specified was " + Command1;
                throw (new Exception(sErr));
            }
            else
            {
                return true;
            }
        }

        /// <summary>
        /// Executes the specified command with the supplied arguments 
        /// and waits until the executable is finished.
        /// </summary>
        /// <param name="cmd">The executable to run.</param>
        /// <param name="args">The arguments to pass to the executable.</param>
        /// <returns>The Exit Code of the executable.</returns>
        private static int ShellAndWait(string cmd, string args)
        {
            System.Diagnostics.Process process = new System.Diagnostics.Process();

            process.StartInfo.FileName = cmd;
            process.StartInfo.Arguments = args;
            // The window is hidden, so if the archiver stops at a prompt, WaitForExit blocks
            // forever. Nothing sets a timeout.
            process.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;

            process.Start();
            // The Process object is never disposed, and its handle is released only when it is
            // finalized.
            process.WaitForExit();

            return process.ExitCode;
        }
    }
}

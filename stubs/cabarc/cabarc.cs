// Stand-in for cabarc.exe, the cabinet tool that 002's backup and restore run:
//   cabarc [-r] [-p] [-P prefix] [-o] N archive filespec...   makes the archive (a zip file here) of the files that
//                                                              match each spec (-r: in sub-folders too), named by
//                                                              their path below the spec's folder
//   cabarc [-r] [-p] [-o] X archive destfolder                 extracts every file below the folder (-o: overwrite)
// Paths may be written with backslashes. Exit code 0 on success, 1 on any error (message on stderr).
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;

static class CabArc
{
    static int Main(string[] args)
    {
        try
        {
            bool recurse = false, overwrite = false;
            int i = 0;
            for (; i < args.Length && args[i].StartsWith("-"); i++)
            {
                if (args[i] == "-r") recurse = true;
                else if (args[i] == "-o") overwrite = true;
                else if (args[i] == "-P") i++;
            }
            string command = args[i];
            string archive = Native(args[i + 1]);
            string[] rest = args.Skip(i + 2).Select(Native).ToArray();
            if (command == "N")
            {
                using (ZipArchive zip = ZipFile.Open(archive, ZipArchiveMode.Create))
                {
                    foreach (string spec in rest)
                    {
                        string dir = Path.GetDirectoryName(spec);
                        foreach (string file in Directory.GetFiles(dir, Path.GetFileName(spec), recurse ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
                            zip.CreateEntryFromFile(file, file.Substring(dir.Length).TrimStart('/').Replace('\\', '/'));
                    }
                }
            }
            else if (command == "X")
            {
                string dest = rest.Length > 0 ? rest[0] : Directory.GetCurrentDirectory();
                using (ZipArchive zip = ZipFile.OpenRead(archive))
                {
                    foreach (ZipArchiveEntry e in zip.Entries)
                    {
                        string target = Path.Combine(dest, e.FullName);
                        Directory.CreateDirectory(Path.GetDirectoryName(target));
                        e.ExtractToFile(target, overwrite);
                    }
                }
            }
            else throw new ArgumentException("Unknown command " + command);
            return 0;
        }
        catch (Exception ex)
        {
            Console.Error.WriteLine(ex.Message);
            return 1;
        }
    }

    private static string Native(string path)
    {
        return Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;
    }
}

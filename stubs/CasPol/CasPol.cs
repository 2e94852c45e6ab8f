// Stand-in for CasPol.exe, the .NET Framework's code access security policy tool that 015 runs.
// Each call appends its arguments (tab-separated) to the file named by STUB_LOG, else CasPol.log beside
// this program; "-ld" lists the code groups that earlier "-addgroup ... -n <name>" calls in that file added.
using System;
using System.IO;

static class CasPol
{
    static void Main(string[] args)
    {
        string log = Environment.GetEnvironmentVariable("STUB_LOG") ?? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CasPol.log");
        if (args.Length == 1 && args[0] == "-ld" && File.Exists(log))
        {
            foreach (string line in File.ReadAllLines(log))
            {
                string[] call = line.Split('\t');
                int name = Array.IndexOf(call, "-n") + 1;
                if (call[0] == "CasPol.exe" && Array.IndexOf(call, "-addgroup") > 0 && name > 0 && name < call.Length)
                    Console.WriteLine(call[name] + ": @@No Description@@");
            }
        }
        File.AppendAllText(log, "CasPol.exe\t" + string.Join("\t", args) + Environment.NewLine);
    }
}

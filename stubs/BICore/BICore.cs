// Stand-in for BICore.exe, the product's engine (a host program) that 019's Launcher starts with a module
// code and switches. It runs no module: each call appends its arguments (tab-separated) to the file named
// by STUB_LOG, else BICore.log beside this program, and ends.
using System;
using System.IO;

static class BICore
{
    static void Main(string[] args)
    {
        string log = Environment.GetEnvironmentVariable("STUB_LOG") ?? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BICore.log");
        File.AppendAllText(log, "BICore.exe\t" + string.Join("\t", args) + Environment.NewLine);
    }
}

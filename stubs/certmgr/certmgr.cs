// Stand-in for certmgr.exe, the certificate manager tool that 015 runs to add its certificates to the machine stores.
// Each call appends its arguments (tab-separated) to the file named by STUB_LOG, else certmgr.log beside this program.
using System;
using System.IO;

static class CertMgr
{
    static void Main(string[] args)
    {
        string log = Environment.GetEnvironmentVariable("STUB_LOG") ?? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "certmgr.log");
        File.AppendAllText(log, "certmgr.exe\t" + string.Join("\t", args) + Environment.NewLine);
    }
}

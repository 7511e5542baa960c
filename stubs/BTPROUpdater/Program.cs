// Stand-in for the calling updater (BTPROUpdater.exe, BTGOUpdater.exe, BTMiniUpdater.exe and
// DualMikeUpdater.exe are copies of it): it appends its own file name and its arguments as one
// line to the file "launched" in the folder that CSR_DEVICES names, and ends.
using System;
using System.IO;
using System.Reflection;

static class Program
{
    static void Main(string[] args)
    {
        string name = Path.GetFileName(Assembly.GetEntryAssembly().Location);
        string root = Environment.GetEnvironmentVariable("CSR_DEVICES") ?? ".";
        File.AppendAllText(Path.Combine(root, "launched"), (name + " " + string.Join(" ", args)).Trim() + "\n");
    }
}

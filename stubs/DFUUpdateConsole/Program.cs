// Stand-in for the CSR flashing tool DFUUpdateConsole.exe: "--dwFile F --logFile L [--btgo]".
// It writes its progress to L as the tool does and stores image F in the first module found in
// the folder that CSR_DEVICES names (the file "firmware" in the module folder). Exit code 0 when
// flashed, 1 when no module is found.
using System;
using System.IO;
using System.Linq;
using System.Threading;

static class Program
{
    static int Main(string[] args)
    {
        string image = args[Array.IndexOf(args, "--dwFile") + 1];
        string log = args[Array.IndexOf(args, "--logFile") + 1];
        string root = Environment.GetEnvironmentVariable("CSR_DEVICES");
        string module = root == null || !Directory.Exists(root) ? null
            : Directory.GetDirectories(root).Where(d => File.Exists(Path.Combine(d, "chip"))).OrderBy(d => d).FirstOrDefault();

        File.WriteAllText(log, "DFUUpdateConsole Ver 1.00\nWait for device... ");
        if (module == null)
        {
            File.AppendAllText(log, "NOT Found\n");
            return 1;
        }
        File.AppendAllText(log, "Found\nDownload");
        for (int percent = 0; percent <= 100; percent += 10)
        {
            File.AppendAllText(log, "\r" + percent);
            Thread.Sleep(50);
        }
        File.Copy(image, Path.Combine(module, "firmware"), true);
        File.AppendAllText(log, "\r\nFinished\n");
        return 0;
    }
}

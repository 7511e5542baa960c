/*
 * Runs the built RomKeys.exe under Mono against a fake module folder and checks the result file it
 * leaves. The constructor seeds module csr0 with a chip name and a pskeys text file holding keys
 * 264, 665 and 666 in hex. Run points the program at that folder through environment variables,
 * waits for it to exit, and reads RomKeysResult.txt back. Write tests run a write command, then a
 * read command, to see the stored words.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace RomKeys.Tests
{
    /// <summary>
    /// Runs of the built RomKeys.exe under Mono on a stand-in CSR8635 module.
    /// </summary>
    public class RomKeysTests
    {
        /// <summary>
        /// xUnit builds a new instance per test, so each test starts from its own freshly seeded
        /// folder with no result file.
        /// </summary>
        private readonly string devices = Path.Combine(Path.GetTempPath(), "romkeys-" + Path.GetRandomFileName());
        private string DataDir => Path.Combine(devices, "data", "Fabrikam", "BTPROUpdater");

        public RomKeysTests()
        {
            Directory.CreateDirectory(Path.Combine(devices, "csr0"));
            File.WriteAllText(Path.Combine(devices, "csr0", "chip"), "CSR8635");
            File.WriteAllText(Path.Combine(devices, "csr0", "pskeys"),
                "&0108 = 3156 302E 0031\n&0299 = 9330 2C40 09E7 0917 3E40 1619 0001 0002\n&029A = 1000 100F\n");
        }

        private string Run(string command)
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "out", "RomKeys.exe"))) dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(dir, "out", "RomKeys.exe") + "\" " + command) { UseShellExecute = false };
            info.EnvironmentVariables["CSR_DEVICES"] = devices;
            // On Mono, LocalApplicationData follows XDG_DATA_HOME, so the program's data folder
            // lands at DataDir.
            info.EnvironmentVariables["XDG_DATA_HOME"] = Path.Combine(devices, "data");
            // Lets the program's backslash-joined paths resolve on Linux.
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process p = Process.Start(info))
            {
                Assert.True(p.WaitForExit(60000));
                Assert.Equal(0, p.ExitCode);
            }
            string result = Path.Combine(DataDir, "RomKeysResult.txt");
            // Null means the program wrote no result, as when no command matched.
            return File.Exists(result) ? File.ReadAllText(result) : null;
        }

        [Fact]
        public void ReadA2dpGivesTheWholeKey()
        {
            Assert.Equal("9330 2C40 09E7 0917 3E40 1619 0001 0002\r\n", Run("READ_A2DP"));
        }

        [Fact]
        public void ReadRidaBkgGivesTheWholeKey()
        {
            Assert.Equal("1000 100F\r\n", Run("read_ridabkg"));
        }

        [Fact]
        public void A2dpOnAndOffWriteKey665()
        {
            Assert.Equal("", Run("A2DP_ON"));
            // 37680 to 5657 in hex are these six words, and the key now holds just them instead of
            // the seeded eight.
            Assert.Equal("9330 2C40 09E7 0917 3E40 1619\r\n", Run("READ_A2DP"));
            Run("A2DP_OFF");
            // The off table differs only in the sixth word, 5881 = 0x16F9.
            Assert.Equal("9330 2C40 09E7 0917 3E40 16F9\r\n", Run("READ_A2DP"));
            // A module whose key store is full refuses the write.
            File.WriteAllLines(Path.Combine(devices, "csr0", "pskeys"), Enumerable.Range(0x1000, 1024).Select(id => "&" + id.ToString("X4") + " = 0000"));
            Assert.Equal("Error", Run("A2DP_ON"));
        }

        [Fact]
        public void RidaBkgTimesWriteKey666()
        {
            Run("RIDABKG_30");
            // The second word, 3083 = 0x0C0B, is where the 30 table differs from the others.
            Assert.StartsWith("1000 0C0B 1000 100F", Run("READ_RIDABKG"));
            Run("RIDABKG_60");
            Assert.StartsWith("1000 0908 1000 100F", Run("READ_RIDABKG"));
            Run("RIDABKG_NONE");
            Assert.EndsWith("FE00 100F FE00 100F\r\n", Run("READ_RIDABKG"));
        }

        [Fact]
        public void RomVersionIsKey264AsText()
        {
            // Each word gives its low byte, then its high byte, as characters: 3156 gives "V1",
            // 302E gives ".0", and 0031 gives "1" and a NUL.
            Assert.Equal("V1.01\0", Run("READ_ROMVERSION"));
        }

        [Fact]
        public void UnknownOrMissingCommandOnlyLogsZero()
        {
            Assert.Null(Run("READ_EVERYTHING"));
            // Command 0 skips the device wait, so the log holds only the version line and the 0.
            Assert.Equal("RomKeys version 3.01\r\n0\r\n", File.ReadAllText(Path.Combine(DataDir, "RomKeysLastCommand.txt")));
            Assert.Null(Run(""));
            Assert.Contains("&0299 = 9330 2C40 09E7 0917 3E40 1619 0001 0002", File.ReadAllText(Path.Combine(devices, "csr0", "pskeys")));
        }
    }
}

/*
 * A command-line tool that reads or writes one key on a device through the shared CsrFunctions
 * instance, chosen by a keyword argument. It maps the arguments to a command number and logs that
 * number to RomKeysLastCommand.txt in a per-user folder. It then waits for the device before
 * running the command and disconnects afterwards. Each result goes to RomKeysResult.txt: hex words
 * or decoded text for reads, an empty file for a successful write, or "Error".
 */
using Microsoft.VisualBasic;
using System;
using System.IO;
using updaterPro;
namespace RomKeys
{
    internal static class Module1
    {
        /// <summary>
        /// Every read, write, wait and disconnect goes through this one instance, so the device
        /// wait must succeed before any key call uses it.
        /// </summary>
        private static CsrFunctions csr = new CsrFunctions();
        [STAThread]
        public static void Main(string[] args)
        {
            // Variables
            ushort a2dpKeyLength = 0;
            // The key lengths are passed by ref to testEngineReadKey, and the read cases use
            // whatever count the call leaves in them as their loop bound.
            ushort ridaBkgKeyLength = 0;
            ushort romVersionKeyLength = 0;
            int command = 0;

            // Process command line arguments
            foreach (string arg in args)
            {
                // Keywords match without regard to case. Unknown arguments are ignored, and since
                // the loop never stops early, the last matching keyword decides the command.
                string text = arg.ToUpperInvariant();
                
                if (text == "READ_A2DP")
                {
                    command = 1;
                }
                else if (text == "READ_RIDABKG")
                {
                    command = 2;
                }
                else if (text == "A2DP_ON")
                {
                    command = 3;
                }
                else if (text == "A2DP_OFF")
                {
                    command = 4;
                }
                else if (text == "RIDABKG_30")
                {
                    command = 5;
                }
                else if (text == "RIDABKG_60")
                {
                    command = 6;
                }
                else if (text == "RIDABKG_NONE")
                {
                    command = 7;
                }
                else if (text == "READ_ROMVERSION")
                {
                    command = 8;
                }
            }

            // Create paths for files
            string p = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\Fabrikam\\BTPROUpdater";
            
            // Create directory if needed
            if (File.Exists(p + "\\RomKeysResult.txt") == false && Directory.Exists(p) == false)
            {
                // The folder is created only when both the result file and the folder are missing.
                // If the result file exists, its folder already exists.
                Directory.CreateDirectory(p);
            }
            
            // WriteAllText replaces the log from any earlier run, so the log only ever holds the
            // current run's lines.
            File.WriteAllText(p + "\\RomKeysLastCommand.txt", "RomKeys version 3.01\r\n");
            // The number logged here is the command code, from 1 to 8, or 0 when no keyword
            // matched.
            File.AppendAllText(p + "\\RomKeysLastCommand.txt", command.ToString() + "\r\n");

            // When no argument matched, command stays 0 and neither the device wait nor a result
            // write happens. The result file is then left as the previous run left it. A failed
            // wait writes "Error" to it.
            if (command != 0 && csr.waitForRomDevice())
            {
                // This line is appended only after the device wait succeeds, so its absence in the
                // log marks a failed wait or no command.
                File.AppendAllText(p + "\\RomKeysLastCommand.txt", "rom found\r\n");
                switch (command)
                {
                    case 1:
                    {
                        // The one-element array is passed by ref. The loop below reads whatever
                        // array the call leaves in the variable, indexed up to a2dpKeyLength.
                        ushort[] a2dpValues = new ushort[1];
                        string a2dpResult = "";
                        if (csr.testEngineReadKey(CsrFunctions.USR15, ref a2dpValues, ref a2dpKeyLength))
                        {
                            if (a2dpKeyLength != 0)
                            {
                                for (int i = 0; i < a2dpKeyLength; i++)
                                {
                                    // Each word becomes four uppercase hex digits and a space. For
                                    // example, 2535 gives "09E7 ".
                                    a2dpResult = a2dpResult + a2dpValues[i].ToString("X4") + " ";
                                }
                                // This drops the trailing space and ends the line with CRLF. When
                                // the key length is 0, this step is skipped and the result file is
                                // written empty.
                                a2dpResult = a2dpResult.Remove(a2dpResult.Length - 1, 1) + "\r\n";
                            }
                        }
                        else
                        {
                            // A failed read writes "Error" instead of an empty string, so an empty
                            // result file still means the read itself succeeded.
                            a2dpResult = "Error";
                        }
                        File.WriteAllText(p + "\\RomKeysResult.txt", a2dpResult);
                        break;
                    }
                    case 2:
                    {
                        // This has the same flow as case 1, but reads key USR16 and uses its own
                        // length variable.
                        ushort[] ridaBkgValues = new ushort[1];
                        string ridaBkgResult = "";
                        if (csr.testEngineReadKey(CsrFunctions.USR16, ref ridaBkgValues, ref ridaBkgKeyLength))
                        {
                            if (ridaBkgKeyLength != 0)
                            {
                                for (int i = 0; i < ridaBkgKeyLength; i++)
                                {
                                    ridaBkgResult = ridaBkgResult + ridaBkgValues[i].ToString("X4") + " ";
                                }
                                ridaBkgResult = ridaBkgResult.Remove(ridaBkgResult.Length - 1, 1) + "\r\n";
                            }
                        }
                        else
                        {
                            ridaBkgResult = "Error";
                        }
                        File.WriteAllText(p + "\\RomKeysResult.txt", ridaBkgResult);
                        break;
                    }
                    case 3:
                    {
                        ushort[] a2dpOn = new ushort[] { 37680, 11328, 2535, 2327, 15936, 5657 };
                        // The result file is cleared after a write, and says "Error" when the write
                        // failed.
                        File.WriteAllText(p + "\\RomKeysResult.txt", csr.testEngineWriteKey(CsrFunctions.USR15, a2dpOn) ? "" : "Error");
                        break;
                    }
                    case 4:
                    {
                        // This array differs from a2dpOn only in its last element.
                        ushort[] a2dpOff = new ushort[] { 37680, 11328, 2535, 2327, 15936, 5881 };
                        File.WriteAllText(p + "\\RomKeysResult.txt", csr.testEngineWriteKey(CsrFunctions.USR15, a2dpOff) ? "" : "Error");
                        break;
                    }
                    case 5:
                    {
                        // The three USR16 arrays in cases 5 to 7 differ only in their second and
                        // thirtieth elements, which are 3083 here, 2312 in case 6 and 4111 in case
                        // 7.
                        ushort[] ridaBkg30 = new ushort[] { 4096, 3083, 4096, 4111, 12548, 770, 16900, 1027, 21252, 1284, 25604, 1541, 29956, 1798, 34308, 2055, 38660, 2312, 43012, 2569, 47364, 2826, 51716, 3083, 56068, 3340, 60420, 3597, 65024, 3083, 65024, 4111 };
                        File.WriteAllText(p + "\\RomKeysResult.txt", csr.testEngineWriteKey(CsrFunctions.USR16, ridaBkg30) ? "" : "Error");
                        break;
                    }
                    case 6:
                    {
                        ushort[] ridaBkg60 = new ushort[] { 4096, 2312, 4096, 4111, 12548, 770, 16900, 1027, 21252, 1284, 25604, 1541, 29956, 1798, 34308, 2055, 38660, 2312, 43012, 2569, 47364, 2826, 51716, 3083, 56068, 3340, 60420, 3597, 65024, 2312, 65024, 4111 };
                        File.WriteAllText(p + "\\RomKeysResult.txt", csr.testEngineWriteKey(CsrFunctions.USR16, ridaBkg60) ? "" : "Error");
                        break;
                    }
                    case 7:
                    {
                        ushort[] ridaBkgNone = new ushort[] { 4096, 4111, 4096, 4111, 12548, 770, 16900, 1027, 21252, 1284, 25604, 1541, 29956, 1798, 34308, 2055, 38660, 2312, 43012, 2569, 47364, 2826, 51716, 3083, 56068, 3340, 60420, 3597, 65024, 4111, 65024, 4111 };
                        File.WriteAllText(p + "\\RomKeysResult.txt", csr.testEngineWriteKey(CsrFunctions.USR16, ridaBkgNone) ? "" : "Error");
                        break;
                    }
                    case 8:
                    {
                        // Each 16-bit word of FRIENDLY_NAME holds two characters, and the loop
                        // below turns them back into text.
                        ushort[] romValues = new ushort[1];
                        string hexText = "";
                        string romVersion = "";
                        if (csr.testEngineReadKey(CsrFunctions.FRIENDLY_NAME, ref romValues, ref romVersionKeyLength))
                        {
                            if (romVersionKeyLength != 0)
                            {
                                for (int i = 0; i < romVersionKeyLength; i++)
                                {
                                    hexText = hexText + romValues[i].ToString("X4") + " ";
                                }
                                hexText = hexText.Remove(hexText.Length - 1, 1) + "\r\n";
                                // Splitting on spaces leaves the CRLF attached to the last word.
                                // Substring reads only the first four characters of each word, so
                                // the CRLF does no harm.
                                string[] words = hexText.Split(new char[] { ' ' });
                                foreach (string word in words)
                                {
                                    // Low byte first, then high byte. For example, the word "4142"
                                    // gives Chr(0x42) then Chr(0x41), which is "BA".
                                    romVersion = romVersion
                                        + Strings.Chr(Convert.ToInt16(word.Substring(2, 2), 16))
                                        + Strings.Chr(Convert.ToInt16(word.Substring(0, 2), 16));
                                }
                            }
                            else
                            {
                                // Unlike cases 1 and 2, a zero-length key counts as an error here.
                                romVersion = "Error";
                            }
                        }
                        else
                        {
                            romVersion = "Error";
                        }
                        File.WriteAllText(p + "\\RomKeysResult.txt", romVersion);
                        break;
                    }
                }
                // Disconnect runs after every command once the wait has succeeded, including after
                // failed reads or writes.
                csr.testEngineDisconnect();
            }
            else if (command != 0)
            {
                // Reached only when a command was given but waitForRomDevice returned false. No
                // disconnect is attempted.
                File.WriteAllText(p + "\\RomKeysResult.txt", "Error");
            }
            // The exit code is 0 on every path, so callers must check RomKeysResult.txt to learn
            // the outcome.
            Environment.Exit(0);
        }
    }
}

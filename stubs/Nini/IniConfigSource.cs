// Stand-in for the Nini INI library, which is not to be had here: only what MyNini and Form1 call.
// It reads and writes plain INI text: "[Section]" lines and "key = value" lines below them.
using System.Collections.Generic;
using System.IO;

namespace Nini.Config
{
    public class IniConfig
    {
        internal readonly string Name;
        internal readonly List<KeyValuePair<string, string>> Keys = new List<KeyValuePair<string, string>>();

        internal IniConfig(string name)
        {
            Name = name;
        }

        public string GetString(string key, string defaultValue)
        {
            foreach (var pair in Keys)
                if (pair.Key == key) return pair.Value;
            return defaultValue;
        }

        public void Set(string key, object value)
        {
            int i = Keys.FindIndex(pair => pair.Key == key);
            var entry = new KeyValuePair<string, string>(key, value.ToString());
            if (i < 0) Keys.Add(entry); else Keys[i] = entry;
        }
    }

    public class IniConfigSource
    {
        private readonly List<IniConfig> configs = new List<IniConfig>();
        private string savePath;

        public void Load(string filePath)
        {
            savePath = filePath;
            configs.Clear();
            IniConfig current = null;
            foreach (string raw in File.ReadAllLines(filePath))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                    current = AddConfig(line.Substring(1, line.Length - 2).Trim());
                else if (current != null && line.Contains("=") && !line.StartsWith(";"))
                    current.Set(line.Substring(0, line.IndexOf('=')).Trim(), line.Substring(line.IndexOf('=') + 1).Trim());
            }
        }

        public void Save()
        {
            var lines = new List<string>();
            foreach (IniConfig config in configs)
            {
                lines.Add("[" + config.Name + "]");
                foreach (var pair in config.Keys) lines.Add(pair.Key + " = " + pair.Value);
                lines.Add("");
            }
            File.WriteAllLines(savePath, lines);
        }

        public IniConfig AddConfig(string name)
        {
            var config = new IniConfig(name);
            configs.Add(config);
            return config;
        }

        /// <summary>The section of that name, or null when there is none.</summary>
        public IniConfig Configs(string name)
        {
            return configs.Find(config => config.Name == name);
        }
    }
}

using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Obsaza.Utility
{
    /// <summary>
    /// An INI file, read and written as the Windows profile functions do: sections and keys match
    /// whatever their case (a key keeps the spelling it was first written with), a missing file,
    /// section or key reads as "", and a file keeps the
    /// encoding its byte order mark gives (the mirror files are UTF-16). One lock serves every
    /// file, so the engine's threads never interleave a read and a write.
    /// </summary>
    public class IniFile
    {
        private static readonly object locker = new object();
        private readonly string path;

        public IniFile(string INIPath)
        {
            path = INIPath;
        }

        public string IniReadValue(string Section, string Key)
        {
            lock (locker)
            {
                Encoding encoding;
                List<string> lines = Read(out encoding);
                int i = FindKey(lines, Section, Key);
                return i < 0 ? "" : lines[i].Substring(lines[i].IndexOf('=') + 1).Trim();
            }
        }

        public void IniWriteValue(string Section, string Key, string Value)
        {
            lock (locker)
            {
                Encoding encoding;
                List<string> lines = Read(out encoding);
                int i = FindKey(lines, Section, Key);
                if (i >= 0) lines[i] = lines[i].Substring(0, lines[i].IndexOf('=') + 1) + Value;
                else
                {
                    int start, end;
                    if (!FindSection(lines, Section, out start, out end))
                    {
                        lines.Add("[" + Section + "]");
                        end = lines.Count;
                    }
                    lines.Insert(end, Key + "=" + Value);
                }
                File.WriteAllLines(path, lines, encoding);
            }
        }

        public List<string> IniGetKeys(string Section)
        {
            lock (locker)
            {
                Encoding encoding;
                List<string> lines = Read(out encoding);
                List<string> keys = new List<string>();
                int start, end;
                if (FindSection(lines, Section, out start, out end))
                    for (int i = start + 1; i < end; i++)
                        if (lines[i].IndexOf('=') > 0) keys.Add(lines[i].Substring(0, lines[i].IndexOf('=')).Trim());
                return keys;
            }
        }

        private List<string> Read(out Encoding encoding)
        {
            encoding = new UTF8Encoding(false);
            List<string> lines = new List<string>();
            if (!File.Exists(path)) return lines;
            using (StreamReader reader = new StreamReader(path, encoding, true))
            {
                string line;
                while ((line = reader.ReadLine()) != null) lines.Add(line);
                encoding = reader.CurrentEncoding;
            }
            return lines;
        }

        // The section's header line and the line after its last one.
        private static bool FindSection(List<string> lines, string section, out int start, out int end)
        {
            start = lines.FindIndex(l => l.Trim().Equals("[" + section + "]", StringComparison.OrdinalIgnoreCase));
            end = start < 0 ? -1 : lines.FindIndex(start + 1, l => l.TrimStart().StartsWith("["));
            if (end < 0) end = lines.Count;
            return start >= 0;
        }

        private static int FindKey(List<string> lines, string section, string key)
        {
            int start, end;
            if (!FindSection(lines, section, out start, out end)) return -1;
            for (int i = start + 1; i < end; i++)
            {
                int eq = lines[i].IndexOf('=');
                if (eq > 0 && lines[i].Substring(0, eq).Trim().Equals(key, StringComparison.OrdinalIgnoreCase)) return i;
            }
            return -1;
        }
    }
}

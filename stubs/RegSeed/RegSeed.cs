// Registry seed applier: stand-in for "regedit /s file.reg" on Linux. It writes the values of a plain .reg text
// file into Mono's file-backed registry (HKLM/HKU/HKCR under MONO_REGISTRY_PATH; HKCU under ~/.mono/registry).
// Usage: `source stubs/env.sh <Program>…` compiles it (mcs) and applies stubs/seeds/<Program>.reg; by hand:
// `mono run/tools/regseed.exe file.reg…`; a test may compile this file in and call RegSeed.Apply(path).
// Understood: [KEY] and [-KEY]; "name"= or @= with "text", dword:, hex:, hex(2): hex(7): hex(b):, or - (delete);
// ';' comments, '\' line continuation. %VAR% in a "text" value is expanded from the environment (so a seed can
// name folders of the run), which regedit would not do.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Win32;

public static class RegSeed
{
    public static void Main(string[] args)
    {
        foreach (string file in args) Apply(file);
    }

    public static void Apply(string file)
    {
        RegistryKey key = null;
        var lines = new List<string>();
        foreach (string raw in File.ReadAllLines(file))
        {
            if (lines.Count > 0 && lines[lines.Count - 1].EndsWith("\\") && Regex.IsMatch(lines[lines.Count - 1], @"=hex"))
                lines[lines.Count - 1] = lines[lines.Count - 1].TrimEnd('\\') + raw.Trim();
            else lines.Add(raw.Trim());
        }
        foreach (string line in lines)
        {
            if (line.Length == 0 || line.StartsWith(";") || line.StartsWith("Windows Registry") || line == "REGEDIT4") continue;
            if (line.StartsWith("[-"))
            {
                key?.Close(); key = null;
                SplitRoot(line.Substring(2, line.Length - 3), out RegistryKey root, out string path);
                root.DeleteSubKeyTree(path, false);
            }
            else if (line.StartsWith("["))
            {
                key?.Close();
                SplitRoot(line.Substring(1, line.Length - 2), out RegistryKey root, out string path);
                key = root.CreateSubKey(path);
            }
            else
            {
                var m = Regex.Match(line, @"^(@|""(?<name>(?:\\.|[^""\\])*)"")=(?<data>.*)$");
                if (!m.Success || key == null) throw new FormatException(file + ": " + line);
                string name = m.Groups["name"].Success ? Unescape(m.Groups["name"].Value) : "";
                string data = m.Groups["data"].Value;
                if (data == "-") key.DeleteValue(name, false);
                else if (data.StartsWith("\"")) key.SetValue(name, Environment.ExpandEnvironmentVariables(Unescape(data.Substring(1, data.Length - 2))));
                else if (data.StartsWith("dword:")) key.SetValue(name, unchecked((int)uint.Parse(data.Substring(6), NumberStyles.HexNumber)), RegistryValueKind.DWord);
                else
                {
                    var h = Regex.Match(data, @"^hex(\((?<t>[0-9a-f]+)\))?:(?<b>.*)$", RegexOptions.IgnoreCase);
                    if (!h.Success) throw new FormatException(file + ": " + line);
                    byte[] bytes = h.Groups["b"].Value.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
                        .Select(b => byte.Parse(b.Trim(), NumberStyles.HexNumber)).ToArray();
                    switch (h.Groups["t"].Value.ToLowerInvariant())
                    {
                        case "2": key.SetValue(name, Encoding.Unicode.GetString(bytes).TrimEnd('\0'), RegistryValueKind.ExpandString); break;
                        case "7": key.SetValue(name, Encoding.Unicode.GetString(bytes).TrimEnd('\0').Split('\0'), RegistryValueKind.MultiString); break;
                        case "b": key.SetValue(name, BitConverter.ToInt64(bytes, 0), RegistryValueKind.QWord); break;
                        default: key.SetValue(name, bytes, RegistryValueKind.Binary); break;
                    }
                }
            }
        }
        key?.Close();
    }

    static string Unescape(string s) => Regex.Replace(s, @"\\(.)", "$1");

    static void SplitRoot(string full, out RegistryKey root, out string path)
    {
        int i = full.IndexOf('\\');
        string name = (i < 0 ? full : full.Substring(0, i)).ToUpperInvariant();
        path = i < 0 ? "" : full.Substring(i + 1);
        switch (name)
        {
            case "HKEY_LOCAL_MACHINE": case "HKLM": root = Registry.LocalMachine; break;
            case "HKEY_CURRENT_USER": case "HKCU": root = Registry.CurrentUser; break;
            case "HKEY_USERS": case "HKU": root = Registry.Users; break;
            case "HKEY_CLASSES_ROOT": case "HKCR": root = Registry.ClassesRoot; break;
            case "HKEY_CURRENT_CONFIG": root = Registry.CurrentConfig; break;
            default: throw new FormatException("Unknown registry root: " + name);
        }
    }
}

// Stands in for Windows' Kernel32 profile functions (GetPrivateProfileString, WritePrivateProfileString),
// which Mono on Linux lacks, and for the Windows file system's way with paths: backslashes, and names
// matched without regard to case. Relative paths resolve against the working folder (the game's folder).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

public static class Kernel32
{
    // ".\Scripts\x.ini" becomes "./scripts/x.ini" when a folder "scripts" exists.
    public static string MapPath(string path)
    {
        string[] parts = path.Replace('\\', '/').Split('/');
        string result = parts[0];
        for (int i = 1; i < parts.Length; i++)
        {
            string dir = result == "" ? "/" : result;
            string match = Directory.Exists(dir)
                ? Directory.EnumerateFileSystemEntries(dir).Select(Path.GetFileName)
                    .FirstOrDefault(n => string.Equals(n, parts[i], StringComparison.OrdinalIgnoreCase))
                : null;
            result += "/" + (match ?? parts[i]);
        }
        return result;
    }

    /// <summary>
    /// Unlike Windows, a null section or key name gives the default here instead of listing all
    /// section or key names, and quotation marks around a value are kept rather than discarded.
    /// </summary>
    public static int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName)
    {
        string value = lpDefault ?? "";
        string path = MapPath(lpFileName);
        if (File.Exists(path))
        {
            List<string> lines = File.ReadAllLines(path).ToList();
            int line = FindKey(lines, FindSection(lines, lpAppName), lpKeyName);
            if (line >= 0) value = lines[line].Substring(lines[line].IndexOf('=') + 1).Trim();
        }
        if (value.Length > nSize - 1) value = value.Substring(0, Math.Max(nSize - 1, 0));
        lpReturnedString.Clear().Append(value);
        return value.Length;
    }

    /// <summary>
    /// A null value writes "key=" here, where Windows deletes the key, and a null key name does not
    /// delete the section.
    /// </summary>
    public static int WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFileName)
    {
        string path = MapPath(lpFileName);
        List<string> lines = File.Exists(path) ? File.ReadAllLines(path).ToList() : new List<string>();
        int section = FindSection(lines, lpAppName);
        if (section < 0)
        {
            lines.Add("[" + lpAppName + "]");
            section = lines.Count - 1;
        }
        int line = FindKey(lines, section, lpKeyName);
        if (line >= 0) lines[line] = lpKeyName + "=" + lpString;
        else
        {
            int end = section + 1;
            while (end < lines.Count && !lines[end].TrimStart().StartsWith("[")) end++;
            while (end > section + 1 && lines[end - 1].Trim() == "") end--;
            lines.Insert(end, lpKeyName + "=" + lpString);
        }
        File.WriteAllLines(path, lines);
        return 1;
    }

    static int FindSection(List<string> lines, string section) =>
        lines.FindIndex(l => l.Trim().StartsWith("[") && l.Trim().TrimStart('[').TrimEnd(']').Trim().Equals(section, StringComparison.OrdinalIgnoreCase));

    static int FindKey(List<string> lines, int section, string key)
    {
        if (section < 0) return -1;
        for (int i = section + 1; i < lines.Count && !lines[i].TrimStart().StartsWith("["); i++)
        {
            int eq = lines[i].IndexOf('=');
            if (eq > 0 && lines[i].Substring(0, eq).Trim().Equals(key, StringComparison.OrdinalIgnoreCase)) return i;
        }
        return -1;
    }
}

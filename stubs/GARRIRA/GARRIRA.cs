// Stand-in for GARRIRA.exe, the assistant's main program that the installer (002) puts shortcuts to and starts with
// /Reboot when the install asks for a restart (3010). It records each start, with its arguments, as a line in
// %TEMP%\GARRIRA.txt and exits.
using System;
using System.IO;

static class Garrira
{
    static void Main(string[] args)
    {
        File.AppendAllText(Path.Combine(Path.GetTempPath(), "GARRIRA.txt"), "GARRIRA.exe " + string.Join(" ", args) + Environment.NewLine);
    }
}

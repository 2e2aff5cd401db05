// Stand-in for the updater's helper programs (010 DrariRix): HPSFdetect.exe, HPSFfix.exe and a patch's setup.exe or
// SoftPaq. Under whatever name it is copied, it appends "<name> <args>" to started.txt in its own folder and exits
// with the number in exitcode.txt beside it (0 without it). The detector's result (HPSFdetect.xml) is put in place
// by the run. Build and sign: mcs -out:HPSFdetect.exe PatchExe.cs; signcode -spc … -v … HPSFdetect.exe
using System;
using System.IO;

static class PatchExe
{
    static int Main(string[] args)
    {
        string exe = typeof(PatchExe).Assembly.Location, dir = Path.GetDirectoryName(exe);
        File.AppendAllText(Path.Combine(dir, "started.txt"), Path.GetFileName(exe) + " " + string.Join(" ", args) + "\n");
        string code = Path.Combine(dir, "exitcode.txt");
        return File.Exists(code) ? int.Parse(File.ReadAllText(code).Trim()) : 0;
    }
}

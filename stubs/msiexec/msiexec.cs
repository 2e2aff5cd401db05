// Stand-in for Windows Installer's msiexec.exe, for removals only: "/x <product code> …" deletes the product's
// programs-list registration (HKLM …\CurrentVersion\Uninstall\<code>, also under Wow6432Node) and exits 0, or 1605
// (unknown product) when it is not registered. Anything else exits 1603. Installed by stubs/env.sh as
// %windir%\system32\msiexec.exe, where the uninstaller (018) starts it.
using System;
using Microsoft.Win32;

static class MsiExec
{
    static int Main(string[] args)
    {
        int x = Array.FindIndex(args, a => a.Equals("/x", StringComparison.OrdinalIgnoreCase));
        if (x < 0 || x + 1 >= args.Length) return 1603;
        string code = args[x + 1].Trim('"');
        int result = 1605;
        foreach (string prefix in new[] { "", "Wow6432Node\\" })
        {
            string key = "Software\\" + prefix + "Microsoft\\Windows\\CurrentVersion\\Uninstall";
            using (RegistryKey uninstall = Registry.LocalMachine.OpenSubKey(key, true))
            {
                if (code.Length > 0 && uninstall != null && uninstall.OpenSubKey(code) != null)
                {
                    uninstall.DeleteSubKeyTree(code);
                    result = 0;
                }
            }
        }
        return result;
    }
}

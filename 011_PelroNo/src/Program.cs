/*
 * Runs or stops a set of helper programs chosen in configuration and the registry. Main loads the
 * shared configuration and picks the native or Wow6432Node registry path with setRegKeyLocation.
 * It then either kills BelmeNix.exe when given /cancel or runs the selected resources one after
 * another. A resource is selected when it is in the Tune-up resource list, has a Troubleshoot
 * entry, and its name appears in the comma-separated Optin registry value. setRegKeyLocation must
 * run before any registry read, because it fixes regKeyLocation.
 */
using System;
using System.IO;
using System.Diagnostics;
using Microsoft.Win32;
using IXVEVO.SupportFramework.Utilities.DORDALIORuntime;

namespace PelroNo
{
    static class Program
    {
        private static String regKeyLocation = @"SOFTWARE\Velvito-Calmelix\ZalneTo\GARRIRA\Tune-up";
        private static String currentTask = "currentTask";
        private static String order = "execOrder";
        private static String returnValues = "returnValues";
        /// <summary>
        /// Comma-separated resource names built up by updateExecOrder during loadRegistry.
        /// </summary>
        private static String execOrder = "";
        private static TuneUp tuneup = new TuneUp();
        private static int rc = 0;
        private static IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.Troubleshoot trouble = null;
        private static IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.Maintain maintain = null;

        /// <summary>
        /// Main entry point
        /// </summary>
        [STAThread]
        static void Main(String[] args)
        {
            // Any exception, including a missing Optin value, ends the program silently.
            try
            {
                Configuration.Load();
                trouble = Configuration.TroubleshootConfig;
                maintain = Configuration.MaintainConfig;

                setRegKeyLocation();

                // The switch is compared case-insensitively, so /CANCEL also works. Any other
                // first argument runs the resources.
                if (args.Length > 0 && args[0].ToLower().Equals("/cancel"))
                {
                    cancelProcess("BelmeNix.exe");
                }
                else
                {
                    runResources();
                }
            }
            catch { }
        }

        /// <summary>
        /// Writes "-999" under regKeyLocation for each selected resource and records their order,
        /// then stores that list as execOrder.
        /// </summary>
        private static void loadRegistry()
        {
            String[] tuneUpSettings = loadTuneUpSettings();

            Configuration.Maintain.Tuneup.Resources.Resource[] resources = maintain.TuneupSection.ResourcesSection.ResourceList;

            for (int i = 0; i < resources.Length; i++)
            {
                Configuration.Troubleshoot.Resource resource = trouble.GetResource(resources[i].Name);

                if (resource != null && contains(tuneUpSettings, resource.Name))
                {
                    tuneup.writeRegistryValueHKLM(regKeyLocation, resources[i].Name, "-999");
                    updateExecOrder(resources[i].Name);
                }
            }

            tuneup.writeRegistryValueHKLM(regKeyLocation, "execOrder", execOrder);
        }

        private static String[] loadTuneUpSettings()
        {
            // A missing key or value gives null here, which makes the Split below throw.
            String tuneUpSettings = tuneup.readRegistryValueHKLM(regKeyLocation, "Optin");

            return tuneUpSettings.Split(",".ToCharArray());
        }

        /// <summary>
        /// Both sides are trimmed and lowercased, so " Defrag " in the setting matches "defrag". A
        /// null search never matches.
        /// </summary>
        private static bool contains(String[] array, String search)
        {
            if (search == null)
                return false;

            for (int i = 0; i < array.Length; i++)
            {
                if (array[i].Trim().ToLower().Equals(search.Trim().ToLower()))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// For each selected resource, runs its executable with /cancel and waits for it, then
        /// force-kills processes named after the resource plus ".exe". The Optin setting is reread
        /// on every iteration.
        /// </summary>
        private static void cancelResources()
        {
            foreach (Configuration.Maintain.Tuneup.Resources.Resource resource in maintain.TuneupSection.ResourcesSection.ResourceList)
            {
                String name = resource.Name;

                String tPath, file;
                String[] tuneUpSettings = loadTuneUpSettings();

                Configuration.Troubleshoot.Resource r = trouble.GetResource(name);

                if (r != null && contains(tuneUpSettings, r.Name))
                {
                    if (r.Path != "")
                    {
                        tPath = IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.GetExecutablePath(r.Path);
                        // From here name is the executable name taken from Command, and it is also
                        // the name killed below.
                        name = IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.GetExecutableName(r.Command);

                        file = tPath + name;
                    }
                    else
                    {
                        file = TuneUp.getMainAppPath() + @"Resources\" + name + ".exe";
                    }

                    execProcess(file, "/cancel");
                    cancelProcess(name + ".exe");
                }
            }
        }

        /// <summary>
        /// Loads the configuration again into locals that shadow the static fields. It then
        /// launches each selected resource in list order and waits for each to exit before starting
        /// the next, so one that never exits blocks the rest.
        /// </summary>
        private static void runResources()
        {
            IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.Load();
            Configuration.Maintain maintain = IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.MaintainConfig;
            Configuration.Troubleshoot trouble = IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.TroubleshootConfig;

            Configuration.Maintain.Tuneup.Resources.Resource[] resources = maintain.TuneupSection.ResourcesSection.ResourceList;

            String tPath, file, args;
            file = "";
            args = "";
            String[] tuneUpSettings = loadTuneUpSettings();

            for (int i = 0; i < resources.Length; i++)
            {
                String name = resources[i].Name;
                Configuration.Troubleshoot.Resource resource = trouble.GetResource(name);

                if (resource != null && contains(tuneUpSettings, resource.Name))
                {
                    name = IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.GetExecutableName(resource.Command);
                    args = IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.GetExecutableArguments(resource.Command);

                    if (resource.Path != "")
                    {
                        tPath = IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.GetExecutablePath(resource.Path);

                        file = tPath + name;
                    }
                    else
                    {
                        // Without a configured path, the executable is looked for under Resources
                        // in the main application path, using the name from Command as is.
                        file = TuneUp.getMainAppPath() + @"Resources\" + name;
                    }

                    execProcess(file, args);
                }
            }
        }

        /// <summary>
        /// Returns the exit code, or -1 when the file does not exist or starting it throws. The
        /// call blocks until the process ends.
        /// </summary>
        private static int execProcess(String filePath, String args)
        {
            try
            {
                if (File.Exists(filePath))
                {
                    ProcessStartInfo info = new ProcessStartInfo();
                    info.FileName = filePath;
                    info.Arguments = args;

                    info.WindowStyle = ProcessWindowStyle.Hidden;

                    Process prs = new Process();
                    prs.StartInfo = info;
                    prs.Start();
                    prs.WaitForExit();

                    return prs.ExitCode;
                }

                return -1;
            }
            catch
            {
                return -1;
            }
        }

        /// <summary>
        /// Adds entries with a comma separator: "" then "A" then "B" gives "A,B".
        /// </summary>
        private static void updateExecOrder(String res)
        {
            if (execOrder == "")
            {
                execOrder = res;
            }
            else
            {
                execOrder += ("," + res);
            }
        }

        /// <summary>
        /// Resets to the native path first. It switches to the Wow6432Node path only when that
        /// vendor key exists and holds a Version value, the same test set64BitPath uses.
        /// </summary>
        private static void setRegKeyLocation()
        {
            regKeyLocation = @"SOFTWARE\Velvito-Calmelix\ZalneTo\GARRIRA\Tune-up";

            Microsoft.Win32.RegistryKey Hp_64 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Velvito-Calmelix\ZalneTo");

            if (Hp_64 != null)
            {
                if (Hp_64.GetValue("Version") != null)
                {
                    regKeyLocation = @"SOFTWARE\Wow6432Node\Velvito-Calmelix\ZalneTo\GARRIRA\Tune-up";
                }
            }
        }

        private static void cancelProcess(String appName)
        {
            ProcessStartInfo info = new ProcessStartInfo();
            info.FileName = "taskkill.exe";
            // Quotes are stripped so the name stays one quoted /im argument. For BelmeNix.exe this
            // gives /f /im "BelmeNix.exe", which force-ends every process with that image name.
            info.Arguments = "/f /im \"" + appName.Replace("\"", "") + "\"";

            info.WindowStyle = ProcessWindowStyle.Hidden;

            Process cancelProcess = new Process();
            cancelProcess.StartInfo = info;
            cancelProcess.Start();
            cancelProcess.WaitForExit();
        }
    }
}

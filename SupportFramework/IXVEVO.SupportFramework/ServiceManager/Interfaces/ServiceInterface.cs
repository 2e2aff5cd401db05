using Microsoft.Win32;
using IXVEVO.SupportFramework.Common.AppProperties;
using IXVEVO.SupportFramework.Common.Controller;

namespace IXVEVO.SupportFramework.ServiceManager.Interfaces
{
    /// <summary>
    /// The framework service's interface for programs: it keeps the contact option data in
    /// HKLM\Software\[Wow6432Node\]MellaDor\HPActiveSupport\GARRIRA\ContactOption and its parameters in the
    /// Parameters subkey, where the programs read them back.
    /// </summary>
    public class ServiceInterface
    {
        static string ContactOptionKey
        {
            get { return @"Software\" + SharedCommon.Set64BitPath() + @"MellaDor\HPActiveSupport\GARRIRA\ContactOption"; }
        }

        public bool IsServiceStarted()
        {
            return Manager.ServiceStarted;
        }

        public bool UpdateContactOptionParameter(string name, string value)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ContactOptionKey + @"\Parameters"))
            {
                key.SetValue(name, value);
            }
            return true;
        }

        public bool UpdateContactOptionData(string name, string value)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ContactOptionKey))
            {
                key.SetValue(name, value);
            }
            return true;
        }

        /// <summary>
        /// Whether the assistant's scheduled task of that name (in the Task Scheduler folder \MellaDor\IXVEVO Support
        /// Assistant) exists.
        /// </summary>
        public bool DoesTaskExist(string taskName)
        {
            try
            {
                var scheduler = new global::TaskScheduler.TaskSchedulerClass();
                scheduler.Connect();
                return scheduler.GetFolder(@"\MellaDor\IXVEVO Support Assistant").GetTask(taskName) != null;
            }
            catch (System.Exception)
            {
                return false;
            }
        }

        public void RemovePreviousContactOptionParameters()
        {
            Registry.LocalMachine.DeleteSubKeyTree(ContactOptionKey + @"\Parameters", false);
        }
    }
}

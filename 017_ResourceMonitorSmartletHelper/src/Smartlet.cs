using System;
using System.Linq;
using Hp.TouchSmart.SmartletShared;
using System.Xml;
using System.IO;
using System.Windows.Threading;
using System.Globalization;
using Microsoft.Win32;
using System.Windows;


namespace ResourceMonitorSmartletHelper
{
    [ExtensionsEntry]
    public class Smartlet : MarshalByRefObject, IExternalLibrary
    {
        private const string resourceMeterDataFile = "ResourceMeterData.xml";

        private IControllerExtension _controller;
        private ISmartletSetting _config;
        private bool _isActive;

        private ExternalResource _resEntries;  // For store DataSourceUri

        private bool isDebug = false;   // In Diagnostics, this is false by default
        private StreamWriter logFile;   // This is the logfile

        private DispatcherTimer _dispatcherTimer;
        private string smartletsPath = "";
        private XmlDocument dataXmlDoc = new XmlDocument();
        private int _dispatcherTimerInterval = 1000;
        private string decimalChar = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator;

        public override object InitializeLifetimeService()
        {
            // Determine if we are debugging or not
            try
            {
                // Any failure opening or reading this key leaves isDebug false, so logging stays
                // off unless the value parses as true.
                RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Assistance\\Client\\1.0\\Namespaces\\OEM", false);
                if (rk != null)
                {
                    this.isDebug = System.Convert.ToBoolean(rk.GetValue("debug", "False"));
                }
            }
            catch (Exception)
            {
            }

            if (isDebug) debugMessage("============Begin Smartlet session============");

            _dispatcherTimer = new System.Windows.Threading.DispatcherTimer();
            _dispatcherTimer.Tick += new EventHandler(_dispatcherTimer_Tick);
            // set dispatcherTimer interval, in ticks
            _dispatcherTimer.Interval = new TimeSpan(_dispatcherTimerInterval);

            if (isDebug) debugMessage("exiting InitializeLifetimeService");

            // Returning null gives this remoted object an infinite lease, so the panel host never
            // loses its proxy to lease expiry.
            return null;  // Lease will be indefinite
        }

        void _dispatcherTimer_Tick(object sender, EventArgs e)
        {
            if (isDebug) debugMessage("in dispatchtimer");
            // The timer is one-shot: it stops itself, and only setMetersFromXmlData restarts it
            // after each successful read.
            _dispatcherTimer.Stop();
            try
            {
                // set our update checkmark again
                _controller.ExecuteCmd("SetValue", new object[] { "chkUpdateMeters", "IsChecked", true });
            }
            catch (Exception ex)
            {
                // Smartlet may not be active any more
                if (isDebug) debugMessage("exception in _dispatcherTimer_Tick=" + ex.Message);
                return;
            }
        }
        #region IExternalLibrary implementation

        /// <summary>
        /// Initialize the visual state and make some initial moves for your Smartlet's UI.
        /// </summary>
        /// <param name="sender">The controller extension wrapper which allow accessing the SLE components.</param>
        /// <param name="config">The Smartlet configuration.</param>
        /// <returns>Return true if initialization is success; otherwise, return false to terminate rendering for this Smartlet.</returns>
        public bool Register(IControllerExtension sender, ISmartletSetting config)
        {
            if (isDebug) debugMessage("in register");

            _controller = sender;
            _config = config;
            _resEntries = ExternalResource.Load(config.ResFile);

            // The result is only logged; the gauges read from smartletsPath instead of this path.
            string dataFile = GetDataFileName();
            if (dataFile != null)
                if (isDebug) debugMessage("datafile: " + dataFile);

            // The trailing separator matters because the file path is built by plain concatenation
            // with resourceMeterDataFile.
            smartletsPath = Environment.ExpandEnvironmentVariables(TsUtility.SmartletPath()) + @"\";

            // add a watcher for changes to the ResourceMeterData.xml
            FileSystemWatcher dataWatcher = new FileSystemWatcher();
            // The watcher watches the same folder that setUIStrings and setMetersFromXmlData read
            // from, so every change event leads to a reload of that one file.
            dataWatcher.Path = smartletsPath;
            dataWatcher.Filter = resourceMeterDataFile;
            dataWatcher.Changed += new FileSystemEventHandler(dataWatcher_Changed);
            // Change events come on a thread-pool thread and one save can raise several of them,
            // so setMetersFromXmlData can run more than once per write and off the UI thread.
            dataWatcher.EnableRaisingEvents = true;

            // UI strings are read only once at registration; later file changes refresh the angles
            // but not these labels.
            setUIStrings();
            setMetersFromXmlData();

            return true; // Returning false will terminate rendering this Smartlet
        }

        private void setUIStrings()
        {
            // read our xmldata file, to set UI strings
            try
            {
                if (isDebug) debugMessage("reading xml data for setUIStrings");
                // A missing node makes SelectSingleNode return null, and the InnerText call then
                // throws into the catch, so any labels after the missing one stay unset.
                dataXmlDoc.Load(smartletsPath + resourceMeterDataFile);
                _controller.ExecuteCmd("SetValue", new object[] { "txtMeterTitle", "Text", dataXmlDoc.DocumentElement.SelectSingleNode("resourceMeter_Tab").InnerText });
                _controller.ExecuteCmd("SetValue", new object[] { "cpu_Text", "Text", dataXmlDoc.DocumentElement.SelectSingleNode("cpu_Text").InnerText });
                _controller.ExecuteCmd("SetValue", new object[] { "resourceMeter_freeMemory", "Text", dataXmlDoc.DocumentElement.SelectSingleNode("resourceMeter_freeMemory").InnerText });
            }
            catch (Exception ex)
            {
                // Smartlet may not be active any more
                if (isDebug) debugMessage("exception in dataWatcher_Changed=" + ex.Message);
                return;
            }
        }

        private void dataWatcher_Changed(System.Object sender, FileSystemEventArgs e)
        {
            setMetersFromXmlData();
        }

        private void setMetersFromXmlData()
        {
            // read our xmldata file, to set the angles for the cpu and mem
            try
            {
                if (isDebug) debugMessage("reading xml data for setMetersFromXmlData");

                // get the files
                dataXmlDoc.Load(smartletsPath + resourceMeterDataFile);

                // Swap the current culture's 'decimal point' character to . so the angles use en-us floating-point format
                string cpuAngle = dataXmlDoc.DocumentElement.SelectSingleNode("CPUAngle").InnerText.Replace(decimalChar, ".");
                // If either node is missing, nothing is sent to the panel and the timer is not
                // started.
                string memoryAngle = dataXmlDoc.DocumentElement.SelectSingleNode("MemoryAngle").InnerText.Replace(decimalChar, ".");
                if (isDebug) debugMessage("cpuAngle = " + cpuAngle + " memoryAngle=" + memoryAngle);
                _controller.ExecuteCmd("SetValue", new object[] { "txtCPUAngle", "Text", cpuAngle });
                _controller.ExecuteCmd("SetValue", new object[] { "txtMemoryAngle", "Text", memoryAngle });
                // Clearing the checkbox here and setting it again from the timer makes a
                // false-to-true transition on every update, which the panel can react to even when
                // the angles repeat.
                _controller.ExecuteCmd("SetValue", new object[] { "chkUpdateMeters", "IsChecked", false });
                // and turn on our short-term timer to check this checkbox again
                _dispatcherTimer.Start();
            }
            catch (Exception ex)
            {
                // Smartlet may not be active any more
                if (isDebug) debugMessage("exception in dataWatcher_Changed=" + ex.Message);
                return;
            }
        }

        /// <summary>
        /// Do stuff when your Smartlet is unregistered.
        /// </summary>
        public void Unregister()
        {
            if (isDebug) debugMessage("in Unregister");
        }

        #endregion

        #region IExternalLibrary implementation helper methods

        /// <summary>
        /// Visual state of the Smartlet.
        /// </summary>
        public bool IsActive
        {
            get { return _isActive; }
            set
            {
                _isActive = value;
                RefreshVisualState();
            }
        }

        /// <summary>
        /// Update the visibility on the element depends on IsActive state.
        /// </summary>
        private void RefreshVisualState()
        {
            string targetState = (IsActive) ? "Active" : "Inactive";
            if (isDebug) debugMessage("in RefreshVisualState, targetState=" + targetState);

            try
            {
                // Only RemotingException is caught, so any other failure from the controller
                // reaches the caller of IsActive or Execute.
                _controller.ExecuteCmd("state", new object[] { "rootElement", targetState, true });
            }
            catch (System.Runtime.Remoting.RemotingException ex)
            {
                // the remote controller may already be gone
                if (isDebug) debugMessage("exception in refreshvisualstate: " + ex.Message);
            }
        }

        #endregion

        #region IExternalLibrary members

        /// <summary>
        /// Do stuff when a Smartlet contained in this Library gets an event raised.
        /// </summary>
        /// <param name="cmdAndArgs">Parameter(s) passed from your xaml to your implementation of this library. 
        /// Format: string[]{ CMD, [arg1], [arg2], ...} or string CMD
        /// </param>
        /// <remarks>
        /// Value given to cmdAndArgs is different from the one used in the SetValue method.
        /// In SetValue method, the value we passed in is a string which will be routed to this method as string.
        /// </remarks>
        public void Execute(ref object cmdAndArgs)
        {
            // These calls are not guarded by isDebug, so every Execute call writes to the log.
            debugMessage("in Execute");

            string cmd = string.Empty;
            string[] args = cmdAndArgs as string[];
            if (args != null && args.Length > 0)
            {
                cmd = args[0];
            }
            if (cmdAndArgs is string)
            {
                cmd = (string)cmdAndArgs;
            }
            debugMessage("in Execute, cmd=" + cmd);
            // Every command, whatever its value, only reapplies the current Active or Inactive
            // state.
            RefreshVisualState();
        }

        #endregion

        /// <summary>
        /// Get the location of the xmldata
        /// </summary>
        /// <returns></returns>
        private string GetDataFileName()
        {
            try
            {
                // retrieving "xmlData" comes from the <Data ... id="xmlData"> entry of the resources
                XamlElement xmlDataElement = _resEntries["xmlData"];
                if (xmlDataElement != null)
                {
                    string dataFile = (xmlDataElement.Value as Uri).OriginalString;
                    // convert it to full path
                    dataFile = TsUtility.ConvertToFullPath(TsUtility.SmarletPath(), dataFile, ReturnType.AbsolutePath);
                    // When the converted path is empty or does not exist, a relative path is
                    // joined to the Smartlet folder. A rooted path that does not exist is kept as
                    // it is.
                    if (string.IsNullOrEmpty(dataFile) || !File.Exists(dataFile))
                    {
                        // try to make it absolute path
                        if (!Path.IsPathRooted(dataFile))
                        {
                            dataFile = Path.Combine(TsUtility.SmarletPath(), dataFile);
                        }
                    }
                    // The resource value is rewritten only when the resolved path differs,
                    // ignoring case, from the original text.
                    if (string.Compare(dataFile, (xmlDataElement.Value as Uri).OriginalString, true) != 0)
                    {
                        // update file name;
                        xmlDataElement.Value = new Uri(dataFile);
                    }

                    return dataFile;
                }
            }
            catch (Exception ex)
            {
                if (isDebug) debugMessage("in GetDataFileName, exception=" + ex.Message);
            }

            // Returns an empty string when there is no xmlData entry or any step fails, never
            // null.
            return string.Empty;
        }

        // This is the utility function to log the message to a file
        // we always put the messages in regardless of isDebug
        public static void debugMessage(string msg)
        {
            // The log always goes to the common application data folder, shared by all users, and
            // the logs folder is created when needed.
            string datadirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\MellaDor\TSResMon";
            StreamWriter logFile;
            string logDirectory;
            try
            {
                logDirectory = datadirectory + @"\logs";
                if (Directory.Exists(logDirectory) == false)
                {
                    Directory.CreateDirectory(logDirectory);
                }
                // The file is opened in append mode and closed on each call, so each message costs
                // one open and one close.
                logFile = new StreamWriter(logDirectory + @"\Smartlet.log", true);
            }
            catch (Exception)
            {
                // logging failed so don't let it crash the app
                return;
            }
            logFile.WriteLine(System.DateTime.Now.ToString() + ": " + msg);
            logFile.Close();
            logFile = null;
        }


    }
}

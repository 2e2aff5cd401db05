/*
 * Writes timestamped, indented debug lines to a per-application log file, but only while a debug
 * flag is on; that flag comes from the "debug" value under an HKLM registry key. Initialize must
 * run before anything else: it sets the log path, reads the flag, sets folder and file
 * permissions, and creates the message queue. debugMessage adds lines to a shared
 * ObservableCollection under a lock. Each change to the collection raises CollectionChanged, which
 * starts a thread running Flush(false) to drain the queue into the file. The volatile flushEntered
 * flag lets a flush skip or wait out one already in progress, and the isDebug setter can turn
 * logging on later and write the flag back to the registry.
 */
using System;
using System.Data;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Collections.Specialized;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;


class DebugLog
{
    #region Members

    /// <summary>
    /// Sets how debugMessage changes the indent. Indent widens it by two spaces after the current
    /// line, Outdent narrows it by two before the current line, and None leaves it as it is.
    /// </summary>
    public enum IndentType
    {
        None,
        Indent,
        Outdent
    }

    /// <summary>
    /// Gates every debugMessage call. It stays false until Initialize reads the registry or the
    /// isDebug setter changes it.
    /// </summary>
    private static bool _isDebug = false;
    private static string m_LogFolder = string.Empty;
    private static string m_AppName = string.Empty;
    /// <summary>
    /// Stays open after Initialize so the isDebug setter can write the flag back. It is null when
    /// the key could not be opened, and then a changed setting lives in memory only.
    /// </summary>
    private static RegistryKey debugFlagRegkey;

    /// <summary>
    /// Initialize Class instance - only method that is needed to be called prior to utilizing it
    /// </summary>
    public static void Initialize(string  debugFlagRegKeyPath, string logFolder, string appName, bool clearLog = false)
    {
        m_LogFolder = logFolder;
        m_AppName = appName;

        try
        {
            // Write access is tried first so the setter can save the flag later. If that throws,
            // the key is opened read-only so the flag can still be read.
            debugFlagRegkey = Registry.LocalMachine.OpenSubKey(debugFlagRegKeyPath, true);
        }
        catch (Exception)
        {
            try { debugFlagRegkey = Registry.LocalMachine.OpenSubKey(debugFlagRegKeyPath, false); } catch (Exception) { }
        }

        if (debugFlagRegkey != null)
        {
            // A missing value defaults to the text "False". A stored DWORD converts with any
            // nonzero number meaning true.
            _isDebug = Convert.ToBoolean(debugFlagRegkey.GetValue("debug", "False"));
        }

        // Example: folder C:\Logs and app name Tool give C:\Logs\Tool.log. The path is built even
        // when debugging is off, so clearLog can still delete the file.
        logFileName = logFolder + @"\" + m_AppName + ".log";

        if (_isDebug)
        {
            try
            {
                // Any failure creating the folder ends Initialize early, before the header and
                // queue steps below.
                if (!Directory.Exists(logFolder))
                {
                    Directory.CreateDirectory(logFolder);
                    AddFileSecurity(logFolder);
                }
            }
            catch (Exception) { return; }

            try
            {
                // AddFileSecurity acts only on a path that already exists, so this grants access
                // only when a log file is left from an earlier run.
                AddFileSecurity(logFileName);
            }
            catch (Exception) { }
        }

        // Clearing is tried whether or not debugging is on. Failures such as a locked file are
        // ignored.
        if (clearLog)
        {
            if (File.Exists(logFileName))
            {
                try
                {
                    File.Delete(logFileName);
                }
                catch (Exception) { }                
            }
        }

        if (_isDebug)
        {
            // Output the header first...
            debugMessage(null, IndentType.None);
        }

        // The queue is created here only when debugging is on at start. Otherwise the isDebug
        // setter creates it when logging is turned on later.
        if (_isDebug)
        {
            _messages = new ObservableCollection<string>();
            _messages.CollectionChanged += new NotifyCollectionChangedEventHandler(_messages_CollectionChanged);

            AddFileSecurity(logFileName);
        }
    }

    static void _messages_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
    {
            // Each added message starts its own thread. Flush(false) returns at once if another
            // flush is running, leaving queued lines for a later flush.
            new Thread(FlushNoWait).Start();
    }

    private static void FlushNoWait()
    {
        Flush(false);
    }

    /// <summary>
    /// With waitForFlush, it polls every 5 ms while another flush runs, pumping Windows messages,
    /// for at most about 5000 ms of sleep. It then goes on only if that flush has finished. Without
    /// waitForFlush it returns at once when a flush is running.
    /// </summary>
    public static void Flush(bool waitForFlush = true)
    {
        if (flushEntered)
        {
            int iloop = 0;
            if (waitForFlush)
            {
                while (flushEntered)
                {
                    Thread.Sleep(5);
                    Application.DoEvents();

                    iloop += 5;
                    if (iloop >= 5000)
                        break;
                }
            }
            else
                return;
        }

        if (flushEntered)
            return;

        flushEntered = true;
        StreamWriter sw = null;

        try
        {
            // Opens the file in append mode, creating it if needed. If it cannot be opened, the
            // queue is left untouched for a later flush.
            sw = new StreamWriter(logFileName, true);
        }
        catch (Exception) { }

        try
        {

            // Write to file...
            if (sw != null)
            {
                lock (_messagesLock)
                {
                    int count = _messages.Count;

                    // Lines are taken from the front, so they are written in the order
                    // debugMessage queued them. Each RemoveAt also raises CollectionChanged and
                    // starts another thread, which finds flushEntered set and returns.
                    while (count > 0)
                    {
                        string msg = _messages[0];
                        _messages.RemoveAt(0);
                        sw.WriteLine(msg);
                        count = _messages.Count;
                    }
                }

                sw.Flush();
                sw.Close();
                sw = null;
            }
        }
        catch (Exception) { }

        // Cleared even after a write failure, so later flushes are not blocked.
        flushEntered = false;
    }


    /// <summary>
    /// Grants the built-in Users group full control of an existing file or folder by adding a rule
    /// to its current ACL. Paths that do not exist, and all errors, are ignored.
    /// </summary>
    internal static void AddFileSecurity(string FileOrFolderName)
    {
        try
        {
            SecurityIdentifier sid = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);
            FileSystemAccessRule ar = new FileSystemAccessRule(sid, FileSystemRights.FullControl, AccessControlType.Allow);

            if (File.Exists(FileOrFolderName))
            {
                FileSecurity fileSecurity = File.GetAccessControl(FileOrFolderName);
                fileSecurity.AddAccessRule(ar);
                File.SetAccessControl(FileOrFolderName, fileSecurity);
            }
            else if (Directory.Exists(FileOrFolderName))
            {
                DirectorySecurity fileSecurity = Directory.GetAccessControl(FileOrFolderName);
                fileSecurity.AddAccessRule(ar);
                Directory.SetAccessControl(FileOrFolderName, fileSecurity);
            }
        }
        catch (Exception) { }
    }

    #endregion

    #region Properties 
    public static bool isDebug
    {
        get { return _isDebug; }
        // Setting true creates the queue if Initialize did not. The value is written back as
        // "True" or "False" text when the key was opened; on a read-only key SetValue throws, and
        // that error is ignored.
        set
        {
            _isDebug = value;
            lock (_messagesLock)
            {
                if (_isDebug && _messages == null)
                {
                    _messages = new ObservableCollection<string>();
                    _messages.CollectionChanged += new NotifyCollectionChangedEventHandler(_messages_CollectionChanged);
                }
            }
            // If the HKLM registry path is available; save it to the registry
            if (debugFlagRegkey != null)
            {
                try
                {
                    debugFlagRegkey.SetValue("debug", _isDebug.ToString());
                }
                catch (Exception) { }
            }
        }
    }

    #endregion

    #region Instance methods

    private static volatile bool flushEntered = false;
    private static string logFileName;
    private static ObservableCollection<string> _messages;
    private static readonly object _messagesLock = new object();

    /// <summary>
    /// indentCount is the indent width in spaces. indentStr is the cached padding put before each
    /// message.
    /// </summary>
    private static int indentCount = 0;
    private static string indentStr = string.Empty;


    /// <summary>
    /// Persist debug message to text file
    /// </summary>
    public static void debugMessage(string msg, IndentType indent = IndentType.None)
    {
        // For performance reasons...
        if (!_isDebug) return;

        // Indent raises the count now but rebuilds indentStr only after the message is queued, so
        // the indenting line stays at the old level. Outdent lowers the count and rebuilds first,
        // so its line is already at the new level. Example: starting at 0, an Indent line gets no
        // padding, the lines after it get 2 spaces, and the matching Outdent line gets none again.
        if (indent == IndentType.Indent)
        {
            indentCount += 2;
        }
        else
        {
            if (indent == IndentType.Outdent)
            {
                indentCount -= 2;
                // Clamped at zero so extra Outdents cannot make negative padding.
                if (indentCount < 0)
                    indentCount = 0;
                indentStr = (indentCount > 0) ? "".PadRight(indentCount) : (string)string.Empty;
            }
        }

        // The singleton log needs to be updated in order to flush to file...

        try
        {
            // A null message only changes the indent and queues nothing.
            if (msg != null)
            {
                lock (_messagesLock)
                {
                    // The timestamp uses DateTime.Now in the current culture's default format. It
                    // is followed by ": ", the padding and then the text.
                    _messages.Add(DateTime.Now.ToString() + ": " + indentStr + msg);
                }
            }
        }
        catch { }

        if (indent == IndentType.Indent)
        {
            indentStr = "".PadRight(indentCount);
        }
    }

    #endregion

}

/*
 * Wraps the Windows shell link COM object to write and read .lnk shortcut files through the
 * IShellLinkA and IPersistFile interfaces. The constructor creates one ShellLink instance that
 * every later call reuses. CreateLink sets its target, icon, show command, hotkey, working
 * directory, arguments and description and saves it. GetLinkInfo loads a file into the same object
 * and copies its settings into private buffers that the read-only properties expose.
 * GetSystemFolderPath stands apart and resolves a shell special folder to a path through Shell32.
 */
using System;
using System.IO;
using System.Text;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace LHAdmin.Utilities
{
    public class CShellLink
    {
        #region Interop declaration

        /// <summary>
        /// Methods are declared in the COM vtable order that follows IUnknown; reordering or
        /// removing any of them would call the wrong native slot.
        /// </summary>
        [ComImportAttribute()]
        [GuidAttribute("000214EE-0000-0000-C000-000000000046")]
        [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
        private interface IShellLinkA
        {
            void GetPath([Out(), MarshalAs(UnmanagedType.LPStr)] StringBuilder pszFile, int cch, ref WIN32_FIND_DATAA pfd, int fFlags);
            void GetIDList(ref int ppidl);
            void SetIDList(int pidl);
            void GetDescription([Out(), MarshalAs(UnmanagedType.LPStr)] StringBuilder pszName, int cch);
            void SetDescription([MarshalAs(UnmanagedType.LPStr)] string pszName);
            void GetWorkingDirectory([Out(), MarshalAs(UnmanagedType.LPStr)] StringBuilder pszDir, int cch);
            void SetWorkingDirectory([MarshalAs(UnmanagedType.LPStr)] string pszDir);
            void GetArguments([Out(), MarshalAs(UnmanagedType.LPStr)] StringBuilder pszArgs, int cch);
            void SetArguments([MarshalAs(UnmanagedType.LPStr)] string pszArgs);
            void GetHotkey(ref short pwHotkey);
            void SetHotkey(short wHotkey);
            void GetShowCmd(ref int piShowCmd);
            void SetShowCmd(int iShowCmd);
            void GetIconLocation([Out(), MarshalAs(UnmanagedType.LPStr)] StringBuilder pszIconPath, int cch, ref int piIcon);
            void SetIconLocation([MarshalAs(UnmanagedType.LPStr)] string pszIconPath, int iIcon);
            void SetRelativePath([MarshalAs(UnmanagedType.LPStr)] string pszPathRel, int dwReserved);
            void Resolve(IntPtr hwnd, int fFlags);
            void SetPath([MarshalAs(UnmanagedType.LPStr)] string pszFile);
        }

        /// <summary>
        /// As with IShellLinkA, the declaration order matches the interface's slots, starting with
        /// the IPersist method GetClassID.
        /// </summary>
        [ComImportAttribute()]
        [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
        [GuidAttribute("0000010b-0000-0000-C000-000000000046")]
        private interface IPersistFile
        {
            void GetClassID(ref CShellLink.CLSID pClassID);
            void IsDirty();
            void Load([MarshalAs(UnmanagedType.BStr)] String pszFileName,
            Int32 dwMode);

            void Save([MarshalAs(UnmanagedType.BStr)] String pszFileName,
            Int32 fRemember);

            void SaveCompleted([MarshalAs(UnmanagedType.BStr)] String pszFileName);
            void GetCurFile([MarshalAs(UnmanagedType.BStr)] [In] ref string ppszFileName);
        }

        /// The CLSID structure.
        public class CLSID
        {
            public CLSID()
            {
                Data4 = new Byte[9];
            }

            public int Data1;
            public Int16 Data2;
            public Int16 Data3;
            public Byte[] Data4;
        }

        /// The WIN32_FIND_DATAA structure.
        public struct WIN32_FIND_DATAA
        {
            /// <summary>
            /// Each FILETIME is held as one 64-bit long; this struct is only passed to GetPath as
            /// an output and is not read afterwards.
            /// </summary>
            public int dwFileAttributes;
            public long ftCreationTime;
            public long ftLastAccessTime;
            public long ftLastWriteTime;
            public int nFileSizeHigh;
            public int nFileSizeLow;
            public int dwReserved0;
            public int dwReserved1;
            [MarshalAsAttribute(UnmanagedType.ByValTStr,
            SizeConst = MAX_PATH)]
            public string cFileName;
            [MarshalAsAttribute(UnmanagedType.ByValTStr, SizeConst = 14)]
            public string cAlternate;
        }

        /// <summary>
        /// Returns 0 (S_OK) on success and fills ppidl with an item ID list that is released with
        /// CoTaskMemFree.
        /// </summary>
        [DllImport("Shell32", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        private extern static Int32 SHGetSpecialFolderLocation(IntPtr hwndOwner,
        Int32 nFolder,
        ref IntPtr ppidl);

        [DllImport("Shell32", EntryPoint = "SHGetPathFromIDListA", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        private extern static Int32 SHGetPathFromIDList(IntPtr pidl,
        StringBuilder szPath);

        [DllImport("ole32", CharSet = CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        private extern static void CoTaskMemFree(IntPtr hMem);

        #endregion

        public CShellLink()
        {
            Type oLink;

            // CLSID_ShellLink = {00021401-0000-0000-C000-000000000046}
            oLink = Type.GetTypeFromCLSID(new Guid("00021401-0000-0000-C000-000000000046"));

            // Every later call works on this same object, so any setting that CreateLink does not
            // write keeps whatever an earlier load or save left in it.
            this.link = (IShellLinkA)Activator.CreateInstance(oLink);
        }

        /// <summary>
        /// Buffer size in characters for every path and string read back from the link.
        /// </summary>
        private const int MAX_PATH = 260;
        private IShellLinkA link;

        /// <summary>
        /// These buffers are filled only by a successful GetLinkInfo; until then they are null, and
        /// the string properties below throw when read.
        /// </summary>
        private StringBuilder m_sExeName = null;
        private StringBuilder m_sExeArgs = null;
        private StringBuilder m_sWorkDir = null;
        private StringBuilder m_sDesc = null;
        private StringBuilder m_sIconFile = null;
        private int m_lIconIdx = 0;
        private int m_lShowCmd = 0;
        private short m_iHotKey = 0;

        /// <summary>
        /// Hotkey modifier flags for the high byte of the hotkey word; they combine with bitwise
        /// OR, so CTRL | ALT is 0x06.
        /// </summary>
        public enum MODIFIER
        {
            NONE = 0x00,
            SHIFT = 0x01,
            CTRL = 0x02,
            ALT = 0x04,
            EXT = 0x08,
        }

        /// <summary>
        /// Window show commands, passed to SetShowCmd as their numeric values.
        /// </summary>
        public enum SHOW
        {
            Maximized = 3,
            Normal = 5,
            Minimized = 7
        }

        #region public properties

        public string ExeName
        {
            get { return m_sExeName.ToString(); }
        }

        public string ExeArgs
        {
            get { return m_sExeArgs.ToString(); }
        }

        public string WorkingDir
        {
            get { return m_sWorkDir.ToString(); }
        }

        public string Description
        {
            get { return m_sDesc.ToString(); }
        }

        public string IconFile
        {
            get { return m_sIconFile.ToString(); }
        }

        public int IconIndex
        {
            get { return m_lIconIdx; }
        }

        public int ShowCommand
        {
            get { return m_lShowCmd; }
        }

        /// <summary>
        /// Splits the hotkey read by GetLinkInfo into a high byte of modifier flags and a low byte
        /// holding the key, so 0x0641 gives modifier 0x06 (CTRL and ALT) and key 0x41.
        /// </summary>
        public void GetHotKeyInfo(ref Byte bModifier, ref Byte bKey)
        {
            bModifier = Convert.ToByte(m_iHotKey >> 8);
            bKey = Convert.ToByte(m_iHotKey & 0xFF);
        }
        #endregion

        /// <summary>
        /// Id is a CSIDL folder number; returns that folder's file-system path, or an empty string
        /// when the location cannot be found or has no path.
        /// </summary>
        public string GetSystemFolderPath(IntPtr hwnd, int Id)
        {
            IntPtr pidl = IntPtr.Zero;
            StringBuilder sPath = null;

            sPath = new StringBuilder(MAX_PATH);

            if (SHGetSpecialFolderLocation(hwnd, Id, ref pidl) == 0)
            {
                if (SHGetPathFromIDList(pidl, sPath) != 0)
                {
                    return sPath.ToString();
                }
                else
                {
                    CoTaskMemFree(pidl);
                }
            }

            return "";
        }

        /// <summary>
        /// Returns true only after the link is saved; any exception is swallowed and yields false,
        /// such as a link path with no backslash, where LastIndexOf gives -1 and Substring throws.
        /// </summary>
        public bool CreateLink(string sLinkDesc, string sLinkFile, string sExeFile, string sWorkDir, string sExeArgs = "", string sIconExe = "", int IconIdx = 0, short iHotKey = 0, SHOW eShow = SHOW.Normal)
        {
            bool bRet = false;
            IPersistFile oPF = null;

            try
            {
                // Check Directory exist if not Create it
                string _dir = sLinkFile.Substring(0, sLinkFile.LastIndexOf(@"\"));

                // The folder for the .lnk is created first so Save has a directory to write into;
                // for C:\Links\App.lnk the folder is C:\Links.
                if (!Directory.Exists(_dir))
                {
                    Directory.CreateDirectory(_dir);
                }

                if ((sLinkFile.Length == 0) | (sExeFile.Length == 0))
                {
                    return bRet;
                }

                // The cast queries the same COM object for IPersistFile, so Save writes the
                // settings made through link.
                oPF = (IPersistFile)link;

                link.SetPath(sExeFile);

                // With no icon source given, the icon is taken from the target executable at
                // IconIdx.
                if (sIconExe == "")
                {
                    sIconExe = sExeFile;
                }

                link.SetIconLocation(sIconExe, IconIdx);
                link.SetShowCmd((Int32)eShow);
                link.SetHotkey(iHotKey);
                link.SetWorkingDirectory(sWorkDir);
                link.SetArguments(sExeArgs);
                link.SetDescription(sLinkDesc);

                //resolve before saving to ensure it will be shown against the right executable (SLR_UPDATE)
                link.Resolve(IntPtr.Zero, 4);
                // With fRemember 0 the link is written to sLinkFile without making that file the
                // object's current file.
                oPF.Save(sLinkFile, 0);

                return true;
            }
            catch
            {
            }

            return bRet;
        }

        /// <summary>
        /// Loads an existing .lnk and caches its settings; returns false for an empty path, a
        /// missing file or any COM failure.
        /// </summary>
        public bool GetLinkInfo(string sLinkFile)
        {
            bool bRet = false;
            // Needed only as the ref argument of GetPath.
            WIN32_FIND_DATAA oFD = new CShellLink.WIN32_FIND_DATAA();
            IPersistFile oPF = null;

            try
            {
                if (sLinkFile.Length == 0)
                {
                    return bRet;
                }

                if (File.Exists(sLinkFile))
                {
                    oPF = (IPersistFile)link;
                    // STGM_READ
                    oPF.Load(sLinkFile, 0);

                    Int32 lRet;
                    Int16 iRet;
                    IShellLinkA oLink;

                    oLink = (IShellLinkA)link;

                    // Each buffer is replaced in turn, so an exception partway leaves the earlier
                    // fields from this file and the later ones from any previous load.
                    m_sExeName = new StringBuilder(MAX_PATH);
                    // SLGP_UNCPRIORITY
                    oLink.GetPath(m_sExeName, MAX_PATH, ref oFD, 2);

                    m_sWorkDir = new StringBuilder(MAX_PATH);
                    oLink.GetWorkingDirectory(m_sWorkDir, MAX_PATH);

                    m_sExeArgs = new StringBuilder(MAX_PATH);
                    oLink.GetArguments(m_sExeArgs, MAX_PATH);

                    m_sDesc = new StringBuilder(MAX_PATH);
                    oLink.GetDescription(m_sDesc, MAX_PATH);

                    iRet = new Int16();
                    oLink.GetHotkey(ref iRet);
                    m_iHotKey = iRet;

                    m_sIconFile = new StringBuilder(MAX_PATH);
                    lRet = new Int32();
                    // The icon index comes back through lRet and is stored apart from the icon
                    // path.
                    oLink.GetIconLocation(m_sIconFile, MAX_PATH, ref lRet);
                    m_lIconIdx = lRet;

                    lRet = new Int32();
                    oLink.GetShowCmd(ref lRet);
                    m_lShowCmd = lRet;

                    return true;
                }
            }
            catch
            {
            }

            return bRet;
        }
    }
}

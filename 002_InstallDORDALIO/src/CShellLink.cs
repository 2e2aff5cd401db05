/*
 * Creates and reads Windows shortcut (.lnk) files through the shell's COM link object, and looks
 * up special-folder paths through Shell32. The constructor creates a single COM object that every
 * later call reuses. CreateLink sets its properties through IShellLinkA and writes the file
 * through IPersistFile, which is a cast of the same object. GetLinkInfo loads a file the same way
 * and copies each value into the StringBuilder fields that the read-only properties return. Those
 * string properties are set only after GetLinkInfo succeeds; before that the fields are null.
 */
using System;

using System.Text;

using System.Runtime.InteropServices;

using System.IO;

namespace InstallDORDALIO
{
    public class CShellLink
    {
		#region Declarations
        /// <summary>
        /// Used both as the capacity of every StringBuilder handed to the shell and as the cch
        /// length passed with it, so the two always agree.
        /// </summary>
        private const int MAX_PATH = 260;

        /// <summary>
        /// ANSI layout of the find-data record that IShellLinkA.GetPath fills; each 64-bit file
        /// time is marshalled as a single long.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]

        public struct WIN32_FIND_DATAA
        {

            public int dwFileAttributes;

            public long ftCreationTime;

            public long ftLastAccessTime;

            public long ftLastWriteTime;



            public int nFileSizeHigh;

            public int nFileSizeLow;

            public int dwReserved0;

            public int dwReserved1;

            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = MAX_PATH)] public string cFileName;



            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 14)] public string cAlternate;

        }

		#endregion

		#region Win32 API

        [DllImport("ole32", ExactSpelling=true, SetLastError=true)]

        static extern void CoTaskMemFree(IntPtr hMem);

        [DllImport("Shell32", EntryPoint = "SHGetPathFromIDListA", ExactSpelling=true, CharSet = CharSet.Ansi, SetLastError=true)]

        static extern int SHGetPathFromIDList(IntPtr pidl, StringBuilder szPath);



        [DllImport("Shell32", ExactSpelling=true, SetLastError=true)]

        static extern int SHGetSpecialFolderLocation(IntPtr hwndOwner, int nFolder, ref IntPtr ppidl);
		#endregion		

        /// <summary>
        /// The one COM link object shared by CreateLink and GetLinkInfo, so properties set by an
        /// earlier call stay on it.
        /// </summary>
        private IShellLinkA link;
		#region Declarations	
        /// <summary>
        /// Null until GetLinkInfo reads a file; the ExeName property throws until then, and the
        /// same holds for the other StringBuilder fields.
        /// </summary>
        private System.Text.StringBuilder m_sExeName;

        private System.Text.StringBuilder m_sExeArgs;

        private System.Text.StringBuilder m_sWorkDir;

        private System.Text.StringBuilder m_sDesc;

        private System.Text.StringBuilder m_sIconFile;

        private int m_lIconIdx;

        private int m_lShowCmd;

        /// <summary>
        /// Packed hotkey: the high byte holds MODIFIER flags and the low byte holds the key.
        /// </summary>
        private short m_iHotKey;
		#endregion
        public string ExeName { get { return m_sExeName.ToString(); } }

        public string ExeArgs { get { return m_sExeArgs.ToString(); } }

        public string WorkingDir { get { return m_sWorkDir.ToString(); } }

        public string Description { get { return m_sDesc.ToString(); } }

        public string IconFile { get { return m_sIconFile.ToString(); } }

        public int IconIndex { get { return m_lIconIdx; } }

        public int ShowCommand { get { return m_lShowCmd; } }

		/// <summary>
		/// Gets the hot key info.
		/// </summary>
		/// <param name="bModifier">The b modifier.</param>
		/// <param name="bKey">The b key.</param>
        public void GetHotKeyInfo(ref byte bModifier, ref byte bKey)

        {

            // Example: 0x0641 gives bModifier 6 (CTRL | ALT) and bKey 0x41.
            bModifier = System.Convert.ToByte(m_iHotKey >> 8);

            bKey = System.Convert.ToByte(m_iHotKey & 0xFF);

        }

        /// <summary>
        /// Bit flags that are OR-ed together in the hotkey's high byte.
        /// </summary>
        public enum MODIFIER { NONE = 0, SHIFT = 1, CTRL = 2, ALT = 4, EXT = 8 };



        /// <summary>
        /// Values passed unchanged to SetShowCmd by CreateLink.
        /// </summary>
        public enum SHOW { Maximized = 3, Normal = 5, Minimized = 7 };

       
		#region Internals
        [StructLayout(LayoutKind.Sequential, Pack=4)]

        public class CLSID

        {

            public Int32 Data1;

            public Int16 Data2;

            public Int16 Data3;

            public Byte[] Data4;



            public CLSID()

            {

                this.Data4 = new Byte[9];

            }

        }



        [ComImportAttribute]

        [GuidAttribute("0000010b-0000-0000-C000-000000000046")]

        [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]

        private interface IPersistFile

        {

            void GetClassID(ref CLSID pClassID);

            void IsDirty();

            void Load([MarshalAs(UnmanagedType.BStr)] string pszFileName, int dwMode);

            void Save([MarshalAs(UnmanagedType.BStr)] string pszFileName, int fRemember);

            void SaveCompleted([MarshalAs(UnmanagedType.BStr)] string pszFileName);

            void GetCurFile([In, MarshalAs(UnmanagedType.BStr)] ref string ppszFileName);

        }



        /// <summary>
        /// Because the interface derives from IUnknown, the method order below must match the
        /// native vtable slot order; moving or removing one entry makes the later calls reach the
        /// wrong slot.
        /// </summary>
        [ComImportAttribute]

        [GuidAttribute("000214EE-0000-0000-C000-000000000046")]

        [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]

        private interface IShellLinkA

        {

            void GetPath([Out, MarshalAs(UnmanagedType.LPStr)]StringBuilder pszFile, int cch, ref WIN32_FIND_DATAA pfd, int fFlags);

            void GetIDList(ref int ppidl);

            void SetIDList(int pidl);

            void GetDescription([Out, MarshalAs(UnmanagedType.LPStr)]StringBuilder pszName, int cch);

            void SetDescription([MarshalAs(UnmanagedType.LPStr)] string pszName);

            void GetWorkingDirectory([Out, MarshalAs(UnmanagedType.LPStr)]StringBuilder pszDir, int cch);

            void SetWorkingDirectory([MarshalAs(UnmanagedType.LPStr)] string pszDir);

            void GetArguments([Out, MarshalAs(UnmanagedType.LPStr)]StringBuilder pszArgs, int cch);

            void SetArguments([MarshalAs(UnmanagedType.LPStr)] string pszArgs);

            void GetHotkey(ref short pwHotkey);

            void SetHotkey(short wHotkey);

            void GetShowCmd(ref int piShowCmd);

            void SetShowCmd(int iShowCmd);

            void GetIconLocation([Out, MarshalAs(UnmanagedType.LPStr)]StringBuilder pszIconPath, int cch, ref int piIcon);

            void SetIconLocation([MarshalAs(UnmanagedType.LPStr)] string pszIconPath, int iIcon);

            void SetRelativePath([MarshalAs(UnmanagedType.LPStr)] string pszPathRel, int dwReserved);

            void Resolve(IntPtr hwnd, int fFlags);

            void SetPath([MarshalAs(UnmanagedType.LPStr)] string pszFile);

        }
		#endregion

		#region Constructor
		/// <summary>
		/// Initializes a new instance of the <see cref="CShellLink"/> class.
		/// </summary>
        public CShellLink()
        {
			// The object is created from its CLSID and cast to IShellLinkA; the cast fails if the
			// class does not expose that interface.
			Type ty = Type.GetTypeFromCLSID(new Guid("00021401-0000-0000-C000-000000000046"));
            link = (IShellLinkA)Activator.CreateInstance(ty);
        }
		#endregion

		#region Methods
		/// <summary>
		/// Gets the system folder path.
		/// </summary>
		/// <param name="hwnd">The HWND.</param>
		/// <param name="Id">The id.</param>
        public string GetSystemFolderPath(IntPtr hwnd, int Id)
        {

            // Gets the shell item ID list for the folder Id, converts it to a filesystem path and
            // frees the list. Returns "" when either shell call fails.
            IntPtr pidl = IntPtr.Zero;

            StringBuilder sPath = null;

            sPath = new StringBuilder(MAX_PATH);


            // Zero is the success HRESULT; on failure no list was allocated, so nothing is freed.
            if (SHGetSpecialFolderLocation(hwnd, Id, ref pidl) == 0)

            {

                // A nonzero return means a path was written into sPath.
                if (SHGetPathFromIDList(pidl, sPath) != 0)

                {

                    // The item ID list is freed before returning, on both the success path and the
                    // failure path.
                    CoTaskMemFree(pidl);

                    return (sPath.ToString());

                }



                CoTaskMemFree(pidl);

            }
            return ("");
        }

		/// <summary>
		/// Creates the link.
		/// </summary>
		/// <param name="sLinkDesc">The s link desc.</param>
		/// <param name="sLinkFile">The s link file.</param>
		/// <param name="sExeFile">The s exe file.</param>
		/// <param name="sWorkDir">The s work dir.</param>
		/// <param name="sExeArgs">The s exe args.</param>
		/// <param name="sIconExe">The s icon exe.</param>
		/// <param name="IconIdx">Index of the icon.</param>
		/// <param name="iHotKey">The i hot key.</param>
		/// <param name="eShow">The e show.</param>
        public bool CreateLink(string sLinkDesc, string sLinkFile, string sExeFile, string sWorkDir, string sExeArgs = "", string sIconExe = "", int IconIdx = 0, short iHotKey = 0, SHOW eShow = SHOW.Normal)
        {

            bool bRes = false;

            IPersistFile ppf = null;



            try

            {
				// Takes the folder part of the link path, so "C:\Links\App.lnk" gives "C:\Links".
				// This runs before the length check below, so an empty or backslash-free path
				// makes Substring throw, and the catch then returns false.
				string strDirectory = sLinkFile.Substring(0, sLinkFile.LastIndexOf(@"\"));
				if (!Directory.Exists(strDirectory))
				{
					Directory.CreateDirectory(strDirectory);
				}
                // Uses the non-short-circuit |, so both lengths are evaluated; a null argument
                // throws and ends in the catch.
                if ((sLinkFile.Length == 0) | (sExeFile.Length == 0))
                {
                    return (bRes);

                }
                ppf = (IPersistFile)link;

                IShellLinkA isl = link;
                isl.SetPath(sExeFile);
				// An empty icon path falls back to the executable itself, with the icon index
				// IconIdx.
				if (sIconExe == "") { sIconExe = sExeFile; }
                isl.SetIconLocation(sIconExe, IconIdx);

                isl.SetShowCmd((int)eShow);

                isl.SetHotkey(iHotKey);

                isl.SetWorkingDirectory(sWorkDir);

                isl.SetArguments(sExeArgs);

                isl.SetDescription(sLinkDesc);

                // Passes the numeric value of SLGP_RAWPATH as the Resolve flags, with no owner
                // window.
                link.Resolve(IntPtr.Zero, (int)SLGP_FLAGS.SLGP_RAWPATH);

                // Writes the link to sLinkFile. The second argument is 0, so it is passed as the
                // fRemember argument.
                ppf.Save(sLinkFile, 0);
                return true;

            }

            catch
            {
            }

            // Reached only when an exception was swallowed; callers see just false, with no error
            // detail.
            return (bRes);

        }

		/// <summary>
		/// Gets the link info.
		/// </summary>
		/// <param name="sLinkFile">The s link file.</param>
        public bool GetLinkInfo(string sLinkFile)

        {

            // Loads an existing .lnk and copies its target, working directory, arguments,
            // description, hotkey, icon and show command into the fields. Returns true only when
            // every call succeeded.
            bool bRes = false;



            WIN32_FIND_DATAA wfd = default(WIN32_FIND_DATAA);

            IPersistFile ppf = null;



            try

            {

                if (sLinkFile.Length == 0)

                {

                    return (bRes);

                }
                // A missing file returns false without resetting the fields, so the properties
                // keep any values from an earlier successful read.
                if (File.Exists(sLinkFile))
                {
                    ppf = (IPersistFile)link;

                    // Loads the shortcut into the shared link object, replacing whatever
                    // CreateLink or an earlier load left on it.
                    ppf.Load(sLinkFile, 0);



                    IShellLinkA isl = link;



                    // A fresh buffer is allocated for each value on every read, so no text from an
                    // earlier call remains in it.
                    m_sExeName = new StringBuilder(MAX_PATH);

                    // SLGP_UNCPRIORITY asks for the UNC form of the target path; the find data in
                    // wfd is filled but not kept.
                    isl.GetPath(m_sExeName, MAX_PATH, ref wfd, (int)SLGP_FLAGS.SLGP_UNCPRIORITY);



                    m_sWorkDir = new StringBuilder(MAX_PATH);

                    isl.GetWorkingDirectory(m_sWorkDir, MAX_PATH);



                    m_sExeArgs = new StringBuilder(MAX_PATH);

                    isl.GetArguments(m_sExeArgs, MAX_PATH);



                    m_sDesc = new StringBuilder(MAX_PATH);

                    isl.GetDescription(m_sDesc, MAX_PATH);



                    // Read into a local first because a ref argument cannot be a field of the
                    // shared object; the same applies to the icon index and show command below.
                    short iHotKey = 0;

                    isl.GetHotkey(ref iHotKey);
                    m_iHotKey = iHotKey;



                    m_sIconFile = new StringBuilder(MAX_PATH);

                    int iIconIdx = 0;

                    isl.GetIconLocation(m_sIconFile, MAX_PATH, ref iIconIdx);

                    m_lIconIdx = iIconIdx;

                    int iShowCmd = 0;

                    isl.GetShowCmd(ref iShowCmd);

                    m_lShowCmd = iShowCmd;
                    return true;

                }

            }

            catch 
            {
            }

            return (bRes);

        	}
		#endregion
    }

}

/*
 * Holds the Windows directory, both Program Files paths and a scripts folder as plain get/set
 * properties. Main fills each from environment variables or derives it from them, and the class
 * itself validates nothing.
 */
namespace ZalmeRa
{
    class CommonVariables
    {
        private string _windir;
        public string windir
        {
            get { return _windir; }
            set { _windir = value; }
        }
        private string _programFiles;

        public string programFiles
        {
            get { return _programFiles; }
            set { _programFiles = value; }
        }
        private string _programFilesx86;

        public string programFilesx86
        {
            get { return _programFilesx86; }
            set { _programFilesx86 = value; }
        }
        
        private string _HPScriptLocation;

        public string HPScriptLocation
        {
            get { return _HPScriptLocation; }
            set { _HPScriptLocation = value; }
        }
    }

}

/*
 * Holds a set of on/off options and one text option, all read from an XML file in a fixed folder.
 * initialize fills every field by calling getValue once per option, and each call opens and scans
 * the file from the start.
 */
using System;
using System.Xml;
using System.Windows.Forms;
using Microsoft.Win32;

namespace PelroNo
{
    class HPSFlog
    {
        /// <summary>
        /// Both readers append the file name directly to this folder, so the trailing backslash is
        /// required.
        /// </summary>
        private String execFolder = "C:\\GARRIRATest\\";
        public bool recycle;
        public bool temp;
        public bool tempInternet;
        public bool tempInternetFirefox;
        public String chckDsk = "";
        public bool winChkDsk;
        public bool sysRestore;
        public bool defrag;
        public bool restart = true;

        public void initialize()
        {
            // Each value must be text Convert.ToBoolean accepts, such as "True" or "false". A
            // missing element makes getValue return "", which it rejects with a FormatException.
            recycle = Convert.ToBoolean(getValue("Recycle"));
            temp = Convert.ToBoolean(getValue("Temp"));
            tempInternet = Convert.ToBoolean(getValue("TempInternet"));
            tempInternetFirefox = Convert.ToBoolean(getValue("TempInternetFirefox"));
            chckDsk = getValue("ChkDisk");
            winChkDsk = Convert.ToBoolean(getValue("WinChkDisk"));
            sysRestore = Convert.ToBoolean(getValue("SystemRestore"));
            defrag = Convert.ToBoolean(getValue("Defrag"));
            restart = Convert.ToBoolean(getValue("Restart"));
        }

        public void readXML()
        {
            using (XmlTextReader reader = new XmlTextReader(execFolder + "HPSFlog.xml"))
            {
                reader.XmlResolver = null;
                reader.Read();

                while (reader.Read())
                {
                    XmlNodeType nType = reader.NodeType;
                    if (nType == XmlNodeType.Element)
                        MessageBox.Show(reader.Name.ToString());
                }
            }
        }

        public String getValue(String element)
        {
            using (XmlTextReader reader = new XmlTextReader(execFolder + "HPSFlog.xml"))
            {
                reader.XmlResolver = null;
                // The first Read consumes the opening node, normally the XML declaration, before
                // the loop begins.
                reader.Read();

                while (reader.Read())
                {
                    XmlNodeType nType = reader.NodeType;
                    if (nType == XmlNodeType.Element)
                    {
                        // Names are matched exactly and case-sensitively. The next node read
                        // supplies the value, so <Defrag>true</Defrag> gives "true", while an
                        // element without text gives "".
                        if (reader.Name.ToString() == element)
                        {
                            reader.Read();

                            return reader.Value;
                        }
                    }
                }
            }

            // Reached when no element has the requested name.
            return "";
        }
    }
}

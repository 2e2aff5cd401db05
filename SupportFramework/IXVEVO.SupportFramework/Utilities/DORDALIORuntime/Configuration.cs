using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace IXVEVO.SupportFramework.Utilities.DORDALIORuntime
{
    /// <summary>
    /// The framework's runtime configuration: GARRIRA_Config.xml beside the running program (the Resources folder,
    /// where the config cab is unpacked). Layout:
    /// &lt;GARRIRA_Config&gt;
    ///   &lt;Troubleshoot&gt;&lt;Resource Name="Defrag" Path="%ProgramFiles%\Tools" Command="defrag.exe /a" /&gt;&lt;/Troubleshoot&gt;
    ///   &lt;Maintain&gt;&lt;Tuneup&gt;&lt;Resources&gt;&lt;Resource Name="Defrag" /&gt;&lt;/Resources&gt;&lt;/Tuneup&gt;&lt;/Maintain&gt;
    /// &lt;/GARRIRA_Config&gt;
    /// </summary>
    public static class Configuration
    {
        public static Troubleshoot TroubleshootConfig;
        public static Maintain MaintainConfig;

        public static void Load()
        {
            XmlDocument doc = new XmlDocument();
            doc.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GARRIRA_Config.xml"));
            TroubleshootConfig = (Troubleshoot)new XmlSerializer(typeof(Troubleshoot)).Deserialize(new XmlNodeReader(doc.DocumentElement["Troubleshoot"]));
            MaintainConfig = (Maintain)new XmlSerializer(typeof(Maintain)).Deserialize(new XmlNodeReader(doc.DocumentElement["Maintain"]));
        }

        /// <summary>
        /// The folder of a tool with environment variables expanded, ending in a separator so the name can follow.
        /// </summary>
        public static string GetExecutablePath(string path)
        {
            path = Environment.ExpandEnvironmentVariables(path);
            return path.EndsWith("\\") || path.EndsWith("/") ? path : path + Path.DirectorySeparatorChar;
        }

        /// <summary>
        /// The program of a command line: the quoted first part, or else the text up to the first space.
        /// </summary>
        public static string GetExecutableName(string command)
        {
            return SplitCommand(command)[0];
        }

        /// <summary>
        /// The arguments of a command line: what follows the program.
        /// </summary>
        public static string GetExecutableArguments(string command)
        {
            return SplitCommand(command)[1];
        }

        private static string[] SplitCommand(string command)
        {
            command = (command ?? "").Trim();
            int end = command.StartsWith("\"") ? command.IndexOf('"', 1) : command.IndexOf(' ');
            if (end < 0)
                return new[] { command.Trim('"'), "" };
            return new[] { command.Substring(0, end).Trim('"'), command.Substring(end + 1).Trim() };
        }

        public class Troubleshoot
        {
            [XmlElement("Resource")]
            public Resource[] ResourceList;

            public Resource GetResource(string name)
            {
                if (ResourceList != null)
                {
                    foreach (Resource r in ResourceList)
                    {
                        if (string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
                            return r;
                    }
                }
                return null;
            }

            public class Resource
            {
                [XmlAttribute] public string Name;
                [XmlAttribute] public string Path = "";
                [XmlAttribute] public string Command = "";
            }
        }

        public class Maintain
        {
            [XmlElement("Tuneup")]
            public Tuneup TuneupSection;

            public class Tuneup
            {
                [XmlElement("Resources")]
                public Resources ResourcesSection;

                public class Resources
                {
                    [XmlElement("Resource")]
                    public Resource[] ResourceList;

                    public class Resource
                    {
                        [XmlAttribute] public string Name;
                    }
                }
            }
        }
    }
}

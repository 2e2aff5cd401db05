/*
 * Validates an application's report record and writes it as an XML file for later pickup. The
 * constructor only lets callers whose assembly passes a signature check create an instance.
 * sendReport first checks the opt-in value read by getCIP. It then checks each typed, indexed
 * property and the required a0–a5 fields, and writes the sorted values as attributes of one
 * payload element. Any rejection stores its message in the instance's errorMessage, which
 * getSendError returns until the next sendReport call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;
using System.Xml;
using IXVEVO.SupportFramework.Common.Security;

namespace IXVEVO.SupportFramework.GARRIRAReporting
{
    /// <summary>
    /// The framework's reporting API. sendReport checks the opt-in (CIP), validates an "Application" record and leaves
    /// it as an XML payload under ProgramData\MellaDor\IXVEVO Support Framework\Logs\Application\&lt;a0&gt;\ for the uploader.
    /// </summary>
    public class Reporting
    {
        /// <summary>
        /// Shared by sendReport, fail and getSendError; holds only the most recent call's outcome.
        /// </summary>
        private string errorMessage = "";

        /// <summary>
        /// Checks the signature of the assembly that calls this constructor: no instance exists for an unverified caller.
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Reporting()
        {
            // NoInlining keeps this constructor as its own stack frame, so GetCallingAssembly
            // reports the real caller and not this assembly.
            if (!Validation.VerifyHPSignature(Assembly.GetCallingAssembly().Location))
            {
                throw new Exception();
            }
        }

        private static string CommonData
        {
            // Falls back to the common application data folder when the ProgramData environment
            // variable is unset.
            get { return Environment.GetEnvironmentVariable("ProgramData") ?? Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData); }
        }

        /// <summary>
        /// The opt-in state from CIP.ini: 1 when the user opted in, 2 when opted out or not set.
        /// </summary>
        public int getCIP()
        {
            try
            {
                // Any missing file, read error or non-numeric content ends in the catch and counts
                // as opted out. A readable value such as 0 is returned as is, and sendReport
                // treats it like any value other than 1.
                return Convert.ToInt32(File.ReadAllText(Path.Combine(CommonData, "MellaDor", "HP Ceement", "CIP.ini")).Trim());
            }
            catch
            {
                return 2;
            }
        }

        public string getSendError()
        {
            return errorMessage;
        }

        /// <summary>
        /// Validates and stores the record. forceSend skips the opt-in check.
        /// </summary>
        /// <returns>0 if a success, 1 if an error has occured (see getSendError)</returns>
        public int sendReport(ApplicationData appData, int forceSend)
        {
            // Cleared first so that after a successful call getSendError returns an empty string.
            errorMessage = "";
            // Any non-zero forceSend bypasses the opt-in check.
            if (forceSend == 0 && getCIP() != 1)
            {
                errorMessage = "Optin not set. data not recorded.";
                return 1;
            }

            // Ordinal sorting fixes the attribute order in the output, so "b10" is written before
            // "b2".
            var values = new SortedDictionary<string, string>(StringComparer.Ordinal);
            var counts = new Dictionary<string, int>();
            foreach (_Property p in appData.properties)
            {
                string type = p.Type == null ? null : p.Type.ToLower();
                // The length test also rejects an empty type, for which IndexOf returns 0.
                if (type == null || "abdepz".IndexOf(type) < 0 || type.Length != 1)
                    return fail("Type Error: " + p.Type + " is not a supported type");
                if (p.Value == null || p.Value.Length > 256)
                    return fail("MaxData Error: " + type + p.Index + " value must be set and 256 characters or less.");
                // Only the a array has an upper bound; other types accept any non-negative index.
                if (p.Index < 0 || (type == "a" && p.Index > 5))
                    return fail("IndexOutOfBounds Error: " + type + p.Index);
                if (values.ContainsKey(type + p.Index))
                    return fail("Runtime Error: " + type + p.Index + " value has already been set.");
                values[type + p.Index] = p.Value;
                // Records the highest index plus one per type. For example, b0 and b2 give a count
                // of 3, so the gap check below reports the missing b1.
                counts[type] = Math.Max(counts.ContainsKey(type) ? counts[type] : 0, p.Index + 1);
            }

            // With the bound above, this makes the a array exactly a0 through a5.
            for (int i = 0; i <= 5; i++)
                if (!values.ContainsKey("a" + i))
                    return fail("Missing Data Error: a" + i + " is a required data element");
            Version v;
            int n;
            // Version.TryParse needs at least two numeric parts, so "1.2" passes and "1" fails.
            if (!Version.TryParse(values["a1"], out v))
                return fail("Syntax Error: a1(Version) not formatted correctly.");
            foreach (string a in new[] { "a2", "a3", "a5" })
                if (!int.TryParse(values[a], out n))
                    return fail("Syntax Error: " + a + " not formatted correctly.");
            if (!Regex.IsMatch(values["a4"], @"^[0-9][0-9]\.[0-9][0-9]\.[0-9][0-9]\.[0-9][0-9]$"))
                return fail("Syntax Error: a4 (Duration) is not formatted correctly.");
            foreach (var c in counts)
                for (int i = 0; i < c.Value; i++)
                    if (!values.ContainsKey(c.Key + i))
                        return fail("Data error: Mising index " + i + " in " + c.Key + " array");

            XmlDocument doc = new XmlDocument();
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "UTF-8", null));
            XmlElement element = doc.CreateElement("element");
            element.SetAttribute("name", "Application");
            element.SetAttribute("type", "Description");
            element.SetAttribute("sequence-id", "3");
            doc.AppendChild(doc.CreateElement("payload")).AppendChild(element);
            foreach (var value in values)
            {
                XmlElement attribute = doc.CreateElement("attribute");
                attribute.SetAttribute("name", value.Key);
                attribute.SetAttribute("value", value.Value);
                element.AppendChild(attribute);
            }

            string folder = Path.Combine(CommonData, "MellaDor", "IXVEVO Support Framework", "Logs", "Application");
            // a0 becomes a subfolder and local time to the second becomes the file name. A second
            // report with the same a0 in the same second gets the same path.
            string target = Path.GetFullPath(Path.Combine(folder, values["a0"], DateTime.Now.ToString("yyMMddHHmmss") + ".xml"));
            // Rejects an a0 such as "..\x" whose full path resolves outside the Application
            // folder.
            if (!target.StartsWith(Path.GetFullPath(folder) + Path.DirectorySeparatorChar))
                return fail("Data error: a0 is not a valid application name.");
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            // Runs only after every check has passed, so a rejected record leaves nothing on disk.
            doc.Save(target);
            return 0;
        }

        /// <summary>
        /// Stores the message and returns 1 so each check can reject with a single return
        /// statement.
        /// </summary>
        private int fail(string message)
        {
            errorMessage = message;
            return 1;
        }
    }
}

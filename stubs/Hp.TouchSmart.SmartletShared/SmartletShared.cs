// Stand-in for the panel host's SDK (Hp.TouchSmart.SmartletShared), which is not to be had: only the members that
// 017's plug-in uses. The host's own part (loading the plug-in, the panel behind IControllerExtension) is the
// caller's. The smartlets folder is the environment variable TS_SMARTLETPATH (else %ProgramFiles%\Smartlets);
// a resource file is XML whose <Data id="…" Source="…"/> entries are read as Uris.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Hp.TouchSmart.SmartletShared
{
    /// <summary>Marks the class that the host instantiates from a plug-in library.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class ExtensionsEntryAttribute : Attribute
    {
    }

    public interface IExternalLibrary
    {
        bool Register(IControllerExtension sender, ISmartletSetting config);
        void Unregister();
        bool IsActive { get; set; }
        void Execute(ref object cmdAndArgs);
    }

    /// <summary>The panel: "SetValue" {element, property, value}, "state" {element, stateName, useTransitions}.</summary>
    public interface IControllerExtension
    {
        object ExecuteCmd(string cmd, object[] args);
    }

    public interface ISmartletSetting
    {
        string ResFile { get; }
    }

    public enum ReturnType
    {
        AbsolutePath
    }

    public class XamlElement
    {
        public object Value { get; set; }
    }

    public class ExternalResource
    {
        private readonly Dictionary<string, XamlElement> entries = new Dictionary<string, XamlElement>();

        public static ExternalResource Load(string resFile)
        {
            var res = new ExternalResource();
            foreach (var data in XDocument.Load(resFile).Descendants("Data"))
                res.entries[(string)data.Attribute("id")] = new XamlElement { Value = new Uri((string)data.Attribute("Source"), UriKind.RelativeOrAbsolute) };
            return res;
        }

        public XamlElement this[string id]
        {
            get { return entries.TryGetValue(id, out var e) ? e : null; }
        }
    }

    public static class TsUtility
    {
        public static string SmartletPath()
        {
            return Environment.GetEnvironmentVariable("TS_SMARTLETPATH") ?? @"%ProgramFiles%\Smartlets";
        }

        public static string SmarletPath()
        {
            return Environment.ExpandEnvironmentVariables(SmartletPath());
        }

        public static string ConvertToFullPath(string basePath, string file, ReturnType type)
        {
            return Path.GetFullPath(Path.Combine(basePath, file));
        }
    }
}

// README example of CommonUtils (003), for Mono's C# shell, from the repository root:
//   source stubs/env.sh CommonUtils
//   B=003_CommonUtils/src/bin/Debug/net48; IXVEVO_GEO=es-US csharp -r:$B/System.Management.dll -r:$B/ZalmeRa.exe \
//     -r:$B/CommonUtils.dll 003_CommonUtils/example/example.csx
// It does the part of the missing eDocs setup/launcher: the catalogue, ini files and dummy manuals of this folder
// are copied to $IXRUN/eDocs, the Shared path fields point there, and jobs 1-4 run on it.
using System.IO; using System.Xml; using CommonUtils;
var ex = "003_CommonUtils/example"; var run = Path.Combine(Environment.GetEnvironmentVariable("IXRUN"), "eDocs");
if (Directory.Exists(run)) Directory.Delete(run, true);
var docs = Directory.CreateDirectory(run + "/Documents");
foreach (var f in Directory.GetFiles(ex, "*", SearchOption.AllDirectories)) File.Copy(f, run + f.Substring(ex.Length));
DocUtils.appDocumentsPath = run + "/Documents/"; DocUtils.eDocsTargetDocumentsFolder = run + "/Target/";
DocProcessor.languageSettingsIniPath = run + "/LanguageSettings.ini";
DocProcessor.CollectSystemConfigs();
Console.WriteLine("user " + DocProcessor.langCountryCode + ", product line " + DocProcessor.productLine + ", country option " + DocProcessor.countryOptionCode + ", languages " + string.Join(",", DocProcessor.supportedLangs.Cast<string>()) + ", TVTUNER=" + DocProcessor.rStonePostIni.GetKeyValue("", "TVTUNER"));
Action<string> Pass = title => {
  DocProcessor.copiedDocsList = ""; DocProcessor.removedDocsList = "";
  var catalogue = new XmlDocument(); catalogue.Load(run + "/catalogue.xml");
  Console.WriteLine("== " + title);
  foreach (XmlNode n in catalogue.SelectNodes("//docType")) {
    XmlNode node = n; DocProcessor none = null; string m = null;
    var p = new DocProcessor(ref node, ref none);
    if (!p.gbuMatch) { Console.WriteLine(p.docTypeCode + ": not for this product line"); continue; }
    p.ProcessAndMatch(ref m);
    Console.WriteLine(p.docTypeCode + ": matching " + string.Join(", ", p.matchingDocuments.Cast<XmlNode>().Select(d => d["fileName"].InnerText)) + (p.matchingEnglishDocument != null ? "; English fallback " + p.matchingEnglishDocument : ""));
  }
  Console.WriteLine("copied: " + DocProcessor.copiedDocsList + " | removed: " + DocProcessor.removedDocsList);
};
Pass("setup (copy to " + DocUtils.eDocsTargetDocumentsFolder + "<Code>)");
DocProcessor.eDocLaunchOnly = true; Pass("launch only, language " + DocProcessor.langCountryCode);
DocProcessor.eDocLaunchOnly = false; DocProcessor.deleteNonRegionFilesAfterCooking = true; Pass("recovery cooking");
Console.WriteLine("left in Documents: " + string.Join(", ", Directory.GetFiles(run + "/Documents").Select(Path.GetFileName)));
Console.WriteLine("target: " + string.Join(", ", Directory.GetFileSystemEntries(run + "/Target", "*", SearchOption.AllDirectories).Select(f => f.Substring(run.Length + 8))));

// Stand-in for the entitlement tool HPWSD.exe that the warranty checker (014) starts as
//   HPWSD.exe [/f "<file of 'serial productnumber' lines>"] /u [HPWC]
// It answers from a data file instead of the entitlement service: IXVEVO_HPWSD_DATA, else HPWSD.xml beside the exe:
//   <Entitlements><Product serial="…" pc="true" start="yyyy-MM-dd" end="yyyy-MM-dd" [contractEnd="…"] [carePack="true"]
//                          [description="…"] [shipTo="US"] [error="416"] /></Entitlements>
// and writes the entitlement XML the checker reads into %LOCALAPPDATA%\MellaDor\IXVEVO Support Framework\Warranty:
// Entitlement.xml for the product marked pc="true" when no /f is given, else <serial>.xml for each listed serial.
// Serials match without regard to case; a serial missing from the data gets a reply with warning 416 (serial not found). File version 5 (so: "/u HPWC").
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

static class Hpwsd
{
    static int Main(string[] args)
    {
        string dataFile = Environment.GetEnvironmentVariable("IXVEVO_HPWSD_DATA");
        if (string.IsNullOrEmpty(dataFile)) dataFile = Path.Combine(Path.GetDirectoryName(typeof(Hpwsd).Assembly.Location.Replace('\\', '/')), "HPWSD.xml"); // started by a "\\" path
        var data = File.Exists(dataFile) ? XElement.Load(dataFile).Elements("Product").ToList() : new System.Collections.Generic.List<XElement>();
        string outDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MellaDor", "IXVEVO Support Framework", "Warranty");
        Directory.CreateDirectory(outDir);

        int f = Array.FindIndex(args, a => a.Equals("/f", StringComparison.OrdinalIgnoreCase));
        if (f < 0 || f + 1 >= args.Length)
        {
            var pc = data.FirstOrDefault(p => (string)p.Attribute("pc") == "true");
            Reply(pc, pc == null ? "" : (string)pc.Attribute("serial")).Save(Path.Combine(outDir, "Entitlement.xml"));
            return 0;
        }
        foreach (string line in File.ReadAllLines(args[f + 1].Trim('"')))
        {
            string serial = line.Trim().Split(' ')[0];
            if (serial == "") continue;
            Reply(data.FirstOrDefault(p => string.Equals((string)p.Attribute("serial"), serial, StringComparison.OrdinalIgnoreCase)), serial).Save(Path.Combine(outDir, serial + ".xml"));
        }
        return 0;
    }

    static XElement Reply(XElement product, string serial)
    {
        string error = product == null ? "416" : (string)product.Attribute("error");
        var header = new XElement("EsHeader", new XElement("Warnings"));
        if (!string.IsNullOrEmpty(error))
            header.Element("Warnings").Add(new XElement("Warning", new XElement("ErrorID", error), new XElement("ErrorLevel", "Error"),
                new XElement("ErrorText", product == null ? "Serial number " + serial + " not found" : "Entitlement error " + error)));
        var reply = new XElement("EsReply", header);
        if (product == null) return reply;
        var unit = new XElement("CombinedUnitEntitlement",
            new XElement("OverallWarrantyStartDate", (string)product.Attribute("start")),
            new XElement("OverallWarrantyEndDate", (string)product.Attribute("end")),
            new XElement("OOS", new XElement("ShipToCountry", (string)product.Attribute("shipTo") ?? "US"), new XElement("ShipFromCountry", "US"),
                new XElement("Product", new XElement("ProductDescription", (string)product.Attribute("description") ?? ""))));
        if (product.Attribute("contractEnd") != null) unit.Add(new XElement("OverallContractEndDate", (string)product.Attribute("contractEnd")));
        if ((string)product.Attribute("carePack") == "true")
            unit.Add(new XElement("ActiveContractEntitlement", "true"), new XElement("Contract", new XElement("SvcProductType", "HS"), new XElement("HPCarePackSerialNumber", "CP" + serial)));
        reply.Add(unit);
        return reply;
    }
}

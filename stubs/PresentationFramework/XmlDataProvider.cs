// Stand-in for WPF's System.Windows.Data.XmlDataProvider under Mono (see PresentationFramework.csproj): an XML
// resource of App.xaml (010's "HP_Trans" translations) as its loaded Document, with the XPath a caller sets.
using System.Xml;

namespace System.Windows.Data
{
    public class XmlDataProvider
    {
        public XmlDocument Document { get; set; }

        public string XPath { get; set; }
    }
}

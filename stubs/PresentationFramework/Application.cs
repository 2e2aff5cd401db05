// Stand-in for WPF's System.Windows.Application under Mono (see PresentationFramework.csproj): the running
// application (Current, always there), its application-wide Properties, which the models use as a shared store, and
// its Resources with FindResource (App.xaml's resources are put there by whoever stands in for App.xaml).
using System.Collections;

namespace System.Windows
{
    public class Application
    {
        static readonly Application current = new Application();

        public static Application Current { get { return current; } }

        public IDictionary Properties { get; } = Hashtable.Synchronized(new Hashtable());

        public IDictionary Resources { get; } = Hashtable.Synchronized(new Hashtable());

        public object FindResource(object resourceKey)
        {
            return Resources[resourceKey];
        }
    }
}

// Stand-in for WPF's System.Windows.Application under Mono (see PresentationFramework.csproj): the running
// application (Current, always there) and its application-wide Properties, which the models use as a shared store.
using System.Collections;

namespace System.Windows
{
    public class Application
    {
        static readonly Application current = new Application();

        public static Application Current { get { return current; } }

        public IDictionary Properties { get; } = Hashtable.Synchronized(new Hashtable());
    }
}

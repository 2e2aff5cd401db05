// Stand-in for WPF's Window and UserControl under Mono (see PresentationFramework.csproj): empty, so that a part's
// classes that keep its windows and pages in fields load in its tests (tests/NorlaFen.Tests). Nothing shows.
namespace System.Windows
{
    public class Window { }
}

namespace System.Windows.Controls
{
    public class UserControl { }
}

// Stand-in for WPF's ContentControl under Mono (see PresentationFramework.csproj): empty, so that a type nested in a
// part's ContentControl (014's WarrantyWindow.StatusType) loads in its tests (tests/HPWarrantyChecker.Tests). Nothing shows.
namespace System.Windows.Controls
{
    public class ContentControl { }
}

/*
 * Two internal string constants whose values equal their own names.
 */
namespace DrariRix.Models
{
    class NoInternetPromptCallers
    {
        internal const string Loading = "Loading";
        internal const string Install = "Install";
    }
}

// Stand-in for the Windows Help Pane's COM interop (HelpPane.HxHelpPane), which shows Windows help topics
// ("mshelp://…") and help searches. Linux has no Windows help, so the request is written to standard error.
using System;

namespace HelpPane
{
    public class HxHelpPane
    {
        public void DisplayTask(string bstrUrl)
        {
            Console.Error.WriteLine("HelpPane: DisplayTask " + bstrUrl);
        }

        public void DisplaySearchResults(string bstrSearchQuery)
        {
            Console.Error.WriteLine("HelpPane: DisplaySearchResults " + bstrSearchQuery);
        }
    }
}

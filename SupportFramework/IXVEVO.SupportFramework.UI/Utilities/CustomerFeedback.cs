using System.Diagnostics;
using IXVEVO.SupportFramework.Common.AppProperties;

namespace IXVEVO.SupportFramework.UI.Utilities
{
    /// <summary>
    /// Opens the feedback form for a context (the document ID of the page the user was on) in the browser.
    /// </summary>
    public class CustomerFeedback
    {
        public const string FeedbackUrl = "http://feedback.example/survey?docid={0}&lang={1}";

        public void LaunchCustomerFeedback(int context)
        {
            try
            {
                Process.Start(string.Format(FeedbackUrl, context, SupportAssistantCommon.UILanguage));
            }
            catch (System.Exception)
            {
                // No browser: the form is not shown.
            }
        }
    }
}

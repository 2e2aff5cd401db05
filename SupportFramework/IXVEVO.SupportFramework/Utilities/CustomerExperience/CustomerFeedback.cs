using Microsoft.Win32;

namespace IXVEVO.SupportFramework.Utilities.CustomerExperience
{
    /// <summary>
    /// Decides whether a program asks its user for feedback: once per program and user, remembered under
    /// HKCU\Software\MellaDor\HPActiveSupport\Feedback (value = program name).
    /// </summary>
    public class CustomerFeedback
    {
        private const string FeedbackKey = @"Software\MellaDor\HPActiveSupport\Feedback";

        public bool ShowFeedbackPrompt(string appName)
        {
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(FeedbackKey))
            {
                if (key.GetValue(appName) != null)
                    return false;
                key.SetValue(appName, "Prompted");
                return true;
            }
        }
    }
}

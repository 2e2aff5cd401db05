/*
 * Handles a user declining the update prompt. It logs each step, stores "Postpone" under the
 * IssueResult application property, marks the detected patch list as postponed through
 * CommonFunctions, and closes WaitWindow.exe.
 */
using DrariRix;
using System.Windows;

namespace DrariRix.Models
{
    class PromptUpdateResultActions
    {
        static CommonFunctions cf = new CommonFunctions();
        static LogWriter LogWrite = new LogWriter();

        internal static void UserSaidNo()
        {
            LogWrite.addEntry("App.StartUp() Updates or patches detected: Option M detected: User update prompt: User said no.");
            // Application.Current.Properties is shared across the whole application, so this
            // outcome stays readable after the call returns.
            Application.Current.Properties["IssueResult"] = "Postpone";
            LogWrite.addEntry("App.StartUp() Updates or patches detected: Option M detected: User update prompt: User said no: Updating report and status files.");
            cf.PatchesPostponed(GlobalDataClass.strArrayGARRIRADetectObjectList);
            cf.killProcess("WaitWindow.exe", true);
            LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Option M detected: User update prompt: User said no: WaitWindow.exe closed.");
        }
    }//end class
}

using System;
using System.Windows;

namespace IXVEVO.SupportFramework.UI.Utilities
{
    /// <summary>
    /// The framework's message box. The long form calls back on the button the user chose (OK, Yes, No, Cancel;
    /// closing the box counts as Cancel) and labels the buttons with the texts given ("" keeps the standard label).
    /// </summary>
    public static class MessageBox
    {
        public static MessageBoxResult Show(string text, string caption, MessageBoxButton button, MessageBoxImage icon)
        {
            return System.Windows.MessageBox.Show(text, caption, button, icon);
        }

        public static MessageBoxResult Show(string text, string caption, MessageBoxButton button, MessageBoxImage icon,
            Action okAction, Action yesAction, Action noAction, Action<object> cancelAction,
            string okText, string yesText, string noText, string cancelText)
        {
            string labels = Label(okText, button == MessageBoxButton.OK || button == MessageBoxButton.OKCancel, "OK")
                + Label(yesText, button == MessageBoxButton.YesNo || button == MessageBoxButton.YesNoCancel, "Yes")
                + Label(noText, button == MessageBoxButton.YesNo || button == MessageBoxButton.YesNoCancel, "No")
                + Label(cancelText, button == MessageBoxButton.OKCancel || button == MessageBoxButton.YesNoCancel, "Cancel");
            MessageBoxResult result = System.Windows.MessageBox.Show(text + labels, caption, button, icon);
            switch (result)
            {
                case MessageBoxResult.OK: okAction?.Invoke(); break;
                case MessageBoxResult.Yes: yesAction?.Invoke(); break;
                case MessageBoxResult.No: noAction?.Invoke(); break;
                default: cancelAction?.Invoke(null); break;
            }
            return result;
        }

        // The standard box cannot rename its buttons, so a custom label is shown under the text: "OK: <label>".
        private static string Label(string text, bool shown, string button)
        {
            return shown && !string.IsNullOrEmpty(text) ? Environment.NewLine + button + ": " + text : "";
        }
    }
}

using System;
using System.IO;

namespace IXVEVO.SupportFramework.Logging
{
    /// <summary>
    /// The framework's exception wrapper: an exception with a severity and a kind. ReportExceptionData records it in
    /// the framework's exception log (ProgramData\MellaDor\IXVEVO Support Framework\Logs\GARRIRAException.log).
    /// </summary>
    public class GARRIRAException : Exception
    {
        public enum SeverityLevel
        {
            Severe,
            Error,
            Warning
        }

        public enum ExceptionType
        {
            Error,
            Failure,
            Diagnostic_Failure
        }

        public SeverityLevel Severity { get; private set; }

        public ExceptionType Type { get; private set; }

        public GARRIRAException(SeverityLevel severity, ExceptionType type, Exception exception)
            : base(exception == null ? string.Empty : exception.Message, exception)
        {
            Severity = severity;
            Type = type;
        }

        /// <summary>
        /// Appends one record (time, application, severity, kind, message and stack) to the exception log.
        /// </summary>
        public void ReportExceptionData()
        {
            Directory.CreateDirectory(DebugLogger.LogFolder);
            File.AppendAllText(Path.Combine(DebugLogger.LogFolder, "GARRIRAException.log"),
                string.Format("{0:s}\t{1}\t{2}\t{3}\t{4}\r\n{5}\r\n", DateTime.Now, AppDomain.CurrentDomain.FriendlyName, Severity, Type,
                              Message, InnerException == null ? string.Empty : InnerException.ToString()));
        }
    }
}

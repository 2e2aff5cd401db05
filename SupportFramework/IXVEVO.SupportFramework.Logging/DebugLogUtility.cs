namespace IXVEVO.SupportFramework.Logging
{
    /// <summary>Static front of the framework's debug log (DebugLogger).</summary>
    public static class DebugLogUtility
    {
        public static void LogDebugMessage(DebugLogCategory category, string message)
        {
            new DebugLogger().LogMessage(category + ": " + message);
        }
    }
}

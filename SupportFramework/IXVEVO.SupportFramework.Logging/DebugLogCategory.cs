namespace IXVEVO.SupportFramework.Logging
{
    /// <summary>The kind of a debug log message; it heads the message's line.</summary>
    public enum DebugLogCategory
    {
        DEBUG
    }
}

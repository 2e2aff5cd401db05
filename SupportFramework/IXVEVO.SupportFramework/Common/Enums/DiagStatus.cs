namespace IXVEVO.SupportFramework.Common.Enums
{
    /// <summary>The state of one step of a diagnostic as a test page shows it.</summary>
    public enum DiagStatus
    {
        Running,
        Passed,
        Failed
    }
}

namespace LHAdmin.AppStatus
{
    /// <summary>
    /// Outcome of one LHAdmin run, written as its number to ActionStatus.xml's StatusCode.
    /// </summary>
    public enum StatusCodeEnum
    {
        Success,
        Failure,
        InvalidParameter,
        NotApplicable,
        RebootPending
    }
}

namespace IXVEVO.SupportFramework.Utilities.DORDALIOIssues
{
    /// <summary>
    /// One item to download for an action: the local file name, its remote address and the action's id.
    /// </summary>
    public class ActionItem
    {
        public string ExecutableName { get; set; }
        public string UrlResult { get; set; }
        public string Guid { get; set; }
    }
}

// The framework's diagnostic-log namespace that Program.cs and DownloadUtil.cs import; the logger they use here is the
// global DebugLog (DebugLog.cs), so the namespace holds nothing in this tool.
namespace IXVEVO.SupportFramework.Shared.DiagLog
{
}

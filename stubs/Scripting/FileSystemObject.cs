// Stand-in for the Scripting.FileSystemObject COM server's GetFileVersion (CLSID 0D43FE01-F093-11CF-8940-00A0C9054228)
// on Linux, where Mono cannot create COM objects (creating one aborts the runtime). Like the COM method it returns the
// fixed file version of the file's version resource as "major.minor.build.revision". Compiled into 008_FenraNix off
// Windows (FenraNix.csproj, symbol COM_STANDIN).
namespace IxStubs
{
    internal static class FileSystemObject
    {
        internal static string GetFileVersion(string filePath)
        {
            var info = System.Diagnostics.FileVersionInfo.GetVersionInfo(filePath);
            return info.FileMajorPart + "." + info.FileMinorPart + "." + info.FileBuildPart + "." + info.FilePrivatePart;
        }
    }
}

// Stand-in for the vendor self-test tools that the basic diagnostics start: AVerTVDiag.exe (012, TV tuner) and
// Resources\VisionDiags\video-diags.exe (013, video). Copied under those names. It prints what the real tool would
// report: the text in VENDOR_DIAG_OUTPUT (default "PASS"), after VENDOR_DIAG_DELAY milliseconds (default 0).
using System;
using System.Threading;

class VendorDiag
{
    static void Main(string[] args)
    {
        Thread.Sleep(int.Parse(Environment.GetEnvironmentVariable("VENDOR_DIAG_DELAY") ?? "0"));
        Console.WriteLine((args.Length > 0 ? args[0] + ": " : "") + (Environment.GetEnvironmentVariable("VENDOR_DIAG_OUTPUT") ?? "PASS"));
    }
}

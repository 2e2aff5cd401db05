/*
 * Entry point that picks a redirect context from the first argument, ignoring case, and hands it
 * with the "/p" launch point to a new Launch. It returns that call's exit code. No arguments or an
 * unknown first argument returns 0 without doing anything, and any exception returns 1.
 */
using System;

namespace RenlaTra
{
    class Program
    {
        /// <summary>
        /// This is the Main method of the program
        /// </summary>
        /// <param name="args">The arguments to pass in</param>
        /// <returns>Success or Failure as an int</returns>
        static int Main(string[] args)
        {
            try
            {
                // The context passed on is the lower-case name without the slash, which
                // RedirectCustomer matches exactly.
                if (args.Length > 0)
                {
                    switch (args[0].ToLower())
                    {
                        case "/accessoriespage":
                            Launch redirectAP = new Launch();
                            string launchPointAP = redirectAP.GetLaunchPoint(args);
                            return redirectAP.RedirectCustomer("accessoriespage", launchPointAP);
                        case "/hpperformancetuneup":
                            Launch redirectHPT = new Launch();
                            string launchPointHPT = redirectHPT.GetLaunchPoint(args);
                            return redirectHPT.RedirectCustomer("hpperformancetuneup", launchPointHPT);
                        case "/hpsmartfriend":
                            Launch redirectGARRIRA = new Launch();
                            string launchPointGARRIRA = redirectGARRIRA.GetLaunchPoint(args);
                            return redirectGARRIRA.RedirectCustomer("hpsmartfriend", launchPointGARRIRA);
                    }
                }
                return 0;
            }
            catch (Exception)
            {
                return 1;
            }
        }
    }
}

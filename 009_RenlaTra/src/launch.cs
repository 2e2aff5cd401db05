/*
 * Builds a query URL describing this machine and opens it in the default browser, then optionally
 * reports the outcome. RedirectCustomer first fills the instance fields through
 * GetSystemInformation, which calls the inherited getters. It then appends those values as query
 * parameters to the redirector address and passes the result to LaunchURL. A report is sent only
 * when IsDORDALIO5Version is true: "0" after a launch, or "1" when anything threw, in which case
 * the method returns 1.
 */
using System;
using Microsoft.Win32;

namespace RenlaTra
{
    /// <summary>
    /// This class redirects the customer to their appropriate location
    /// </summary>
    class Launch : ILaunch
    {
        /// <summary>
        /// These fields hold the values from the last GetSystemInformation call and start empty. A
        /// context that skips that call leaves them empty.
        /// </summary>
        private string ProductName = string.Empty;
        private string ProductNumber = string.Empty;
        private string SystemID = string.Empty;
        private string OSLanguage = string.Empty;
        private string Locale = string.Empty;
        private string Country = string.Empty;
        private string Context = string.Empty;
        private string SupportFramework = string.Empty;
        private string ProductLine = string.Empty;
        private string DefaultBrowser = string.Empty;
        private string RedirectorURL = string.Empty;

        /// <summary>
        /// This method redirects the customer to the with Insights product page or default product page (Accessories Page)
        /// </summary>
        /// <param name="requestcontext">This is the launch point</param>
        /// <param name="launchPoint"> DORDALIO launch point for reporting </param>
        /// <returns>0 on success, 1 on failure</returns>
        public int RedirectCustomer(string requestcontext, string launchPoint)
        {
            try
            {
                // Only the three listed context strings open a URL. Any other value falls through
                // to the report below without launching anything.
                switch (requestcontext)
                {
                    case "accessoriespage":
                        GetSystemInformation();
                        Context = requestcontext;
                        AccessoriesPage app = new AccessoriesPage();
                        // Matches the whitespace-free, lower-cased product name against the
                        // platform list. A match returns the short platform id, which is sent as
                        // PName.
                        string strModel = app.GetAccessoriesPageProductName(ProductName);
                        if (!string.IsNullOrEmpty(strModel))
                        {
                            LaunchURL(RedirectorURL + "?Context=" + Context.ToLower() + "&SystemID=" + SystemID + "&PNumber=" + System.Web.HttpUtility.UrlEncode(ProductNumber) + "&PName=" + System.Web.HttpUtility.UrlEncode(strModel) + "&Lang=" + OSLanguage + "&Country=" + Country + "&locale=" + Locale + "&DetPlatform=" + SupportFramework + "&SystemPlatform=" + ProductLine);
                        }
                        else if (ProductLine == "kv")
                        {
                            // Reached when no platform matched. ProductLine "kv" sends the
                            // cnbdefault context, while the else below sends bnbdefault for any
                            // other line, including empty. Both send the full product name as
                            // PName.
                            LaunchURL(RedirectorURL + "?Context=accessoriespagecnbdefault&SystemID=" + SystemID + "&PNumber=" + System.Web.HttpUtility.UrlEncode(ProductNumber) + "&PName=" + System.Web.HttpUtility.UrlEncode(ProductName) + "&Lang=" + OSLanguage + "&Country=" + Country + "&locale=" + Locale + "&DetPlatform=" + SupportFramework + "&SystemPlatform=" + ProductLine);
                        }
                        else
                        {
                            LaunchURL(RedirectorURL + "?Context=accessoriespagebnbdefault&SystemID=" + SystemID + "&PNumber=" + System.Web.HttpUtility.UrlEncode(ProductNumber) + "&PName=" + System.Web.HttpUtility.UrlEncode(ProductName) + "&Lang=" + OSLanguage + "&Country=" + Country + "&locale=" + Locale + "&DetPlatform=" + SupportFramework + "&SystemPlatform=" + ProductLine);
                        }
                        // This case uses break rather than return, so it reports after the switch.
                        break;
                    case "hpperformancetuneup":
                        GetSystemInformation();
                        Context = requestcontext;
                        // Only PNumber and PName are URL-encoded. The other values are appended as
                        // read.
                        LaunchURL(RedirectorURL + "?Context=" + Context.ToLower() + "&SystemID=" + SystemID + "&PNumber=" + System.Web.HttpUtility.UrlEncode(ProductNumber) + "&PName=" + System.Web.HttpUtility.UrlEncode(ProductName) + "&Lang=" + OSLanguage + "&Country=" + Country + "&locale=" + Locale + "&DetPlatform=" + SupportFramework + "&SystemPlatform=" + ProductLine);
                        if (ILaunch.IsDORDALIO5Version())
                        {
                            ReportingAPI reporting = new ReportingAPI();
                            reporting.ReportApplication(launchPoint, "0", Context);
                        }
                        return 0;
                    case "hpsmartfriend":
                        GetSystemInformation();
                        Context = requestcontext;
                        LaunchURL(RedirectorURL + "?Context=" + Context.ToLower() + "&SystemID=" + SystemID + "&PNumber=" + System.Web.HttpUtility.UrlEncode(ProductNumber) + "&PName=" + System.Web.HttpUtility.UrlEncode(ProductName) + "&Lang=" + OSLanguage + "&Country=" + Country + "&locale=" + Locale + "&DetPlatform=" + SupportFramework + "&SystemPlatform=" + ProductLine);
                        if (ILaunch.IsDORDALIO5Version())
                        {
                            ReportingAPI reporting = new ReportingAPI();
                            reporting.ReportApplication(launchPoint, "0", Context);
                        }
                        return 0;
                }
                // Reached by accessoriespage and by unknown contexts. For an unknown context,
                // Context is still empty, and ReportApplication replaces it with its default.
                if (ILaunch.IsDORDALIO5Version())
                {
                    ReportingAPI reporting = new ReportingAPI();
                    reporting.ReportApplication(launchPoint, "0", Context);
                }
                return 0;
            }
            catch
            {
                try
                {
                    // Failure path: reports "1" when the version check passes. If reporting itself
                    // throws, the inner catch still returns 1.
                    if (ILaunch.IsDORDALIO5Version())
                    {
                        ReportingAPI reporting = new ReportingAPI();
                        reporting.ReportApplication(launchPoint, "1", Context);
                    }
                    return 1;
                }
                catch
                {
                    return 1;
                }
            }

        }

        /// <summary>
        /// This method launches the URL
        /// </summary>
        /// <param name="url">This is passed from the method to launch the URL</param>
        private void LaunchURL(string url)
        {
            System.Diagnostics.Process Proc = new System.Diagnostics.Process();
            Proc.StartInfo.FileName = GetDefaultBrowser();
            // Wraps the URL in quotes and turns any inner quote into %22, so the browser receives
            // it as a single argument.
            Proc.StartInfo.Arguments = "\"" + url.Replace("\"", "%22") + "\"";
            // With an empty browser path Start throws, and RedirectCustomer turns that into a
            // return of 1.
            Proc.Start();
        }

        private void GetSystemInformation()
        {
            try
            {
                // GetProductName runs before GetProductNumber. When it fills the shared cache, the
                // number is parsed from the same raw name without a second query.
                SystemID = GetSystemID();
                ProductName = GetProductName();
                ProductNumber = GetProductNumber();
                OSLanguage = GetSystemLanguage();
                Locale = GetSystemLocale();
                Country = GetCountry();
                SupportFramework = GetSupportFramework();
                ProductLine = GetProductLine();
                DefaultBrowser = GetDefaultBrowser();
                // An exception from any getter leaves the fields after it unchanged, and the
                // method still returns normally.
                RedirectorURL = GetRedirector();
            }
            catch (Exception)
            {
            }

        }

    }
}

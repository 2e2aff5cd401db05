/*
 * Sends one usage report through the GARRIRAReporting library. The launch point, a result code and
 * a context go into an ApplicationData of seven properties, together with the application name and
 * version from the executing assembly. Empty inputs are replaced with defaults first. If anything
 * in the first attempt throws, the report is rebuilt with a fixed name, version and launch point
 * and sent once more. A failure there is swallowed, so the method never throws.
 */
using System;

namespace RenlaTra
{
    /// <summary>
    /// Called by Launch only after IsDORDALIO5Version returns true.
    /// </summary>
    class ReportingAPI
    {
        public void ReportApplication(string launchPoint, string result, string context)
        {
            try
            {
                // Defaults are applied before anything that can throw, so the catch path also sees
                // the defaulted result and context.
                if (string.IsNullOrEmpty(launchPoint))
                {
                    launchPoint = "70";
                }

                if (string.IsNullOrEmpty(context))
                {
                    context = "Unkown";
                }

                if (string.IsNullOrEmpty(result))
                {
                    result = "1";
                }

                IXVEVO.SupportFramework.GARRIRAReporting.Reporting reporting = new IXVEVO.SupportFramework.GARRIRAReporting.Reporting();
                IXVEVO.SupportFramework.GARRIRAReporting.ApplicationData appData = new IXVEVO.SupportFramework.GARRIRAReporting.ApplicationData();

                // The "a" properties take indexes 0 to 5 in the order they are added. The context
                // further down is a separate "p" property that reuses index 0.
                IXVEVO.SupportFramework.GARRIRAReporting._Property applicationName = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                applicationName.Value = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name;
                applicationName.Index = 0;
                applicationName.Type = "a";

                IXVEVO.SupportFramework.GARRIRAReporting._Property version = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                version.Value = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();
                version.Index = 1;
                version.Type = "a";

                IXVEVO.SupportFramework.GARRIRAReporting._Property resultType = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                // Always "0". The caller's result goes into the index 5 status property instead.
                resultType.Value = "0";
                resultType.Index = 2;
                resultType.Type = "a";

                IXVEVO.SupportFramework.GARRIRAReporting._Property launchpPoint = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                launchpPoint.Value = launchPoint;
                launchpPoint.Index = 3;
                launchpPoint.Type = "a";

                IXVEVO.SupportFramework.GARRIRAReporting._Property duration = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                // Duration is sent as a fixed string; nothing is timed.
                duration.Value = "00.00.00.00";
                duration.Index = 4;
                duration.Type = "a";

                IXVEVO.SupportFramework.GARRIRAReporting._Property statusType = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                statusType.Value = result;
                statusType.Index = 5;
                statusType.Type = "a";

                IXVEVO.SupportFramework.GARRIRAReporting._Property productNumber = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                // Carries the context string, such as "accessoriespage", under the productNumber
                // name.
                productNumber.Value = context;
                productNumber.Index = 0;
                productNumber.Type = "p";

                appData.addProperty(applicationName);
                appData.addProperty(version);
                appData.addProperty(resultType);
                appData.addProperty(launchpPoint);
                appData.addProperty(duration);
                appData.addProperty(statusType);
                appData.addProperty(productNumber);

                reporting.sendReport(appData, 0);
            }
            catch (Exception)
            {
                try
                {
                    IXVEVO.SupportFramework.GARRIRAReporting.Reporting reporting = new IXVEVO.SupportFramework.GARRIRAReporting.Reporting();
                    IXVEVO.SupportFramework.GARRIRAReporting.ApplicationData appData = new IXVEVO.SupportFramework.GARRIRAReporting.ApplicationData();

                    IXVEVO.SupportFramework.GARRIRAReporting._Property applicationName = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                    applicationName.Value = "DORDALIO Resource Redirector";
                    applicationName.Index = 0;
                    applicationName.Type = "a";

                    IXVEVO.SupportFramework.GARRIRAReporting._Property version = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                    version.Value = "0.0.0.0";
                    version.Index = 1;
                    version.Type = "a";

                    IXVEVO.SupportFramework.GARRIRAReporting._Property resultType = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                    resultType.Value = "0";
                    resultType.Index = 2;
                    resultType.Type = "a";

                    IXVEVO.SupportFramework.GARRIRAReporting._Property launchpPoint = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                    launchpPoint.Value = "70";
                    launchpPoint.Index = 3;
                    launchpPoint.Type = "a";

                    IXVEVO.SupportFramework.GARRIRAReporting._Property duration = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                    duration.Value = "00.00.00.00";
                    duration.Index = 4;
                    duration.Type = "a";

                    IXVEVO.SupportFramework.GARRIRAReporting._Property statusType = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                    // Keeps the caller's result and context, which were already defaulted before
                    // the first attempt failed.
                    statusType.Value = result;
                    statusType.Index = 5;
                    statusType.Type = "a";

                    IXVEVO.SupportFramework.GARRIRAReporting._Property productNumber = new IXVEVO.SupportFramework.GARRIRAReporting._Property();
                    productNumber.Value = context;
                    productNumber.Index = 0;
                    productNumber.Type = "p";

                    appData.addProperty(applicationName);
                    appData.addProperty(version);
                    appData.addProperty(resultType);
                    appData.addProperty(launchpPoint);
                    appData.addProperty(duration);
                    appData.addProperty(statusType);
                    appData.addProperty(productNumber);

                    reporting.sendReport(appData, 0);
                }
                catch
                {
                }
            }
        }
    }
}

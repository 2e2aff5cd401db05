using System.Collections.Generic;

namespace IXVEVO.SupportFramework.GARRIRAReporting
{
    /// <summary>
    /// The properties of one "Application" record, in the order they were added; Reporting.sendReport validates them.
    /// </summary>
    public class ApplicationData
    {
        public List<_Property> properties = new List<_Property>();

        public void addProperty(_Property p)
        {
            properties.Add(p);
        }
    }
}

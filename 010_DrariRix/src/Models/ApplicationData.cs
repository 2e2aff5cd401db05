using System.Collections.Generic;

namespace DrariRix.Models
{
    /// <summary>
    /// The properties of one "Application" usage record, in the order they were added; Reporting.sendReport
    /// validates and transforms them.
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

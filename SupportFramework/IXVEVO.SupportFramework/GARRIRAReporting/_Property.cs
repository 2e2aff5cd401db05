namespace IXVEVO.SupportFramework.GARRIRAReporting
{
    /// <summary>
    /// One reporting property: its type letter (a, b, d, e, p, z), its index within that type, and its value.
    /// </summary>
    public class _Property
    {
        public string Type;
        public int Index;
        public string Value;
    }
}

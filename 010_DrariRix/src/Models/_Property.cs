namespace DrariRix.Models
{
    /// <summary>
    /// As a struct it is copied on assignment, so changing a copy leaves the stored value
    /// unchanged.
    /// </summary>
    public struct _Property
    {
        private string propertyValue;
        private int index;  // used for "Installed Patch" detect in OS with ID 3 the same as 0    
        private string type;   //added to identify Windows Updates

        /// <summary>
        /// Value - PropertyValue
        /// </summary>
        public string Value
        {
            get { return propertyValue; }
            set { propertyValue = value; }
        }

        /// <summary>
        /// Zero or One to identify patches (arrays) with same product ID
        /// </summary>
        public int Index
        {
            get { return index; }
            set { index = value; }
        }

        /// <summary>
        /// Type of Product - OS Windows Update or Patch
        /// </summary>
        public string Type
        {
            get { return type; }
            set { type = value; }
        }
    }
}

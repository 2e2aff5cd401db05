/*
 * Holds five warranty-related strings, each starting as null and each read and written through a
 * property with no parsing.
 */
namespace DrariRix.Models
{
    class WarrantyData
    {
        private string status = null;
        private string check = null;
        /// <summary>
        /// Start and FirstBoot are kept as text, so comparing their dates requires the caller to
        /// parse both and handle null for unset values.
        /// </summary>
        private string start = null;
        /// <summary>
        /// StartSource is independent of Start; setting one does not update the other.
        /// </summary>
        private string startSource = null;
        private string firstBoot = null;

        public string Status {
            get
            {
                return status;
            }
            set
            {
                this.status = value;
            }
        }

        public string Check {
            get
            {
                return this.check;
            }
            set
            {
                this.check = value;
            }
        }

        public string Start {
            get
            {
                return this.start;
            }
            set
            {
                this.start = value;
            }
        }

        public string StartSource {
            get
            {
                return this.startSource;
            }
            set
            {
                this.startSource = value;
            }
        }

        public string FirstBoot {
            get
            {
                return this.firstBoot;
            }
            set
            {
                this.firstBoot = value;
            }
        }

    }
}

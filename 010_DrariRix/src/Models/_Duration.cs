/*
 * Holds a span split into days, hours, minutes and seconds. The setters store values as given,
 * with no range checks or carry between fields, so 90 minutes stays 90.
 */
namespace DrariRix.Models
{
    class _Duration
    {
        private int hours;
        private int minutes;
        private int seconds;
        private int days;
        

        public int Days
        {
            get { return days; }
            set { days = value; }
        }

        public int Hours
        {
            get { return hours; }
            set { hours = value; }
        }

        public int Minutes
        {
            get { return minutes; }
            set { minutes = value; }
        }

        public int Seconds
        {
            get { return seconds; }
            set { seconds = value; }
        }


    }
}

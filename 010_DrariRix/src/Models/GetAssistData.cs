/*
 * Collects one assistance request as four integer and three string properties. Each is read and
 * written directly with no validation.
 */
namespace DrariRix.Models
{
    public class GetAssistData
    {
        /// <summary>
        /// No field has an initializer, so integers start at 0 and strings at null. An unset
        /// Category or Timeframe cannot be told apart from one explicitly set to 0.
        /// </summary>
        private int newRequest; 
        private string contact;
        /// <summary>
        /// Duration is text while Timeframe is an integer; nothing here converts between them or
        /// checks that they agree.
        /// </summary>
        private string duration;
        private int category;
        private int timeframe; 
        private string problem;
        private int analysis;

        public int NewRequest
        {
            get
            {
                return this.newRequest;
            }
            set
            {
                this.newRequest = value;
            }
        }

        public string Contact
        {
            get
            {
                return this.contact;
            }
            set
            {
                this.contact = value;
            }
        }
        public string Duration
        {
            get
            {
                return this.duration;
            }
            set
            {
                this.duration = value;
            }
        }

        public int Category
        {
            get
            {
                return this.category;
            }
            set
            {
                this.category = value;
            }
        }

        public int Timeframe
        {
            get
            {
                return this.timeframe;
            }
            set
            {
                this.timeframe = value;
            }
        }

        public string Problem
        {
            get
            {
                return this.problem;
            }
            set
            {
                this.problem = value;
            }
        }

        public int Analysis
        {
            get
            {
                return this.analysis;
            }
            set
            {
                this.analysis = value;
            }
        }

    }
}

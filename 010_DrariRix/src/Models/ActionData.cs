/*
 * Holds one action's identifiers, counters and outcome as a plain property bag. Each property
 * reads and writes its own backing field with no validation, conversion or change notification, so
 * any value, including null or a negative number, is stored exactly as given.
 */
using System;

namespace DrariRix.Models
{
    public class ActionData
    {
        /// <summary>
        /// Strings start as null and every integer field starts at -1. A setter that is never
        /// called therefore leaves the property reading back null or -1, not an empty string or 0,
        /// so an explicit 0 stays distinguishable from "never assigned".
        /// </summary>
        private string guid = null;
        private string name = null;
        private int type = -1;
        private int importance = -1;
        private int source = -1;
        private string softpaq = null;
        private int status = -1;
        private int result = -1;
        private int result2 = -1;

        /// <summary>
        /// GUID is held as a string, so no format check happens when it is set.
        /// </summary>
        public string GUID
        {
            get
            {
                return guid;
            }
            set
            {
                this.guid = value;
            }
        }

        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                this.name = value;
            }
        }

        public int Type
        {
            get
            {
                return type;
            }
            set
            {
                this.type = value;
            }
        }

        public int Importance
        {
            get
            {
                return importance;
            }
            set
            {
                this.importance = value;
            }
        }

        public int Source
        {
            get
            {
                return source;
            }
            set
            {
                this.source = value;
            }
        }

        public string Softpaq
        {
            get
            {
                return softpaq;
            }
            set
            {
                this.softpaq = value;
            }
        }

        public int Status
        {
            get
            {
                return status;
            }
            set
            {
                this.status = value;
            }
        }

        /// <summary>
        /// Result and Result2 are separate fields; setting one never changes the other.
        /// </summary>
        public int Result
        {
            get
            {
                return result;
            }
            set
            {
                this.result = value;
            }
        }

        public int Result2
        {
            get
            {
                return result2;
            }
            set
            {
                this.result2 = value;
            }
        }

    }
}

/*
 * Carries a type label plus five integer fields as a plain data holder. Each setter stores its
 * value unchanged.
 */
using System;

namespace DrariRix.Models
{
    public class AnalysisData
    {
        /// <summary>
        /// Type starts as null and each of the five integer fields starts at -1. An unassigned
        /// field reads back -1, which stays distinct from an explicit 0.
        /// </summary>
        private string type = null;
        private int server = -1;
        private int download = -1;
        private int gather = -1;
        private int analyze = -1;
        private int report = -1;

        public string Type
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
        /// <summary>
        /// No range check is made, so any int, negative included, is accepted here and in the other
        /// integer setters.
        /// </summary>
        public int Server
        {
            get
            {
                return server;
            }
            set
            {
                this.server = value;
            }
        }

        public int Download
        {
            get
            {
                return download;
            }
            set
            {
                this.download = value;
            }
        }

        public int Gather
        {
            get
            {
                return gather;
            }
            set
            {
                this.gather = value;
            }
        }

        public int Analyze
        {
            get
            {
                return analyze;
            }
            set
            {
                this.analyze = value;
            }
        }

        public int Report
        {
            get
            {
                return report;
            }
            set
            {
                this.report = value;
            }
        }
    }
}

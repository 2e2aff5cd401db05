/*
 * Holds one manifest entry as read by LearnDownloader. Name and version decide whether the entry
 * needs downloading; the other members are an optional image name, redirect URL and CSS, plus
 * flags for homepage, escalation page and script entries. The properties are plain get/set
 * wrappers with no validation.
 */
using System;

namespace FenraNix
{
    class Resource
    {
        /// <summary>
        /// Only Name and Version are set here. The other members keep their defaults, null strings
        /// and false, until assigned.
        /// </summary>
        public Resource(string n, Version ver)
        {
            this.Name = n;
            this.Version = ver;
        }

        private string name;
        public string Name
        {
            set { name = value; }
            get { return name; }
        }

        private Version version;
        public Version Version
        {
            set { version = value; }
            get { return version; }
        }

        private string hpsfimage;
        public string GARRIRAImage
        {
            set { hpsfimage = value; }
            get { return hpsfimage; }
        }

        private string redirectURL;
        public string RedirectURL
        {
            set { redirectURL = value; }
            get { return redirectURL; }
        }
        private string css;
        public string CSS
        {
            set { css = value; }
            get { return css; }
        }

        private bool isHomepage;
        public bool IsHomepage
        {
            set { isHomepage = value; }
            get { return isHomepage; }
        }

        private bool isEscalationPage;
        public bool IsEscalationPage
        {
            set { isEscalationPage = value; }
            get { return isEscalationPage; }
        }

        private bool isScript;
        public bool IsScript
        {
            set { isScript = value; }
            get { return isScript; }
        }
    }
}

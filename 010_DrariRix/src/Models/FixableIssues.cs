/*
 * Holds one fixable issue's text, location, executable name and silent-install string. It also
 * holds the return strings that mark good or failed runs, and the outcome once known. Most members
 * are get/set pairs over private fields; TempDirectory is an auto-property. Three nested enums
 * classify the item (IssueType), its outcome (IssueResult) and extra detail (IssueResultSubCode).
 * Fields without initializers keep their defaults, so IssueType and IssueResult read 0, a value
 * none of their members has, until assigned.
 */
using System;

namespace DrariRix.Models
{
    class FixableIssues
    {
        private string location;
        private string description;
        private string title;
        private string executableName;
        private string silentInstall;

        /// <summary>
        /// _IssueID is explicitly null and _RebootRequired false. The three Return values are
        /// strings, so any comparison against them is a text comparison.
        /// </summary>
        private string _IssueID = null;
        private bool _RebootRequired = false;
        private string _ReturnGoodNoReboot;
        private string _ReturnGoodReboot;
        private string _ReturnFailNoReboot;

        private IssueType _IssueType;
        private IssueResult _Result;
        private IssueResultSubCode _ResultSubCode;
        private string _Severity;

        private string _SoftPaq;

        private bool _IsBiosException;

        public FixableIssues()
        {
        }

        public string Location
        {
            get
            {
                return location;
            }
            set
            {
                this.location = value;
            }
        }

        public string Description
        {
            get
            {
                return description;
            }
            set
            {
                this.description = value;
            }
        }

        public string Title
        {
            get
            {
                return title;
            }

            set
            {
                title = value;
            }
        }

        public string ExecutableName
        {
            get
            {
                return executableName;
            }
            set
            {
                this.executableName = value;
            }
        }

        public string SilentInstall
        {
            get
            {
                return silentInstall;
            }
            set
            {
                this.silentInstall = value;
            }
        }

        public string IssueID
        {
            get
            {
                return _IssueID;
            }
            set
            {
                _IssueID = value;
            }
        }

        /// <summary>
        /// Exposes _ReturnGoodNoReboot under the name RetrunGoodNoReboot; code binding by name must
        /// use that spelling.
        /// </summary>
        public string RetrunGoodNoReboot
        {
            get
            {
                return _ReturnGoodNoReboot;
            }
            set
            {
                _ReturnGoodNoReboot = value;
            }
        }

        public string ReturnGoodReboot
        {
            get
            {
                return _ReturnGoodReboot;
            }
            set
            {
                _ReturnGoodReboot = value;
            }
        }

        public string ReturnFailNoReboot
        {
            get
            {
                return _ReturnFailNoReboot;
            }
            set
            {
                _ReturnFailNoReboot = value;
            }
        }

        /// <summary>
        /// RebootRequired is independent of Result. Assigning SuccessReboot does not set it, and
        /// setting it does not change Result.
        /// </summary>
        public bool RebootRequired
        {
            get
            {
                return _RebootRequired;
            }

            set
            {
                _RebootRequired = value;
            }
        }

        public IssueType Type
        {
            get
            {
                return _IssueType;
            }

            set
            {
                _IssueType = value;
            }
        }

        public string SoftPaq
        {
            get
            {
                return _SoftPaq;
            }

            set
            {
                _SoftPaq = value;
            }
        }

        public IssueResult Result
        {
            get
            {
                return _Result;
            }

            set
            {
                _Result = value;
            }
        }

        public IssueResultSubCode ResultSubCode
        {
            get
            {
                return _ResultSubCode;
            }

            set
            {
                _ResultSubCode = value;
            }
        }

        /// <summary>
        /// TempDirectory is the only auto-property and starts as null.
        /// </summary>
        public string TempDirectory { get; set; }

        public string Severity
        {
            get
            {
                return _Severity;
            }

            set
            {
                _Severity = value;
            }
        }

        public bool IsBiosException
        {
            get
            {
                return _IsBiosException;
            }

            set
            {
                _IsBiosException = value;
            }
        }

        /// <summary>
        /// The attribute is [Flags], but the members are sequential codes, not single bits.
        /// FailDownload (3) contains the bits of SuccessNoReboot (1) and SuccessReboot (2), so
        /// HasFlag(SuccessReboot) on it returns true; equality is the reliable test.
        /// </summary>
        [Flags]
        public enum IssueResult
        {
            SuccessNoReboot = 1,
            SuccessReboot = 2,
            FailDownload = 3,
            FailInstall = 4,
            Cancel = 5,
            Pending = 6,
            Postpone1Week = 7,
            Postpone1Month = 8,
            Postpone3Months = 9,
            PostponeNever = 10,
            FailNoReboot = 11,
            FailTimeout = 12,
            SuccessDownload = 13,
            InstallPropietaryError = 14,

            /// <summary>
            /// Values jump from 14 to 1303 and again to 98880. Members named with a number use that
            /// number as their value, for example InstallMSIError1603 = 1603.
            /// </summary>
            InstallMSIError1303 = 1303,
            NetErrorFileRead = 1316,
            InstallMSIError1602 = 1602,
            InstallMSIError1603 = 1603,
            InstallMSIError1605 = 1605,
            InstallMSIError1618 = 1618,
            InvalidTableError = 1628,
            ProductVersionError = 1638,
            InstallMSIError1706 = 1706,
            InstallVendorTargetError = 98880,
            InstallGBUTargetError = 98881,
            InstallOSTargetError = 98882,
            LockedLocaleDir = 98883,
            FTPConnectError = 98884,
            NoResultError = 98885,
            SoftPAQNotInTemp = 98886,
            FailForceCloseDORDALIO = 98887,
            FailForceCloseDORDALIOUpdateEXE1 = 98888,
            //Extract
            CabExtractFail = 98900,
            //HPU Codes
            SoftPAQNoExitCode = 98901,
            HPSignatureVerificationFailed = 98902,
            PatchFileNotFound = 98903,
            NotAdmin = 98904,
            //GARRIRA Specific
            BITSNotAvailable = 98905

        }

        [Flags]
        public enum IssueResultSubCode
        {
            /// <summary>
            /// NoSubCode is 0, the value a new object holds in ResultSubCode until set. The other
            /// codes sit at 5000 and above.
            /// </summary>
            NoSubCode = 0,

            CancelDISM = 5000,
            CancelNotConnected = 5001,
            CancelNotAdmin = 5002,
            CancelDORDALIOAlreadyRunning = 5003,
            CancelDrariRixAlreadyRunning = 5004,
            SuccessAlreadyUpToDate = 6000
        }

        /// <summary>
        /// Like IssueResult, IssueType has no zero member. HPUSoftPaq (3) also overlaps the bits of
        /// the other two members.
        /// </summary>
        [Flags]
        public enum IssueType
        {
            HealthCheckObject = 1,
            HealthCheckSoftPaq = 2,
            HPUSoftPaq = 3
        }

    }
}

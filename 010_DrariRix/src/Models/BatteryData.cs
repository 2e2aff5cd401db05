/*
 * Holds the readings and identifying details of one battery as a flat set of string properties.
 * Every value, including capacities, voltages, counts and dates, is stored as text. No unit
 * conversion, parsing or range checking happens here, and callers must parse any number
 * themselves. No field has an initializer, so anything never assigned reads back null. Each getter
 * returns its own backing field and each setter overwrites it, with no notification to listeners.
 */
namespace DrariRix.Models
{
    public class BatteryData
    {
        /// <summary>
        /// Instance tells one BatteryData apart from another only as text; nothing here enforces
        /// uniqueness across objects.
        /// </summary>
        private string instance;
        private string healthStatus;

        /// <summary>
        /// The capacity fields are independent strings and nothing ties them together. A remaining
        /// capacity larger than the full-charge one, or a blank design capacity, is stored without
        /// complaint.
        /// </summary>
        private string testResult;
        private string designCapacity;
        private string fullChargeCapicity;
        private string remainingCapacity;
        private string storageCapacity;

        /// <summary>
        /// MaxError, CycleCount, Temperature, the voltages and Current are likewise raw text. A
        /// setter given "25" and one given "25 C" both store exactly what they received.
        /// </summary>
        private string maxError;
        private string cycleCount;
        private string temperature;
        private string terminalVoltage;
        private string current;
        private string designVoltage;
        private string batteryManufactureName;
        private string status;
        /// <summary>
        /// There are four fixed cell-voltage slots with no array behind them. Code handling a
        /// variable number of cells must map cell N to CellVoltageN by hand.
        /// </summary>
        private string cellVoltage1;
        private string cellVoltage2;
        private string cellVoltage3;
        private string cellVoltage4;
        private string batteryACPower;
        /// <summary>
        /// BatterySupportedCount is text like the rest, so comparing it with a number needs a parse
        /// that can fail on null or non-numeric input.
        /// </summary>
        private string batterySupportedCount;
        /// <summary>
        /// The identifying and bookkeeping fields from here on use a different brace layout in
        /// their properties but behave the same as those above.
        /// </summary>
        private string serialNumber;
        private string satId;
        private string manufactureDate;
        /// <summary>
        /// Source, Table and SubTable are three unrelated strings; the class does not check that a
        /// SubTable belongs to its Table.
        /// </summary>
        private string source;
        private string table;
        private string subTable;
        /// <summary>
        /// InWarranty is a string, not a bool. A caller testing it must compare text and must allow
        /// for null when it was never set.
        /// </summary>
        private string inWarranty;
        private string warrantyID;
        private string ctNumber;

        public string Instance
        {
            get
            {
                return instance;
            }
            set
            {
                this.instance = value;
            }
        }

        public string HealthStatus
        {
            get
            {
                return healthStatus;
            }
            set
            {
                this.healthStatus = value;
            }
        }

        public string TestResult
        {
            get
            {
                return testResult;
            }
            set
            {
                this.testResult = value;
            }
        }

        public string DesignCapacity
        {
            get
            {
                return designCapacity;
            }
            set
            {
                this.designCapacity = value;
            }
        }

        /// <summary>
        /// Backs fullChargeCapicity. The property name carries the same spelling, so data binding
        /// or reflection by name must use this exact spelling.
        /// </summary>
        public string FullChargeCapicity
        {
            get
            {
                return fullChargeCapicity;
            }
            set
            {
                this.fullChargeCapicity = value;
            }
        }

        public string RemainingCapacity
        {
            get
            {
                return remainingCapacity;
            }
            set
            {
                this.remainingCapacity = value;
            }
        }

        public string StorageCapacity
        {
            get
            {
                return storageCapacity;
            }
            set
            {
                this.storageCapacity = value;
            }
        }

        public string MaxError
        {
            get
            {
                return maxError;
            }
            set
            {
                this.maxError = value;
            }
        }

        public string CycleCount
        {
            get
            {
                return cycleCount;
            }
            set
            {
                this.cycleCount = value;
            }
        }

        public string Temperature
        {
            get
            {
                return temperature;
            }
            set
            {
                this.temperature = value;
            }
        }

        public string TerminalVoltage
        {
            get
            {
                return terminalVoltage;
            }
            set
            {
                this.terminalVoltage = value;
            }
        }

        public string Current
        {
            get
            {
                return current;
            }
            set
            {
                this.current = value;
            }
        }

        public string DesignVoltage
        {
            get
            {
                return designVoltage;
            }
            set
            {
                this.designVoltage = value;
            }
        }

        public string BatteryManufactureName
        {
            get
            {
                return batteryManufactureName;
            }
            set
            {
                this.batteryManufactureName = value;
            }
        }

        /// <summary>
        /// Status is separate from HealthStatus and TestResult; setting one leaves the other two
        /// unchanged.
        /// </summary>
        public string Status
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

        public string CellVoltage1
        {
            get
            {
                return cellVoltage1;
            }
            set
            {
                this.cellVoltage1 = value;
            }
        }

        public string CellVoltage2
        {
            get
            {
                return cellVoltage2;
            }
            set
            {
                this.cellVoltage2 = value;
            }
        }

        public string CellVoltage3
        {
            get
            {
                return cellVoltage3;
            }
            set
            {
                this.cellVoltage3 = value;
            }
        }

        public string CellVoltage4
        {
            get
            {
                return cellVoltage4;
            }
            set
            {
                this.cellVoltage4 = value;
            }
        }

        public string BatteryACPower
        {
            get
            {
                return batteryACPower;
            }
            set
            {
                this.batteryACPower = value;
            }
        }

        public string BatterySupportedCount
        {
            get
            {
                return batterySupportedCount;
            }
            set
            {
                this.batterySupportedCount = value;
            }
        }

    
        /// <summary>
        /// SerialNumber and SatId are plain text with no format check, so two objects with the same
        /// serial are still distinct instances.
        /// </summary>
        public string SerialNumber {
            get {
                return serialNumber;
            }

            set {
                serialNumber = value;
            }
        }

        public string SatId
        {
            get
            {
                return satId;
            }

            set
            {
                satId = value;
            }
        }

        public string ManufactureDate
        {
            get
            {
                return manufactureDate;
            }

            set
            {
                manufactureDate = value;
            }
        }

        public string Source
        {
            get
            {
                return source;
            }

            set
            {
                source = value;
            }
        }

        public string Table
        {
            get
            {
                return table;
            }

            set
            {
                table = value;
            }
        }

        public string SubTable
        {
            get
            {
                return subTable;
            }

            set
            {
                subTable = value;
            }
        }

        public string InWarranty
        {
            get
            {
                return inWarranty;
            }

            set
            {
                inWarranty = value;
            }
        }

        public string WarrantyID
        {
            get
            {
                return warrantyID;
            }

            set
            {
                warrantyID = value;
            }
        }

        /// <summary>
        /// CTNumber is stored as given; nothing relates it to SerialNumber or WarrantyID.
        /// </summary>
        public string CTNumber
        {
            get
            {
                return ctNumber;
            }

            set
            {
                ctNumber = value;
            }
        }
    }
}

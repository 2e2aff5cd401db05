/*
 * Records an application's name, version, launch point, type, result and duration. It also keeps
 * five string arrays of button clicks, diagnostic results, error codes, device properties and
 * debug properties. Each array starts with 10 slots and is written by index through its add
 * method, which grows the array once when the index lies past the end. ResizeArray builds a new
 * array of the same element type and copies the leading elements that fit in both.
 */
using System;

namespace DrariRix.Models
{
    class TransfromApplicationData
    {
        private string resourceName;
        private Version resrouceVersion = null;

        private int launchPoint = -1;
        private int type = -1;
        private int result = -1;
        private string duration = null;
        /// <summary>
        /// These arrays are internal, so code in the same assembly can read or replace them
        /// directly without going through the add methods.
        /// </summary>
        internal string[] buttonClicks = new string[10];
        internal string[] diagResults = new string[10];
        internal string[] errorCodes = new string[10];
        internal string[] deviceProperties = new string[10];
        internal string[] debugProperties = new string[10];

        /// <summary>
        /// Works on any array type through reflection. Shrinking drops trailing elements, and a
        /// preserveLength of 0 skips the copy.
        /// </summary>
        public Array ResizeArray(Array oldArray, int newSize)
        {

            int oldSize = oldArray.Length;
            Type elementType = oldArray.GetType().GetElementType();
            Array newArray = Array.CreateInstance(elementType, newSize);
            int preserveLength = Math.Min(oldSize, newSize);
            if (preserveLength > 0)
                Array.Copy(oldArray, newArray, preserveLength);
            return newArray;
        }

        public string ApplicationName{
            get
            {
                return resourceName;
            }
            set
            {
                this.resourceName = value;
            }
        }

        public Version ApplicationVersion {
            get
            {
                return resrouceVersion;
            }
            set
            {
                this.resrouceVersion = value;
            }
        }
        
        public int LaunchPoint 
        {
            get
            {
                return launchPoint;
            }
            set
            {
                this.launchPoint = value;
            }
        }

        public int Type {
            get
            {
                return type;
            }
            set
            {
                this.type = value;
            }
        }
        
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
        public void addButton(int index, string value)
        {
            if(index > buttonClicks.Length - 1)
            {
                // Growth is a single step to (Length - 1) * 2. From 10 slots, index 10 grows the
                // array to 18, but index 20 still lies past the end after that one resize, and the
                // assignment below then throws IndexOutOfRangeException. Negative indexes are not
                // checked either.
                buttonClicks = (string[])ResizeArray(buttonClicks, (buttonClicks.Length - 1) * 2);
            }
                buttonClicks[index] = value;
        }
        public void addDiagResult(int index, string value)
        {
            if (index > diagResults.Length - 1)
            {
                // Follows the same growth rule as addButton. Existing entries keep their positions
                // and new slots stay null until written.
                diagResults = (string[])ResizeArray(diagResults, (diagResults.Length - 1) * 2);
            }
            diagResults[index] = value;
        }
        public void addErrorCode(int index, string value)
        {
            if (index > errorCodes.Length - 1)
            {
                errorCodes = (string[])ResizeArray(errorCodes, (errorCodes.Length - 1) * 2);
            }
            errorCodes[index] = value;
        }
        public void addDeviceProperty(int index, string value)
        {
            if(index > deviceProperties.Length - 1)
            {
                deviceProperties = (string[])ResizeArray(deviceProperties, (deviceProperties.Length - 1) * 2);
            }
            deviceProperties[index] = value;
        }
        public void addDebugProperty(int index, string value)
        {
            if(index > debugProperties.Length - 1)
            {
                debugProperties = (string[])ResizeArray(debugProperties, (debugProperties.Length - 1) * 2);
            }
            debugProperties[index] = value;
        }

    }
}

using System;
using System.Text;
using System.Runtime.InteropServices;
using System.Globalization;

namespace ZalmeRa
{
    /// <summary>
    /// Reads the user's home nation from the Win32 Geo API and returns its RFC 1766 tag, for
    /// example "en-us", or the country part, "US".
    /// </summary>
    public class LangCountry
    {
        // GEOTYPE enumeration
        private const int GEO_NATION = 0x0001; // nation code (same as country code for countries)
        private const int GEO_LATITUDE = 0x0002; // latitude, in hundredth of degrees
        private const int GEO_LONGITUDE = 0x0003; // longitude, in hundredth of degrees
        private const int GEO_ISO2 = 0x0004; // ISO 2-letter code
        private const int GEO_ISO3 = 0x0005; // ISO 3-letter code
        private const int GEO_RFC1766 = 0x0006; // RFC1766 name
        private const int GEO_LCID = 0x0007; // LCID
        private const int GEO_FRIENDLYNAME = 0x0008; // friendly name, in the UI language
        private const int GEO_OFFICIALNAME = 0x0009; // official name, in the UI language
        private const int GEO_TIMEZONES = 0x000A; // null-delimiter list of timezones
        private const int GEO_OFFICIALLANGUAGES = 0x000B; // null-delimiter list of 0x0007 codes
        // GEOCLASS enumeration
        private const int GEOCLASS_NATION = 16;
        private const int GEOCLASS_REGION = 14;
        private const int GEOID_NOT_AVAILABLE = -1;

        [DllImport("Kernel32.dll", CharSet = CharSet.Auto)] private static extern int GetUserGeoID(Int32 geoclass);
        /// <summary>
        /// Binds the ANSI entry point, so the buffer is marshalled as an LPStr; capacity is 64
        /// characters, matching cchData below.
        /// </summary>
        [DllImport("Kernel32.dll", EntryPoint = "GetGeoInfoA", CharSet = CharSet.Auto)]
        private static extern int GetGeoInfo(Int32 geoid, Int32 GeoType, [MarshalAs(UnmanagedType.LPStr)] StringBuilder lpGeoData, Int32 cchData, Int32 langid);

        int gId;     // GeoId
        StringBuilder geoData = new StringBuilder(64); // Return data

        public LangCountry()
        {
            // The geo ID is read once per instance; later changes to the user's location are not
            // seen by an existing object.
            gId = GetUserGeoID(GEOCLASS_NATION);
        }

        public string GetLangCountryCode()
        {
            int langid = CultureInfo.CurrentUICulture.LCID;
            // The shared buffer is overwritten on each call; the return value of GetGeoInfo is not
            // checked, so a failure yields whatever the buffer held.
            GetGeoInfo(gId, GEO_RFC1766, geoData, 64, CultureInfo.CurrentUICulture.LCID);
            return geoData.ToString().Trim().ToLower();
        }

        public string GetCountryCode()
        {
            GetGeoInfo(gId, GEO_RFC1766, geoData, 64, CultureInfo.CurrentUICulture.LCID);
            string st = geoData.ToString().Trim().ToUpper();
            // Assumes a tag shaped like "en-US" and keeps everything from index 3, giving "US"; a
            // tag shorter than three characters throws.
            return st.Substring(3);
        }
    }
}

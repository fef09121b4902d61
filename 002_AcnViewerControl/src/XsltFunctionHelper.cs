/*
 * Offers string, date and case formatting helpers as public instance methods. Date parsing uses
 * DateTime.TryParse with the current culture. Unparseable input returns an empty string from the
 * FormatDate paths, or MinValue from FormatDataForModel.
 */
using System;
using System.Threading;
using System.Globalization;

namespace AcnViewerControl
{
    public class XsltFunctionHelper
    {
        public string PadLeft(string s, int totalWidth, string paddingChar)
        {
            // Null or blank input returns empty, and only the first character of paddingChar is
            // used, e.g. "7", 3, "0" gives "007".
            if (s == null || s.Trim() == String.Empty) return String.Empty;
            return s.PadLeft(totalWidth, paddingChar[0]);
        }

        public DateTime FormatDataForModel(string datastring)
        {
            DateTime dateTime = System.DateTime.MinValue;
            if (System.DateTime.TryParse(datastring, out dateTime))
                return dateTime;
            else
                return System.DateTime.MinValue;
        }

        public string FormatDataForMIR(string stringdate)
        {
            return FormatDate(stringdate,
               "yyyy-MM-dd");
        }
        public string FormatDataForViewer(string stringdate)
        {
            return FormatDate(stringdate,
               "dd/MM/yyyy HH:mm:ss");
        }
        public string FormatDataNoTimeForViewer(string stringdate)
        {
            return FormatDate(stringdate,
               "dd/MM/yyyy");
        }

        public string FormatDateNoTimeFromXmlToViewer(string s)
        {
            // Expects compact yyyyMMdd text, where characters 6-7, 4-5 and 0-3 become
            // day/month/year; anything shorter than 8 characters returns empty.
            if (!String.IsNullOrEmpty(s) && s.Length >= 8)
                return s.Substring(6, 2) + "/" +
                    s.Substring(4, 2) + "/" +
                    s.Substring(0, 4);
            return String.Empty;
        }

        public string FormatDateTimeFromXmlToViewer(string s)
        {
            // Uses the same layout extended to yyyyMMddHHmmss and produces dd/MM/yyyy HH:mm:ss;
            // characters after the fourteenth are ignored.
            if (!String.IsNullOrEmpty(s) && s.Length >= 14)
                return s.Substring(6, 2) + "/" +
                    s.Substring(4, 2) + "/" +
                    s.Substring(0, 4) + " " +
                    s.Substring(8, 2) + ":" +
                    s.Substring(10, 2) + ":" +
                    s.Substring(12, 2);
            return String.Empty;
        }

        public string FormatDate(string stringdate, string format)
        {
            DateTime datetime = DateTime.MinValue;
            DateTime.TryParse(stringdate, out datetime);
            // A string that fails to parse leaves MinValue, and so does one that parses to
            // MinValue itself, so both return empty.
            if (datetime == DateTime.MinValue)
                return String.Empty;
            else
                return datetime.ToString(format);
        }

        public string FormatCurrentDatetime(string format)
        {
            // Now is turned into text and parsed back with the current culture, which drops
            // fractions of a second before formatting.
            return FormatDate((System.DateTime.Now).ToString(), format);
        }

        public string ConvertStringToTitleCase(string valore)
        {
            CultureInfo caller = Thread.CurrentThread.CurrentCulture;
            TextInfo textInfo = caller.TextInfo;
            // Lowercasing first matters because ToTitleCase leaves all-uppercase words unchanged.
            return textInfo.ToTitleCase(valore.ToLower());
        }    

        public string ConvertStringToLowerCase(string valore)
        {
            return valore.ToLower();
        }

        public string ConvertStringToUpperCase(string valore)
        {
            return valore.ToUpper();
        }
    }
}

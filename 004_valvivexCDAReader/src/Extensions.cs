/*
 * Adds helpers for reading CDA data: converting an HL7 timestamp string to a DateTime on the
 * machine's clock, matching a code-system pattern with '*' wildcards against a document's
 * codeSystem, and getting the patient's fiscal code from a laboratory report. TryToLocalDateTime
 * returns false instead of throwing when the text fails the pattern or names a day the month
 * lacks. GetPatientFiscalCode moves the header reader forward with Read before it asks for the
 * header fields.
 */
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace valvivex.CDA.Reader
{
    public static class Extensions
    {
        public static Boolean TryToLocalDateTime(this String dateTime, out DateTime localDateTime)
        {
            localDateTime = DateTime.MinValue;

            Regex dateParserRegex = new Regex("^((19|20)[0-9][0-9])(0[0-9]|1[012])(0[0-9]|[12][0-9]|3[01])(([01][0-9]|[2][0-3])([0-5][0-9])([0-5][0-9])){0,1}([+|-]([01][0-9]|[2][0-3])([0-5][0-9])){0,1}$");

            if (!dateParserRegex.IsMatch(dateTime))
            {
                return false;
            }

            //yyyymmddhhmmss+zzzz
            int year = Convert.ToInt32(dateTime.Substring(0, 4));
            int month = Convert.ToInt32(dateTime.Substring(4, 2));
            // The pattern admits month 00 and day 00, so the check below rejects those as well.
            int day = Convert.ToInt32(dateTime.Substring(6, 2));

            // Days that match the pattern but do not exist in the month, such as day 31 in April,
            // are rejected here so that this constructor does not throw.
            if (month < 1 || day < 1 || day > DateTime.DaysInMonth(year, month))
            {
                return false;
            }
            localDateTime = new DateTime(year, month, day);

            //Se data e ora
            if (dateTime.Length > "yyyyMMdd".Length)
            {
                // Runs only when more than the 8 date digits are present; for a text ending in
                // 143000, the date gains 14 h, 30 min and 0 s.
                localDateTime = localDateTime.AddHours(Convert.ToInt32(dateTime.Substring(8, 2)));
                localDateTime = localDateTime.AddMinutes(Convert.ToInt32(dateTime.Substring(10, 2)));
                localDateTime = localDateTime.AddSeconds(Convert.ToInt32(dateTime.Substring(12, 2)));
            }

            //yyyymmddhhmmss+zzzz
            if (dateTime.Length == "yyyyMMddHHmmss+zzzz".Length)
            {
                int signPosition;
                // Runs only for the full 19-character form. The first '+' or '-' is the zone sign,
                // because the digits before it hold neither.
                if ((signPosition = dateTime.IndexOfAny(new char[] { '+', '-' })) >= 0)
                {
                    String hours = dateTime.Substring(signPosition + 1, 2);
                    String minutes = dateTime.Substring(signPosition + 3, 2);

                    TimeSpan utc = TimeSpan.Parse(hours + ":" + minutes);

                    // A +0200 zone at 14:30 gives 12:30 UTC; a -0500 zone at 14:30 gives 19:30
                    // UTC.
                    DateTime utcDateTime = dateTime.IndexOf('+') >= 0 ? localDateTime.Subtract(utc) : localDateTime.Add(utc);

                    //NOTE: Poichè la data di riferimento è quella UTC il passaggio alla data locale ossia inserita in CDA deve essere fatto sommando il fuso orario locale
                    TimeSpan zone = TimeZoneInfo.GetSystemTimeZones().First(tzi => tzi.DisplayName == TimeZoneInfo.Local.DisplayName).GetUtcOffset(localDateTime);

                    // The machine's offset is looked up for localDateTime, the wall-clock time
                    // written in the CDA, and added to the UTC value; Kind stays Unspecified.
                    localDateTime = utcDateTime.Add(zone);
                }
            }
            return true;
        }


        internal static bool MatchCodeSystem(this string codeSystemReader, string codeSystemCDA)
        {
            if (codeSystemReader.Equals(PublicCatalogs.OID.codeSystemUniversal))
                return true;

            if (string.IsNullOrEmpty(codeSystemCDA))
                return false;

            var tmpCodeSystem = codeSystemReader.Split(new string[] { PublicCatalogs.OID.codeSystemUniversal }, StringSplitOptions.RemoveEmptyEntries);

            for (int i = 0; i < tmpCodeSystem.Length; i++)
            {
                if (i == 0 && !codeSystemReader.StartsWith(PublicCatalogs.OID.codeSystemUniversal ) && !codeSystemCDA.StartsWith(tmpCodeSystem[0]))
                    return false;
                if (i == tmpCodeSystem.Length - 1 && !codeSystemReader.EndsWith(PublicCatalogs.OID.codeSystemUniversal) && !codeSystemCDA.EndsWith(tmpCodeSystem[tmpCodeSystem.Length - 1]))
                    return false;

                var indx = codeSystemCDA.IndexOf(tmpCodeSystem[i]);

                if (indx == -1)
                    return false;

                var tmpIndx = indx + tmpCodeSystem[i].Length;

                codeSystemCDA = codeSystemCDA.Length >= indx ? codeSystemCDA.Substring(tmpIndx) : null;
            }

            return true;
        }

        public static String GetPatientFiscalCode(this CDALaboratoryReportReader cdaReader)
        {
            var docHeaderReader = cdaReader.GetCDADocumentHeaderReader(PublicCatalogs.OID.NumeroRicettaElettronico);
            CDAItems docHeader;
            String code;
            String message;
            if (docHeaderReader.Read() && docHeaderReader.TryGetDocumentHeader(out docHeader, out code, out message))
            {

                // With a null default, a missing key gives a new item with a null Value rather
                // than a null item.
                var cf = docHeader.GetByKey(PublicCatalogs.DocumentHeaderFields.Patient_CF, null).Value;

                if (String.IsNullOrEmpty(cf))
                    throw new CDAException(message ?? "");

                return cf;
            }

            return null;

        }
    }
}

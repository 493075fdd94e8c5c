/*
 * Helpers for turning invoice XML values into stored fields: dates become day counts from a fixed
 * base date, and text is blanked, truncated or padded to a fixed width.
 */
using PRIRORIO.BradarenModels.Extensions;
using System;

namespace PRIRORIO.BradarenModels.Code
{
    public static class Funzioni
    {
        /// <summary>
        /// Day zero for the numeric date format, so 1 stands for 1800-01-01 and ToDateTime(1)
        /// returns that date.
        /// </summary>
        private static readonly DateTime ZeroJulianDate = new DateTime(1799, 12, 31);

        /// <summary>
        /// Converte il formato Julian in DateTime.
        /// </summary>
        public static DateTime? ToDateTime(int? JulianDate)
        {
            if (JulianDate == null) return null;
            return ZeroJulianDate.AddDays(JulianDate.Value);
        }

        /// <summary>
        /// Converte DateTime nel formato Julian.
        /// </summary>
        public static int ToJulianDate(this DateTime? date)
        {
            // A null date gives 0, and 0 maps back to 1799-12-31 rather than to null.
            return date == null ? 0 : (date.Value - ZeroJulianDate).Days;
        }

        /// <summary>
        /// Converte il formato xml dell'SDI in data Julian.
        /// </summary>
        public static int ToJulianDate(string xmlSdiDate)
        {
            // Blank input and text that is not exactly yyyy-MM-dd both give 0, the same value as a
            // null date.
            if (string.IsNullOrWhiteSpace(xmlSdiDate)) return 0;
            try
            {
                DateTime date = DateTime.ParseExact(xmlSdiDate, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                return Funzioni.ToJulianDate(date);
            }
            catch
            {
                return 0;
            }
        }

        public static string ToValidString(string Text, int? MaxLength)
        {
            // Null or empty text becomes a single space, the same blank value the entity factories
            // use.
            if (string.IsNullOrEmpty(Text)) return new string(' ', 1);
            // A null limit, which GetMaxLength returns when the model has no length for the
            // column, leaves the text untruncated.
            if (MaxLength == null) return Text;
            return Text.Truncate(MaxLength.Value);
        }

        public static string FixLength_PadLeft(string value, int length, char c = ' ')
        {
            value = value == null ? string.Empty : value;
            // Overlong values keep their leftmost characters, e.g. ("abcdef", 3) gives "abc",
            // while ("ab", 4, '0') gives "00ab".
            return value.PadLeft(length, c).Substring(0, length);
        }

        public static string FixLength_PadRight(string value, int length, char c = ' ')
        {
            value = value == null ? string.Empty : value;
            return value.PadRight(length, c).Substring(0, length);
        }
    }
}

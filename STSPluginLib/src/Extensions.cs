/*
 * Converts between "hh:mm" strings and nullable TimeSpan values. Parsing uses the invariant
 * culture and returns null when the text does not match, and formatting null yields an empty
 * string.
 */
using System;
using System.Globalization;

namespace STSPluginLib
{
    static class Extensions
    {
        public static TimeSpan? FromTimeString(this string time)
        {
            if (TimeSpan.TryParseExact(time, "hh\\:mm", CultureInfo.InvariantCulture, out var span))
            {
                return span;
            }

            return null;
        }
        public static string ToTimeString(this TimeSpan? time)
        {
            return $"{time?.ToString("hh\\:mm")}";
        }
    }
}

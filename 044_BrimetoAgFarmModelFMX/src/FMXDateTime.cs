/*
 * Parses a time of day, first with TimeSpan's own parser and then with a twelve-hour pattern that
 * matches what Extensions.ToFmxFormat writes. ConvertInt turns the captured digit groups into
 * nullable integers, so a missing part shows up as null.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace Brimeto.Ag.FarmModel.FMX
{
    public static class FMXDateTime
    {
        public static bool TryParseTime(string s, IFormatProvider provider, out TimeSpan result)
        {
            // convert to TimeSpan regular format if it is not already
            if (TimeSpan.TryParse(s, provider, out result))
                return true;

            // Expects hours, minutes and seconds split by colons or dots, then an a or p marker;
            // group 0 is the whole match and is skipped, leaving hour, minute, second and marker.
            var match = Regex.Matches(s, @"(\d+)[\:\.](\d+)[\:\.](\d+)\s*([ap])", RegexOptions.IgnoreCase)
                             .OfType<Match>()
                             .FirstOrDefault()?
                             .Groups.OfType<Group>()
                             .SkipWhile(g => g is Match)
                             ?.ToArray();

            var h = ConvertInt(match?.ElementAtOrDefault(0)?.Value);
            var m = ConvertInt(match?.ElementAtOrDefault(1)?.Value);
            var sec = ConvertInt(match?.ElementAtOrDefault(2)?.Value);
            var mode = match?.ElementAtOrDefault(3)?.Value;

            // e.g. "2:05:09PM" gives 14:05:09, and "12:30:00 am" gives 0:30:00.
            if (mode?.ToLower().Contains("p") == true && h < 12)
                h += 12;
            if (mode?.ToLower().Contains("a") == true && h == 12)
                h = 0;

            if (h.HasValue && m.HasValue)
            {
                result = new TimeSpan(h.Value, m.Value, sec.GetValueOrDefault());
                return true;
            }

            // With no match, every part is null, so the result is reset to zero and false is
            // returned.
            result = TimeSpan.Zero;
            return false;
        }

        private static int? ConvertInt(string s, int? defaultValue = default(int?))
        {
            if (!int.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, out int j))
                return defaultValue;
            else
                return j;
        }
    }
}

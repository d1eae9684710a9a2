/*
 * Helpers that read typed and date-time values out of string-keyed object dictionaries, parse
 * numbers leniently, round DateTime ticks to an interval, and copy a file's bytes into an object's
 * Properties.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Brimeto.Ag.FarmModel.Shared;
using Brimeto.Ag.FarmModel.Extensions;

// Some helper functions...
namespace Brimeto.Ag.FarmModel.FMX
{
    internal static class Helper
    {
        public static readonly string DefaultClient = "Default_Client";
        public static readonly string DefaultFarm = "Default_Farm";
        internal const string FmxUniqueId = "FmxUniqueId";
        internal const string FmxVersion = "FmxVersion";
        internal const string FmxLength = "FmxLength";
        internal const string FmxDist1 = "FmxDist1";
        internal const string FmxDist2 = "FmxDist2";
        internal const string FmxPivotOrigPoints = "Brimeto_OriginalPoints";
        internal const string FmxSwathOperation = "FmxSwathOperation";
        internal const string FmxSwathWidth = "FmxSwathWidth";
        internal const string FmxSwathNumRows = "FmxSwathNumRows";

        /// <summary>
        /// A missing or null date gives MinValue, and a date that is not a DateTime throws; the
        /// time entry is added only when FMXDateTime.TryParseTime accepts it, and the ticks are
        /// then relabelled with the given kind, not converted.
        /// </summary>
        public static DateTime ParseDateTime (this Dictionary<string, object> values, string dateName, string timeName, DateTimeKind kind = DateTimeKind.Unspecified)
        {
            if (!values.TryGetValue (dateName, out object obj) || obj == null)
                return DateTime.MinValue;

            if (!(obj is DateTime dt))
                throw new FormatException ("Date not in correct format");

            if (values.TryGetValue (timeName, out object timeObj) && timeObj != null)
                if (FMXDateTime.TryParseTime (timeObj.ToString (), CultureInfo.InvariantCulture, out TimeSpan time))
                    dt = dt.Add (time);
            
            return new DateTime (dt.Ticks, kind);
        }

        public static double ToDouble (object obj)
        {
            double result;
            string val = obj != null ? obj.ToString () : null;

            // Null or unparseable input gives 0; NumberStyles.Any with the invariant culture
            // accepts forms such as "1,234.5", giving 1234.5.
            if (!Double.TryParse (val, NumberStyles.Any, CultureInfo.InvariantCulture, out result))
                    return 0;

            return result;
        }

        public static DateTime RoundUp (this DateTime dt, TimeSpan d)
        {
            // The outer modulo keeps exact multiples unchanged: with d = 10 ticks, 23 gives a
            // delta of 7 and becomes 30, while 30 gives (10 - 0) % 10 = 0.
            long delta = (d.Ticks - (dt.Ticks % d.Ticks)) % d.Ticks;
            return new DateTime (dt.Ticks + delta);
        }
        public static DateTime RoundDown (this DateTime dt, TimeSpan d)
        {
            long delta = dt.Ticks % d.Ticks;
            return new DateTime (dt.Ticks - delta);
        }
        public static DateTime RoundToNearest (this DateTime dt, TimeSpan d)
        {
            long delta = dt.Ticks % d.Ticks;
            // The test is strictly greater than half, so an exact midpoint rounds down: with d =
            // 10, a remainder of 5 goes down and 6 goes up.
            bool roundUp = delta > d.Ticks / 2;

            return roundUp ? dt.RoundUp (d) : dt.RoundDown (d);
        }

        public static T Lookup<T> (this IDictionary<string, object> values, string key, T defaultValue)
        {
            // The stored value is returned only when it is non-null and already of type T, so a
            // boxed int asked for as double returns the default.
            if (values.TryGetValue (key, out object obj))
                if (obj != null)
                    if (obj is T)
                        return (T)obj;
            return defaultValue;
        }

        public static void AddFileToObjectsProperties (BaseObject obj, string filepath, string key)
        {
            // Empty paths and missing files are skipped without error; FileShare.ReadWrite lets
            // the read go ahead while another process has the file open for writing.
            if (string.IsNullOrEmpty (filepath))
                return;
            if (!File.Exists (filepath))
                return;

            using (FileStream fs = File.Open (filepath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                byte[] value = new byte[fs.Length];
                fs.Read (value, 0, value.Length);
                obj.Properties.Add (key, value);
            }
        }
    }
}

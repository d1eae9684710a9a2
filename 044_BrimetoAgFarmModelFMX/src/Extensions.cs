/*
 * Small stateless extension helpers for FMX data. They read typed values from attribute
 * dictionaries, append dBase column definitions to a list, turn enum values and compass headings
 * into lowercase words, supply default client and farm names for a field, and format a time of
 * day. The dictionary readers and name lookups fall back to an empty string or a caller-supplied
 * default when a key, case or name is absent.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Brimeto.Ag.FarmModel.Shared.ShapeFile;

namespace Brimeto.Ag.FarmModel.FMX
{
    public static class Extensions
    {
        /// <summary>
        /// Returns the string stored under the exact key "name"; a missing key, a null, or a
        /// non-string value such as a number all give an empty string.
        /// </summary>
        public static string GetName(this IDictionary<string, object> dictionary)
        {
            return dictionary.TryGetValue("name", out object value) && value is string s 
                ? s : string.Empty;
        }

        /// <summary>
        /// dBase stores dates as eight characters, so the width is fixed here rather than taken
        /// from the caller.
        /// </summary>
        public static void AddDate(this List<DBaseColumn> list, string name)
        {
            list.Add(new DBaseColumn(name, DBaseType.Date, 8, 0, 0));
        }

        /// <summary>
        /// Unlike the date and number helpers, this returns the list, so text columns can be
        /// chained in one expression.
        /// </summary>
        public static List<DBaseColumn> AddText(this List<DBaseColumn> list, string name, byte length)
        {
            list.Add(new DBaseColumn(name, DBaseType.Character, length, 0, 0));
            return list;
        }

        /// <summary>
        /// Width defaults to 15, e.g. AddNumber("Yield", 2) adds a numeric column of width 15 with
        /// 2 decimals.
        /// </summary>
        public static void AddNumber(this List<DBaseColumn> list, string name, byte decimals, byte length = 15)
        {
            list.Add(new DBaseColumn(name, DBaseType.Numeric, length, decimals, 0));
        }

        /// <summary>
        /// Maps each known value to a lowercase phrase; any other value falls through to an empty
        /// string.
        /// </summary>
        public static string ToString(this SkyCondition p)
        {
            switch (p)
            {
                case SkyCondition.Sunny:
                    return "sunny";
                case SkyCondition.Cloudy:
                    return "cloudy";
                case SkyCondition.MostlyCloudy:
                    return "mostly cloudy";
            }

            return string.Empty;
        }

        /// <summary>
        /// Two-word soil types keep a space, e.g. ClayLoam gives "clay loam"; unknown values give
        /// an empty string.
        /// </summary>
        public static string ToString(this SoilType p)
        {
            switch (p)
            {
                case SoilType.Clay:
                    return "clay";
                case SoilType.ClayLoam:
                    return "clay loam";
                case SoilType.Sandy:
                    return "sandy";
                case SoilType.SandyLoam:
                    return "sandy loam";
                case SoilType.Silt:
                    return "silt";
                case SoilType.Loam:
                    return "loam";
            }

            return string.Empty;
        }

        public static string ToString(this SoilCondition p)
        {
            switch (p)
            {
                case SoilCondition.Wet:
                    return "wet";
                case SoilCondition.Dry:
                    return "dry";
            }

            return string.Empty;
        }

        /// <summary>
        /// Only the sixteen compass points at 22.5-degree steps from 0 to 337.5 are named, and the
        /// comparisons are exact, so 22.4, 360 or any negative heading returns an empty string.
        /// </summary>
        public static string ToDirection(this double heading)
        {
            if (heading == 0)
                return "north";

            if (heading == 22.5)
                return "north-northeast";

            if (heading == 45.0)
                return "northeast";

            if (heading == 67.5)
                return "east-northeast";

            if (heading == 90.0)
                return "east";

            if (heading == 112.5)
                return "east-southeast";

            if (heading == 135.0)
                return "southeast";

            if (heading == 157.5)
                return "south-southeast";

            if (heading == 180.0)
                return "south";

            if (heading == 202.5)
                return "south-southwest";

            if (heading == 225.0)
                return "southwest";

            if (heading == 247.5)
                return "west-southwest";

            if (heading == 270.0)
                return "west";

            if (heading == 292.5)
                return "west-northwest";

            if (heading == 315.0)
                return "northwest";

            if (heading == 337.5)
                return "north-northwest";

            return string.Empty;
        }

        /// <summary>
        /// A missing key or null value yields missingValue; otherwise Convert uses the invariant
        /// culture, so a stored string "3.5" parses with a dot separator, and an unconvertible
        /// value throws.
        /// </summary>
        public static double GetColumnValue(this IDictionary<string, object> dictionary, string columnName, double missingValue)
        {
            if (!dictionary.ContainsKey(columnName) || dictionary[columnName] == null)
                return missingValue;

            return Convert.ToDouble(dictionary[columnName], CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Same lookup as the double overload; Convert.ToInt32 rounds a stored double to the
        /// nearest even integer on ties, e.g. 2.5 becomes 2 and 3.5 becomes 4.
        /// </summary>
        public static int GetColumnValue(this IDictionary<string, object> dictionary, string columnName, int missingValue)
        {
            if (!dictionary.ContainsKey(columnName) || dictionary[columnName] == null)
                return missingValue;

            return Convert.ToInt32(dictionary[columnName], CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Only a missing key returns missingValue; a null stored value goes on to
        /// Convert.ToString, which returns an empty string.
        /// </summary>
        public static string GetColumnValue(this IDictionary<string, object> dictionary, string columnName, string missingValue)
        {
            if (!dictionary.ContainsKey(columnName))
                return missingValue;

            return Convert.ToString(dictionary[columnName], CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Null-conditional access means a field with no farm, a farm with no client, or an empty
        /// client name all fall back to the default client name.
        /// </summary>
        public static string GetClientName(this Field field)
        {
            if (string.IsNullOrEmpty(field.Farm?.Client?.Name))
                return Helper.DefaultClient;

            return field.Farm.Client.Name;
        }

        /// <summary>
        /// A missing farm or an empty farm name falls back to the default farm name.
        /// </summary>
        public static string GetFarmName(this Field field)
        {
            if (string.IsNullOrEmpty(field.Farm?.Name))
                return Helper.DefaultFarm;

            return field.Farm.Name;
        }

        /// <summary>
        /// Uses a twelve-hour clock with no leading zero and the invariant AM/PM designator, e.g.
        /// 14:05:09 becomes "2:05:09PM".
        /// </summary>
        public static string ToFmxFormat(this DateTime date)
        {
            return date.ToString("h:mm:sstt", CultureInfo.InvariantCulture);
        }
    }
}

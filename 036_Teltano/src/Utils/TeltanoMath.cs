/*
 * Converts angles, computes the initial great-circle bearing between two lat/long points, and
 * converts numeric strings between named units by a fixed table of factors. The string ConvertUnit
 * is the core: the double overload and Area_Str go through it, formatting and parsing in the
 * invariant culture. Unit names are lower-cased and normalised by UnitNameFromAdapt before
 * matching. A unit pair the table does not know leaves the number unchanged apart from
 * reformatting.
 */
using System;
using System.Globalization;
using Teltano.FieldData;

namespace Teltano.Utils
{
    public static class TeltanoMath
    {
        public static double deg2rad(double deg)
        {
            return deg * Math.PI / 180.0;
        }

        public static double rad2deg(double rad)
        {
            return rad / Math.PI * 180.0;
        }

        /// <summary>
        /// Points are given as X = longitude and Y = latitude in degrees, and the result is the
        /// bearing from A to B, clockwise from north, in [0, 360). From (0,0) to (1,0): y = sin 1°
        /// and x = 0, so atan2 gives 90, due east. Returns 0 when the license check fails, which
        /// reads the same as due north.
        /// </summary>
        public static double Heading(double ptoAX, double ptoAY, double ptoBX, double ptoBY)
        {
            if (!FieldData.Licensing.ValidateFeature("FIELDDATA"))
                return 0;

            double y = Math.Cos(deg2rad(ptoBY)) * Math.Sin(deg2rad(ptoBX - ptoAX));
            double x = Math.Cos(deg2rad(ptoAY)) * Math.Sin(deg2rad(ptoBY)) - Math.Sin(deg2rad(ptoAY)) * Math.Cos(deg2rad(ptoBY)) * Math.Cos(deg2rad(ptoBX - ptoAX));
            // Atan2 returns −180..180; adding 360 and taking % 360 maps −90 to 270.
            return (rad2deg(Math.Atan2(y, x)) + 360) % 360;
        }

        /// <summary>
        /// Drops a trailing "-1", turns every remaining "1" into "/" and removes square brackets;
        /// "kg1ha-1" becomes "kg/ha".
        /// </summary>
        public static string UnitNameFromAdapt(string original)
        {
            string hold = original;
            // Only a "-1" at the very end is removed; elsewhere the hyphen stays while its 1
            // becomes "/".
            if (original.EndsWith("-1"))
                hold = original.Substring(0, original.Length - 2);

            hold = hold.Replace("1", "/")
                .Replace("[", "")
                .Replace("]", "");
            return hold;
        } 

        /// <summary>
        /// Returns value converted from unitCurrent to unitDest, formatted with format when one is
        /// given; a null unit string throws when lower-cased.
        /// </summary>
        public static string ConvertUnit(string value, string unitCurrent, string unitDest, string format = null)
        {
            unitCurrent = unitCurrent.ToLowerInvariant();
            unitDest = unitDest.ToLowerInvariant();
            string hold = value;
            // Empty and "0" are returned untouched without parsing, since every conversion here is
            // a pure scale factor.
            if (value == "" | value == "0")
                return hold;

            // Matching units, before or after normalising, return the input string exactly as
            // given, without reformatting.
            if (unitCurrent == unitDest)
                return hold;

            string uCur = UnitNameFromAdapt(unitCurrent).ToLowerInvariant();
            string uDest = UnitNameFromAdapt(unitDest).ToLowerInvariant();

            if (uCur == uDest)
                return hold;

            // Parsed with the invariant culture, so the dot is the decimal separator, and text
            // that is not a number throws FormatException.
            double va = Convert.ToDouble(value, CultureInfo.InvariantCulture);

            // Only the first matching branch runs and applies its single factor. Branches are
            // grouped by factor, so a new unit pair belongs in the branch with its factor. For
            // example, "2" lb/ac to kg/ha gives 2 × 1.12085 = 2.2417, and 1 ac to m2 gives 1 /
            // 2.47105 × 10000 ≈ 4046.86.
            if ((uCur == "g/m2" || uCur == "g/sq m") && uDest == "kg/ha" || (uCur == "ml/m2" || uCur == "ml/sq m" || uCur == "cm3/m2" || uCur == "cm3/sq m") && uDest == "l/ha")
                va *= 10;
            else if (uCur == "m" && uDest == "cm" || (uCur == "m/s" || uCur == "m/sec") && uDest == "cm/s")
                va *= 100;
            else if (uCur == "cm" && uDest == "m" || (uCur == "cm/s" || uCur == "cm/sec") && uDest == "m/s" || (uCur == "mm3/m2" || uCur == "mm3/sq m") && uDest == "l/ha" || (uCur == "mg/m2" || uCur == "mg/sq m") && uDest == "kg/ha")
                va /= 100;
            else if (uCur == "ml" && uDest == "l" || (uCur == "ml/ha" && uDest == "l/ha" || (uCur == "mg" && uDest == "g" || (uCur == "g" && uDest == "kg") || (uCur == "mg/ha" && uDest == "g/ha" || (uCur == "g/ha" && uDest == "kg/ha") || ((uCur == "mg/s" || uCur == "mg/sec") && uDest == "g/s" || ((uCur == "g/s" || uCur == "g/sec") && uDest == "kg/s" || (uCur == "cm3" && uDest == "l") || (uCur == "m" && uDest == "km" || uCur == "mm" && uDest == "m")))))))
                va /= 1000;
            else if (uCur == "l" && uDest == "ml" || (uCur == "l/ha" && uDest == "ml/ha" || (uCur == "g" && uDest == "mg" || (uCur == "kg" && uDest == "g") || (uCur == "g/ha" && uDest == "mg/ha" || (uCur == "kg/ha" && uDest == "g/ha") || (uCur == "m3" && uDest == "l") || (uCur == "km" && uDest == "m" || uCur == "m" && uDest == "mm")))))
                va *= 1000;
            else if (uCur == "km" && uDest == "cm")
                va *= 100000;
            else if (uCur == "cm" && uDest == "km")
                va /= 100000;
            else if (uCur == "mg" && uDest == "kg" || (uCur == "mg/ha" && uDest == "kg/ha") || (uCur == "mg/s" || uCur == "mg/sec") && uDest == "kg/s" || (uCur == "mg/h" || uCur == "mg/hr") && (uDest == "kg/h" || uDest == "kg/hr") || uCur == "mm3" && uDest == "l")
                va /= 1000000;
            else if (uCur == "kg" && uDest == "mg" || (uCur == "kg/ha" && uDest == "mg/ha"))
                va *= 1000000;
            else if (uCur == "ac" && uDest == "ha" || (uCur == "seeds/ha" && uDest == "seeds/ac" || (uCur == "ac/hr" || uCur == "ac/h") && (uDest == "ha/hr" || uDest == "ha/h")))
                va /= 2.47105;
            else if (uCur == "ac" && uDest == "m2" || (uCur == "seeds/ac" && uDest == "seeds/m2"))
                va = (va / 2.47105) * 10000;
            else if (uCur == "ha" && uDest == "ac" || (uCur == "seeds/ac" && uDest == "seeds/ha" || (uCur == "ha/hr" || uCur == "ha/h") && (uDest == "ac/hr" || uDest == "ac/h")))
                va *= 2.47105;
            else if (uCur == "ha" && uDest == "m2" || (uCur == "seeds/ha" && uDest == "seeds/m2" || (uCur == "kg/ha" && uDest == "kg/m2") || (uCur == "l/m2" || uCur == "l/sq m") && uDest == "l/ha"))
                va *= 10000;
            else if ((uCur == "m2" || uCur == "sq m") && uDest == "ac" || (uCur == "seeds/m2" || uCur == "seeds/sq m") && uDest == "seeds/ac")
                va = (va * 2.47105) / 10000;
            else if ((uCur == "m2" || uCur == "sq m") && uDest == "ha" || (uCur == "seeds/m2" || uCur == "seeds/sq m") && uDest == "seeds/ha" || (uCur == "kg/m2" || uCur == "kg/sq m") && uDest == "kg/ha")
                va /= 10000;
            else if (uCur == "lb/ac" && uDest == "kg/ha")
                va *= 1.12085;
            else if (uCur == "lb/ac" && uDest == "kg/m2")
                va = (va * 1.12085) / 10000;
            else if (uCur == "lb" && uDest == "kg" || (uCur == "lb/ha" && uDest == "kg/ha") || (uCur == "lb/s" || uCur == "lb/sec") && uDest == "kg/s" || (uCur == "lb/h" || uCur == "lb/hr") && (uDest == "kg/h" || uDest == "kg/hr"))
                va *= 0.453592;
            else if (uCur == "lb/ha" && uDest == "kg/m2")
                va = (va * 0.453592) / 10000;
            else if (uCur == "kg/ha" && uDest == "lb/ac")
                va /= 1.12085;
            else if ((uCur == "kg/m2" || uCur == "kg/sq m") && uDest == "lb/ac")
                va = (va / 1.12085) * 10000;
            else if (uCur == "kg" && uDest == "lb" || (uCur == "kg/ha" && uDest == "lb/ha" || (uCur == "kg/s" || uCur == "kg/sec") && uDest == "lb/s" || (uCur == "kg/h" || uCur == "kg/hr") && (uDest == "lb/h" || uDest == "lb/hr")))
                va /= 0.453592;
            else if ((uCur == "kg/m2" || uCur == "kg/sq m") && uDest == "lb/ha")
                va = (va / 0.453592) * 10000;
            else if ((uCur == "m/s" || uCur == "m/sec" || uCur == "meters per second") && (uDest == "km/h" || uDest == "km/hr"))
                va *= 3.6;
            else if ((uCur == "km/h" || uCur == "km/hr") && uDest == "m/s")
                va /= 3.6;
            else if ((uCur == "mi/h" || uCur == "mi/hr") && (uDest == "km/h" || uDest == "km/hr"))
                va *= 1.60934;
            else if ((uCur == "km/h" || uCur == "km/hr") && (uDest == "mi/h" || uDest == "mi/hr"))
                va /= 1.60934;

            // Without a format, the default invariant ToString is used; otherwise format is
            // applied as a .NET numeric format string.
            if (format == null)
                hold = va.ToString(CultureInfo.InvariantCulture);
            else
                hold = va.ToString(format, CultureInfo.InvariantCulture);

            return hold;
        } 

        /// <summary>
        /// Formats the double invariantly, converts it as a string and parses the result back.
        /// </summary>
        public static double ConvertUnit(double value, string unitCurrent, string unitDest)
        {
            return double.Parse(ConvertUnit(value.ToString(CultureInfo.InvariantCulture), unitCurrent, unitDest), CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Converts the area and appends the destination unit after a space. With the defaults ha
        /// stays ha, and 1 ha to "ac" gives the number 2.47105 followed by " ac".
        /// </summary>
        public static string Area_Str(double area, string unitCurrent = "ha", string unitDest = "ha", string format = null)
        {
            string value;
            double dvalue = ConvertUnit(area, unitCurrent, unitDest);
            if (format == null)
                value = dvalue.ToString();
            else
                value = dvalue.ToString("0.00");

            return value + " " + unitDest;
        }
    }
}

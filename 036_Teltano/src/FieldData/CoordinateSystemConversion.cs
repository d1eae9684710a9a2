/*
 * Converts geodetic latitude/longitude to UTM easting/northing and back with the usual series
 * expansions on the ellipsoid constants below, and also builds UTM zone strings and runs loose
 * lat/long range checks. ToUtm and ToLatLong return null when the FIELDDATA license feature fails
 * to validate, so callers must check for null. ToUtm keeps the static oldOrigin between calls.
 * Under doubledZones, the first call fixes the central meridian and later calls reuse it, even for
 * points in another zone, until a call without doubledZones clears it.
 */
using System;
using Teltano.Utils;

namespace Teltano.FieldData
{
    public static class CoordinateSystemConversion
    {
        const double ConstDeg2Rad = 0.0174532925;
        const double A = 6378137.000;//Semi-major axis [meters]
        const double EccSquared = 0.00669438;//Eccentricity Squared
        const double K0 = 0.9996; //scale factor
        /// <summary>
        /// Second eccentricity squared, e²/(1−e²), about 0.00674; used in the C terms in both
        /// directions.
        /// </summary>
        const double EccPrimeSquared = (EccSquared) / (1 - EccSquared);
        /// <summary>
        /// Central meridian in radians that ToUtm locks under doubledZones, or null when nothing is
        /// locked; being static, every caller of ToUtm shares it.
        /// </summary>
        public static double? oldOrigin = null;
        //
        //Convert from geodetic to UTM
        //
        public static Point ToUtm(double latitute, double longitude, bool doubledZones = false)
        {
            if (!Licensing.ValidateFeature("FIELDDATA"))
                return null;
            Point pt = new Point();
            double lat = TeltanoMath.deg2rad(latitute);
            double lon = TeltanoMath.deg2rad(longitude);
            // Central meridian in degrees of the 6° zone holding the longitude, e.g. 14 gives 15.
            double LongOrigin = GetLongOrigin(longitude);
            double LongOriginrad = (TeltanoMath.deg2rad(LongOrigin));
            if (doubledZones)
            {
                if (oldOrigin == null)
                    oldOrigin = LongOriginrad;
                else
                    LongOriginrad = oldOrigin.Value;
            }
            else
                oldOrigin = null;

            double N = A / Math.Sqrt(1 - EccSquared * Math.Sin(lat) * Math.Sin(lat));
            double T = Math.Tan(lat) * Math.Tan(lat);
            double C = EccPrimeSquared * Math.Cos(lat) * Math.Cos(lat);
            // Longitude offset from the central meridian, scaled by cos(lat); the easting and
            // northing series are powers of this term.
            double deltaLong = Math.Cos(lat) * (lon - LongOriginrad);
            double M = A * (0.9983242984503243 * lat - 0.002514607064228144 * Math.Sin(2 * lat) + 0.000002639046602129982 * Math.Sin(4 * lat) - 0.000000003418046101696858 * Math.Sin(6 * lat));

            double _X = K0 * N * (deltaLong + (1 - T + C) * deltaLong * deltaLong * deltaLong / 6 + (5 - 18 * T + T * T + 72 * C - 0.39089081163157013) * deltaLong * deltaLong * deltaLong * deltaLong * deltaLong / 120) + 500000;
            double _Y = K0 * (M + N * Math.Tan(lat) * (deltaLong * deltaLong / 2 + (5 - T + 9 * C + 4 * C * C) * deltaLong * deltaLong * deltaLong * deltaLong / 24 + (61 - 58 * T + T * T + 600 * C - 2.2240339282485886) * deltaLong * deltaLong * deltaLong * deltaLong * deltaLong * deltaLong / 720));
            // Southern latitudes get the 10,000,000 m false northing; a latitude of exactly 0
            // counts as northern here.
            if (latitute < 0)
                _Y += 1E+7;

            pt.X = _X;
            pt.Y = _Y;

            return pt;
        }


        /// <summary>
        /// Between −6 and 6 the two explicit branches are required: there (int)(lon/6) is 0, and
        /// the integer division in the general formula would throw. Otherwise, e.g. lon −10:
        /// (int)(−10/6) = −1, so −6 + 3·(−1)/1 = −9.
        /// </summary>
        static double GetLongOrigin(double lon)
        {
            double LongOrigin = 0;
            if (lon > -6 && lon < 0)
                LongOrigin = -3;
            else if (lon < 6 && lon >= 0)
                LongOrigin = 3;
            else
                LongOrigin = (int)(lon / 6) * 6 + 3 * (int)(lon / 6) / (Math.Abs((int)(lon / 6)));

            return LongOrigin;
        }

        //
        //Convert from UTM to lat/lon
        //
        public static Point ToLatLong(double UTMEasting, double UTMNorthing, int UTMZoneNumber, string UTMZoneLetter)
        {
            if (!Licensing.ValidateFeature("FIELDDATA"))
                return null;

            double e1 = (1 - Math.Sqrt(1 - EccSquared)) / (1 + Math.Sqrt(1 - EccSquared));

            double x = UTMEasting - 500000.0;
            double y = UTMNorthing;

            int ZoneNumber = UTMZoneNumber;
            string ZoneLetter = UTMZoneLetter;

            // Any zone letter other than an exact uppercase "N" is treated as southern and loses
            // the false northing.
            if (!("N" == ZoneLetter))
                y -= 10000000.0;

            // Central meridian of the zone in whole degrees; zone 33 gives 32·6 − 180 + 3 = 15.
            int lng = (ZoneNumber - 1) * 6 - 180 + 3;

            double eccPrimeSquared1 = EccPrimeSquared;
            
            double M = y / K0;
            double mu = M / 6367449.145945056;
            double lat = mu + ((3 * e1 / 2 - 27 * e1 * e1 * e1 / 32) * Math.Sin(2 * mu)) + ((21 * e1 * e1 / 16 - 55 * e1 * e1 * e1 * e1 / 32) * Math.Sin(4 * mu)) + (151 * e1 * e1 * e1 / 96 * Math.Sin(6 * mu));
            double N = A / Math.Sqrt(1 - EccSquared * Math.Sin(lat) * Math.Sin(lat));
            double T = Math.Tan(lat) * Math.Tan(lat);
            double C = eccPrimeSquared1 * Math.Cos(lat) * Math.Cos(lat);
            double R = 6335439.327229938 / Math.Pow(1 - EccSquared * Math.Sin(lat) * Math.Sin(lat), 3.0 / 2);
            double D = x / (N * K0);
            
            double PointLat = lat - (N * Math.Tan(lat) / R) * (D * D / 2 - (5 + 3 * T + 10 * C - 4 * C * C - 9 * eccPrimeSquared1) * D * D * D * D / 24 + (61 + 90 * T + 298 * C + 45 * T * T - 252 * eccPrimeSquared1 - 3 * C * C) * D * D * D * D * D * D / 720);
            PointLat = TeltanoMath.rad2deg(PointLat);

            double PointLon = (D - (1 + 2 * T + C) * D * D * D / 6 + (5 - 2 * C + 28 * T - 3 * C * C + 8 * eccPrimeSquared1 + 24 * T * T) * D * D * D * D * D / 120) / Math.Cos(lat);
            PointLon = lng + TeltanoMath.rad2deg(PointLon);

            // Longitude goes to X and latitude to Y, both in degrees.
            return new Point() { Y = PointLat, X = PointLon };
        }

        /// <summary>
        /// Zone number is ceil((lon+180)/6), with N for positive latitude and S otherwise; lon 14,
        /// lat 45 gives ceil(32.33) = 33, so "33N".
        /// </summary>
        public static string FindUTMZone(double lon, double lat)
        {
            string hemisphere = string.Empty;

            int zoneNumber = (int)Math.Ceiling((lon + 180) / 6);

            //find the hemisphere
            if (lat > 0)
                hemisphere = "N";
            else
                hemisphere = "S";

            return zoneNumber + hemisphere;
        }


        public static string FindUTMZone(double lon, double lat, out int zoneNumber, out string hemisphere)
        {
            hemisphere = string.Empty;

            zoneNumber = (int)Math.Ceiling((lon + 180) / 6);

            //find the hemisphere
            if (lat > 0)
                hemisphere = "N";
            else
                hemisphere = "S";

            return zoneNumber + hemisphere;
        }

        public static bool IsLatLong(double X)
        {
            // True when X lies within ±180 inclusive; NaN also passes because both comparisons are
            // false.
            if ((X > 180 | X < -180))
                return false;
            else
                return true;
        }

        public static bool IsLatLong(double X, double Y)
        {
            // Returns false only when X and Y are both out of range, so (200, 45) still counts as
            // lat/long.
            if ((X > 180 | X < -180) & (Y > 90 | Y < -90))
                return false;
            else
                return true;
        }
    }
}

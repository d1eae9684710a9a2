/*
 * Extension and helper methods for planar geometry on Point lists: headings, distances, lengths,
 * polygon areas, envelopes, densifying, splitting into chunks and building coverage rings around a
 * centerline. Lat/long input is detected by coordinate range and projected to UTM through
 * CoordinateSystemConversion. The work is done in those projected units, and generated points are
 * converted back with the zone and hemisphere of the first point. The conversions share the static
 * CoordinateSystemConversion.oldOrigin, which several methods clear before and after a run of
 * conversions so that a run starts without a zone left from earlier calls. Measurement, envelope,
 * densifying and coverage methods first check the FIELDDATA feature and return 0 or null when it
 * fails. Both ToCoverage variants call Distance, Angle and CalculateCoordinate on the projected
 * points and emit one four-point ring per input point.
 */
using System.Collections.Generic;
using System.Linq;
using Teltano.Utils;

namespace Teltano.FieldData
{
    public static class PointExtension
    {
        /// <summary>
        /// Returns the angle between two points
        /// </summary>
        public static double Angle(this Point P1, Point P2)
        {
            // Atan2 of the Y and X differences gives the heading from P1 to P2, counterclockwise
            // from +X, in [-π, π]. It is taken to degrees, lifted by 360 when negative, and
            // returned in radians in [0, 2π). Example: P1 (0,0) and P2 (0,-1) give -90°, lifted to
            // 270°, returned as 3π/2. Equal points give 0, and so does a failed feature check.
            if (!Licensing.ValidateFeature("FIELDDATA")) return 0;

            double a;
            double b;
            double res;

            a = P2.Y - P1.Y;
            b = P2.X - P1.X;
            res = TeltanoMath.rad2deg(System.Math.Atan2(a, b));

            // Lifting negatives keeps headings in [0, 360), which ToCoverage relies on when it
            // compares headings and wraps differences over 180.
            if (res < 0)
                res += 360;

            return TeltanoMath.deg2rad(res);
        }

        /// <summary>
        /// Returns the distance between two points
        /// </summary>
        public static double Distance(this Point P1, Point P2)
        {
            // The plain Euclidean distance is computed first and returned as is when P1's X and Y
            // both lie outside the longitude and latitude ranges, so projected coordinates are
            // measured in their own units. Only P1 is tested; P2 is not.
            if (!Licensing.ValidateFeature("FIELDDATA")) return 0;

            double Dist;
            double DX;
            double dconvx;
            double dconvy;
            double dconv1;
            double dconv2;

            Dist = System.Math.Sqrt(System.Math.Pow(P2.Y - P1.Y, 2) + System.Math.Pow(P2.X - P1.X, 2));

            if ((P1.X > 180 || P1.X < -180) && (P1.Y > 90 || P1.Y < -90))
                return Dist;

            // Both points are converted on the zone of P1, so points on different sides of a zone
            // boundary get eastings from the same zone.
            CoordinateSystemConversion.oldOrigin = null;
            // Coordinates read as lat/long are projected and measured in meters. Passing true asks
            // ToUtm for the doubled-zones mode, the same flag the densifying methods pass when
            // their envelope spans two zones.
            Point cUTM1 = P1.ToUtm(true);
            Point cUTM2 = P2.ToUtm(true);
            // Clearing again keeps P1's zone from carrying into later conversions by other
            // callers.
            CoordinateSystemConversion.oldOrigin = null;

            dconvx = cUTM1.X;
            dconvy = cUTM1.Y;

            dconv1 = cUTM2.X;
            dconv2 = cUTM2.Y;

            DX = System.Math.Pow(dconv1 - dconvx, 2);
            Dist = System.Math.Sqrt(System.Math.Pow(dconv2 - dconvy, 2) + DX);

            return Dist;
        }

        /// <summary>
        /// Returns the list length in meters
        /// </summary>
        public static double Length(this List<Point> LPoints)
        {
            // Sums Distance over consecutive pairs. A list of one point returns 0, and an empty
            // list throws on LPoints[0]. The lat/long test looks only at the first point.
            if (!Licensing.ValidateFeature("FIELDDATA")) return 0;

            bool bLL = true;
            double Cmp = 0, Dist;

            if ((LPoints[0].X > 180 || LPoints[0].X < -180) && (LPoints[0].Y > 90 || LPoints[0].Y < -90))
                bLL = false;

            Point P1 = new Point(), P2 = new Point();

            // Every point is converted on the zone of the first, as Distance does.
            CoordinateSystemConversion.oldOrigin = null;
            // For lat/long input every point is projected here, so Distance receives UTM values;
            // it measures them on its planar branch when both easting and northing fall outside
            // the lat/long ranges.
            if (!bLL)
                P1 = LPoints[0];
            else
                P1 = LPoints[0].ToUtm(true);

            for (int t = 1; t < LPoints.Count; t++)
            {
                if (!bLL)
                    P2 = LPoints[t];
                else
                    P2 = LPoints[t].ToUtm(true);

                Dist = P1.Distance(P2);
                Cmp += Dist;
                // Carrying the projected P2 forward means each point is projected only once.
                P1 = P2;
            }
            // Clearing after the loop keeps the first point's zone out of later conversions.
            CoordinateSystemConversion.oldOrigin = null;

            return Cmp;
        }

        /// <summary>
        /// Returns the polygon area in square meters
        /// </summary>
        public static double Area(this List<Point> LPoints)
        {
            // Computes the area with the trapezoid (shoelace) sum over each edge, including the
            // closing edge back to the first point. It returns the absolute value, so clockwise
            // and counterclockwise rings give the same result. Fewer than three points return 0.
            // Lat/long rings are projected first so the result is in square meters; projected
            // rings give square input units.
            if (!Licensing.ValidateFeature("FIELDDATA")) return 0;

            bool bLL = true;
            double a;
            double b;
            double B;
            double A = 0;

            if (LPoints.Count < 3)
                return A;

            if ((LPoints[0].X > 180 || LPoints[0].X < -180) && (LPoints[0].Y > 90 || LPoints[0].Y < -90))
                bLL = false;

            Point P1 = new Point();

            // Every point is converted on the zone of the first, as Distance does.
            CoordinateSystemConversion.oldOrigin = null;
            if (!bLL)
                P1 = LPoints[0];
            else
                P1 = LPoints[0].ToUtm(true);

            Point P2 = new Point();

            for (int t = 1; t < LPoints.Count; t++)
            {
                if (!bLL)
                    P2 = LPoints[t];
                else
                    P2 = LPoints[t].ToUtm(true);
                // Each edge adds the mean Y times the X change. Example for the square
                // (0,0),(1,0),(1,1),(0,1): the edges give 0, 0, 1·(-1) = -1 and 0 for the closing
                // edge, so A = -1 and the result is 1.
                B = (P2.Y + P1.Y) / 2;
                a = P2.X - P1.X;
                b = B * a;
                A += b;
                P1 = P2;
            }

            // The closing edge runs from the last point back to the first, which is projected
            // again while oldOrigin still holds the first point's zone.
            if (!bLL)
                P2 = LPoints[0];
            else
                P2 = LPoints[0].ToUtm(true);
            CoordinateSystemConversion.oldOrigin = null;

            B = (P2.Y + P1.Y) / 2;
            a = P2.X - P1.X;
            b = B * a;
            A += b;

            return System.Math.Abs(A); // Sq Meters
        }

        /// <summary>
        /// Returns the polygon area in square meters
        /// </summary>
        public static double Area(this List<List<Point>> LLPoints)
        {
            // Adds each ring's absolute area, so every ring counts positively whatever its
            // orientation; an empty outer list gives 0.
            double dblArea = 0;
            foreach (List<Point> LPoints in LLPoints)
            {
                dblArea += LPoints.Area();
            }
            return dblArea; // Sq Meters
        }

        public static double Heading(Point A, Point B)
        {
            return TeltanoMath.Heading(A.X, A.Y, B.X, B.Y);
        }

        /// <summary>
        /// Returns the closest point in a list
        /// </summary>
        public static int ClosestPoint(this Point point, List<Point> LPoints, out double distance)
        {
            // Compares raw Euclidean distances without any projection, so lat/long input is
            // compared in degrees. Ties keep the earlier index because the test is strict.
            if (!Licensing.ValidateFeature("FIELDDATA"))
            {
                distance = 0;
                return 0;
            }

            double baseX = point.X;
            double baseY = point.Y;

            // With an empty list, or no point closer than 999999999, the method returns -1 and
            // leaves distance at 9999999999, so callers must check for -1 before indexing.
            int index = -1;
            double closestDistance = 999999999;
            distance = 9999999999;

            for (int i = 0; i < LPoints.Count; i++)
            {
                Point pt = LPoints[i];
                double valX = pt.X;
                double valY = pt.Y;
                double dist = System.Math.Sqrt(System.Math.Pow(valX - baseX, 2) + System.Math.Pow(valY - baseY, 2));
                if (dist < closestDistance)
                {
                    closestDistance = dist;
                    index = i;
                    distance = dist;
                }
            }
            return index;
        }

        /// <summary>
        /// Calcula a coordenada a partir de um ângulo e uma distância (ponto base opcional)
        /// Retorna a coordenada relativa a origem ou ao ponto base caso passado como parâmetro
        /// </summary>
        public static Point CalculateCoordinate(double Angle, double Distance, Point refPt = null)
        {
            // Angle is in radians from +X counterclockwise, as Angle returns it. Example: Angle
            // π/2, Distance 10 and refPt (5,5) give about (5,15). Without refPt the offset is
            // taken from the origin.
            if (!Licensing.ValidateFeature("FIELDDATA")) return null;

            Point Coordinate = new Point();
            if (refPt == null)
                Coordinate = new Point(Distance * System.Math.Cos(Angle), Distance * System.Math.Sin(Angle));
            else
                Coordinate = new Point(Distance * System.Math.Cos(Angle) + refPt.X, Distance * System.Math.Sin(Angle) + refPt.Y);

            return Coordinate;
        }

        /// <summary>
        /// Returns the bouding box from a point list
        /// </summary>
        public static void GetEnvelope(this List<Point> LPoints, out Point Minimum, out Point Maximum)
        {
            if (!Licensing.ValidateFeature("FIELDDATA"))
            {
                Minimum = Maximum = null;
                return;
            }

            // LINQ Min and Max throw InvalidOperationException on an empty list. Minimum holds the
            // smallest X and Y and Maximum the largest, and neither needs to be a point of the
            // list.
            double x1 = LPoints.Min(x => x.X);
            double x2 = LPoints.Max(x => x.X);
            double y1 = LPoints.Min(x => x.Y);
            double y2 = LPoints.Max(x => x.Y);

            Minimum = new Point(x1, y1);
            Maximum = new Point(x2, y2);
        }

        /// <summary>
        /// Returns the bouding box from a point list
        /// </summary>
        public static List<Point> GetEnvelope(this List<Point> LPoints)
        {
            if (!Licensing.ValidateFeature("FIELDDATA")) return null;

            double x1 = LPoints.Min(x => x.X);
            double x2 = LPoints.Max(x => x.X);
            double y1 = LPoints.Min(x => x.Y);
            double y2 = LPoints.Max(x => x.Y);

            // The corners run min, (minX,maxY), max, (maxX,minY); for min (0,0) and max (2,3) the
            // ring is (0,0),(0,3),(2,3),(2,0). The densifying methods read X of these corners in
            // order, so the first two share the minimum X and the last two the maximum X.
            List<Point> lOut = new List<Point>() {
                new Point() { X = x1, Y = y1},
                new Point() { X = x1, Y = y2},
                new Point() { X = x2, Y = y2},
                new Point() { X = x2, Y = y1}
            };
            return lOut;
        }

        /// <summary>
        /// Converts from Polar to Cartesian
        /// </summary>
        private static Point PolarPT(Point pPt, double dAng, double dDis)
        {
            // Same offset as CalculateCoordinate with a base point, but with no feature check; the
            // densifying methods call it once per generated point.
            return new Point(pPt.X + dDis * System.Math.Cos(dAng), pPt.Y + dDis * System.Math.Sin(dAng));
        }

        /// <summary>
        /// Creates a list of coordinates with a defined maximum spacing 
        /// </summary>
        public static List<Point> Espacamento_Minimo(this List<Point> COORDS, double DMAX)
        {
            // Returns the coordinates with points inserted on every segment so no gap reaches
            // DMAX, keeping the input points. Lat/long input is worked in UTM, and every output
            // point, inputs included, goes through ToUtm and ToLatLong; projected input is
            // returned in its own units. Fewer than two points give an empty list.
            if (!Licensing.ValidateFeature("FIELDDATA")) return null;

            bool DoubleZones = false;
            List<Point> vCoordOut = new List<Point>();
            bool ISLL = true;

            if (COORDS.Count < 2)
                return vCoordOut;

            string MEM_CYLINDER = string.Empty;
            int dMEM_CYLINDER = 0;

            Point P1, P2;

            // Only the first coordinate decides whether the whole list is treated as lat/long.
            if (!COORDS[0].IsLatLong())
                ISLL = false;
            else
            {
                List<Point> vEnv = COORDS.GetEnvelope();
                int zn1, zn2;
                // Zone numbers use ceil((lon + 180) / 6); for lon -45 this is ceil(22.5) = 23.
                // Corners 0 and 1 share the minimum X, so the loop compares the zones of the
                // minimum and maximum longitude and sets DoubleZones on the first mismatch.
                // oldOrigin is cleared only while the corners agree.
                dMEM_CYLINDER = zn1 = zn2 = (int)System.Math.Ceiling((vEnv[0].X + 180) / 6);
                for (int i = 1; i < vEnv.Count; i++)
                {
                    zn2 = (int)System.Math.Ceiling((vEnv[i].X + 180) / 6);
                    if (zn2 != zn1)
                    {
                        DoubleZones = true;
                        break;
                    }
                    else
                    {
                        CoordinateSystemConversion.oldOrigin = null;
                        DoubleZones = false;
                    }
                }

                // The hemisphere comes from the first point alone, and a latitude of exactly 0
                // counts as south. The zone for converting back is then taken from the first
                // point, replacing the envelope value.
                if (COORDS[0].Y > 0)
                    MEM_CYLINDER = "N";
                else
                    MEM_CYLINDER = "S";
                dMEM_CYLINDER = (int)System.Math.Ceiling((COORDS[0].X + 180) / 6);
            }

            P1 = new Point();
            P2 = new Point();

            for (int i = 0; i < COORDS.Count; i++)
            {
                if (!ISLL)
                    P2 = COORDS[i];
                else
                    P2 = COORDS[i].ToUtm(DoubleZones);

                if (i > 0)
                {
                    // Distância entre os pontos
                    double Dist = System.Math.Sqrt(System.Math.Pow(P2.X - P1.X, 2) + System.Math.Pow(P2.Y - P1.Y, 2));
                    double Ang = System.Math.Atan2(P2.Y - P1.Y, P2.X - P1.X);

                    // n = trunc(Dist / DMAX) points are inserted at multiples of Dist / (n + 1),
                    // so each piece is shorter than DMAX. Example: Dist 25 and DMAX 10 give n 2
                    // and points at about 8.33 and 16.67. A DMAX of zero makes Convert.ToInt32
                    // throw OverflowException.
                    for (int q = 1; q < System.Convert.ToInt32(System.Math.Truncate(Dist / DMAX)) + 1; q++)
                    {
                        if (!ISLL)
                            vCoordOut.Add(PolarPT(P1, Ang, Dist / (System.Convert.ToInt32(System.Math.Truncate(Dist / DMAX)) + 1) * q));
                        else
                            vCoordOut.Add(PolarPT(P1, Ang, Dist / (System.Convert.ToInt32(System.Math.Truncate(Dist / DMAX)) + 1) * q).ToLatLong(dMEM_CYLINDER, MEM_CYLINDER));
                    }
                }
                // The segment's end point is added after its inserted points and becomes the next
                // start. The first point is added with no insertions because i is 0.
                if (!ISLL)
                    vCoordOut.Add(P2);
                else
                    vCoordOut.Add(P2.ToLatLong(dMEM_CYLINDER, MEM_CYLINDER));
                P1 = P2;
            }
            return vCoordOut;
        }

        /// <summary>
        /// Creates a list of indivisible sections
        /// </summary>
        public static List<List<Point>> Espacamento_WELVEDEX(this List<Point> COORDS, double DMAX)
        {
            // Builds extra points along the line and returns them in chunks. A two-point line gets
            // its midpoint. In longer lines, a segment longer than DMAX whose heading differs from
            // the next segment's gets five extra points: at 0.150 and 0.250 from each end and at
            // the middle. Lat/long handling and the choice of zone and hemisphere follow
            // Espacamento_Minimo. Fewer than two points give an empty list.
            if (!Licensing.ValidateFeature("FIELDDATA")) return null;

            bool DoubleZones = false;
            bool ISLL = true;

            if (COORDS.Count < 2)
                return new List<List<Point>>();

            string MEM_CYLINDER = string.Empty;
            int dMEM_CYLINDER = 0;

            List<Point> vCoordOut = new List<Point>();
            List<List<Point>> vRet = new List<List<Point>>();

            Point P1, P2, vLL;
            bool LastPoint = false;

            if (!COORDS[0].IsLatLong())
                ISLL = false;
            else
            {
                List<Point> vEnv = COORDS.GetEnvelope();
                int zn1, zn2;
                dMEM_CYLINDER = zn1 = zn2 = (int)System.Math.Ceiling((vEnv[0].X + 180) / 6);
                for (int i = 1; i < vEnv.Count; i++)
                {
                    zn2 = (int)System.Math.Ceiling((vEnv[i].X + 180) / 6);
                    if (zn2 != zn1)
                    {
                        DoubleZones = true;
                        break;
                    }
                    else
                    {
                        CoordinateSystemConversion.oldOrigin = null;
                        DoubleZones = false;
                    }
                }

                if (COORDS[0].Y > 0)
                    MEM_CYLINDER = "N";
                else
                    MEM_CYLINDER = "S";
                dMEM_CYLINDER = (int)System.Math.Ceiling((COORDS[0].X + 180) / 6);
            }

            P1 = new Point();
            P2 = new Point();
            vLL = new Point();
            for (int i = 0; i < COORDS.Count; i++)
            {
                // A chunk is closed once it holds 1990 points, and the next chunk starts with its
                // last point so consecutive chunks join. The test runs before each input point,
                // and one point can add up to six entries, so a chunk may reach 1995.
                if (vCoordOut.Count >= 1990)
                {
                    vRet.Add(vCoordOut);
                    vCoordOut = new List<Point>() { vCoordOut.Last() };
                }

                if (i != COORDS.Count - 1)
                    LastPoint = false;
                else
                    LastPoint = true;

                // vLL is the following coordinate, projected like P2, so the heading of the next
                // segment is known; it is null at the last point.
                if (!ISLL)
                {
                    P2 = COORDS[i];
                    if (!LastPoint)
                        vLL = COORDS[i + 1];
                    else
                        vLL = null;
                }
                else
                {
                    P2 = COORDS[i].ToUtm(DoubleZones);
                    if (!LastPoint)
                        vLL = COORDS[i + 1].ToUtm(DoubleZones);
                    else
                        vLL = null;
                }

                if (i > 0)
                {
                    // Distância entre os pontos
                    double Dist = System.Math.Sqrt(System.Math.Pow(P2.X - P1.X, 2) + System.Math.Pow(P2.Y - P1.Y, 2));
                    double Ang = System.Math.Atan2(P2.Y - P1.Y, P2.X - P1.X);
                    // At the last point the next heading is the reverse of the current segment and
                    // differs by π, so a final segment longer than DMAX always gets the extra
                    // points. Headings are compared rounded to three decimals of a radian, so
                    // straight runs get none.
                    double AngNext = Ang;
                    if (!LastPoint)
                        AngNext = System.Math.Atan2(vLL.Y - P2.Y, vLL.X - P2.X);
                    else
                        AngNext = System.Math.Atan2(P1.Y - P2.Y, P1.X - P2.X);

                    // With only two coordinates the midpoint is added whatever DMAX is.
                    if (COORDS.Count == 2)
                    {
                        if (!ISLL)
                            vCoordOut.Add(PolarPT(P1, Ang, Dist / 2));
                        else
                            vCoordOut.Add(PolarPT(P1, Ang, Dist / 2).ToLatLong(dMEM_CYLINDER, MEM_CYLINDER));
                    }
                    else if (COORDS.Count > 2 && Dist > DMAX && System.Math.Round(Ang, 3) != System.Math.Round(AngNext, 3))
                    {
                        if (!ISLL)
                        {
                            vCoordOut.Add(PolarPT(P1, Ang, 0.150));
                            vCoordOut.Add(PolarPT(P1, Ang, 0.250));
                            vCoordOut.Add(PolarPT(P1, Ang, Dist / 2));
                            vCoordOut.Add(PolarPT(P1, Ang, Dist - 0.250));
                            vCoordOut.Add(PolarPT(P1, Ang, Dist - 0.150));
                        }
                        else
                        {
                            vCoordOut.Add(PolarPT(P1, Ang, 0.150).ToLatLong(dMEM_CYLINDER, MEM_CYLINDER));
                            vCoordOut.Add(PolarPT(P1, Ang, 0.250).ToLatLong(dMEM_CYLINDER, MEM_CYLINDER));
                            vCoordOut.Add(PolarPT(P1, Ang, Dist / 2).ToLatLong(dMEM_CYLINDER, MEM_CYLINDER));
                            vCoordOut.Add(PolarPT(P1, Ang, Dist - 0.250).ToLatLong(dMEM_CYLINDER, MEM_CYLINDER));
                            vCoordOut.Add(PolarPT(P1, Ang, Dist - 0.150).ToLatLong(dMEM_CYLINDER, MEM_CYLINDER));
                        }
                    }
                }

                if (!ISLL)
                    vCoordOut.Add(P2);
                else
                    vCoordOut.Add(P2.ToLatLong(dMEM_CYLINDER, MEM_CYLINDER));

                P1 = P2;

            }
            // The last chunk is added however few points it holds, so two or more coordinates
            // always give at least one chunk.
            vRet.Add(vCoordOut);
            vCoordOut = null;
            return vRet;
        }

        /// <summary>
        /// Converts from ll to utm
        /// </summary>
        public static Point ToUtm(this Point point, bool doubledZones = false)
        {
            // CoordinateSystemConversion.ToUtm takes north (Y) before east (X), the reverse of
            // Point's order.
            double dblNorth = point.Y;
            double dblEast = point.X;

            return CoordinateSystemConversion.ToUtm(dblNorth, dblEast, doubledZones);
        }

        /// <summary>
        /// Converts from ll to utm
        /// </summary>
        public static List<Point> ToUtm(this List<Point> LPoints, bool doubledZones = false)
        {
            // Converts each point in order with the same doubledZones flag and does not touch
            // oldOrigin.
            List<Point> vRet = new List<Point>();
            foreach (Point point in LPoints)
            {
                double dblNorth = point.Y;
                double dblEast = point.X;
                vRet.Add(CoordinateSystemConversion.ToUtm(dblNorth, dblEast, doubledZones));
            }

            return vRet;
        }

        /// <summary>
        /// Converts from utm to ll
        /// </summary>
        public static Point ToLatLong(this Point point, int zoneNumber, string hemisphere)
        {
            // The inverse conversion takes easting, then northing, plus an explicit zone and
            // hemisphere, so points projected from several zones must be converted back with the
            // single zone given.
            double dblNorth = point.Y;

            return CoordinateSystemConversion.ToLatLong(point.X, dblNorth, zoneNumber, hemisphere);
        }

        /// <summary>
        /// Converts from utm to ll
        /// </summary>
        public static List<Point> ToLatLong(this List<Point> LPoints, int zoneNumber, string hemisphere)
        {
            List<Point> vRet = new List<Point>();
            foreach (Point point in LPoints)
            {
                double dblNorth = point.Y;
                double dblEast = point.X;
                vRet.Add(CoordinateSystemConversion.ToLatLong(dblEast, dblNorth, zoneNumber, hemisphere));
            }

            return vRet;
        }

        public static string FindUTMZone(double lon, double lat)
        {
            return CoordinateSystemConversion.FindUTMZone(lon, lat);
        }

        public static string FindUTMZone(this Point point)
        {
            return CoordinateSystemConversion.FindUTMZone(point.X, point.Y);
        }

        public static string FindUTMZone(double lon, double lat, out int zoneNumber, out string hemisphere)
        {
            return CoordinateSystemConversion.FindUTMZone(lon, lat, out zoneNumber, out hemisphere);
        }

        public static string FindUTMZone(this Point point, out int zoneNumber, out string hemisphere)
        {
            return CoordinateSystemConversion.FindUTMZone(point.X, point.Y, out zoneNumber, out hemisphere);
        }

        public static bool IsLatLong(double X)
        {
            return CoordinateSystemConversion.IsLatLong(X);
        }

        public static bool IsLatLong(double X, double Y)
        {
            return CoordinateSystemConversion.IsLatLong(X, Y);
        }

        /// <summary>
        /// Espacamento_Minimo, Espacamento_WELVEDEX and ToCoverage use this on the first point to
        /// decide whether a list is lat/long. Distance, Length and Area use their own range test
        /// instead.
        /// </summary>
        public static bool IsLatLong(this Point point)
        {
            return CoordinateSystemConversion.IsLatLong(point.X, point.Y);
        }

        /// <summary>
        /// Convert points in centerline to waterline
        /// </summary>
        public static List<List<Point>> ToCoverage(this List<Point> LPoints, double width, double? maxDist = null)
        {
            // Builds one four-point ring per centerline point, width wide, covering from the
            // midpoint before each point to the midpoint after it. Consecutive points are gathered
            // into groups. A group closes when the heading turns 25° or more from the group's
            // first heading, when 15 units have accumulated, at a segment longer than maxDist, or
            // at the last point. Each closed group is drawn at once, with the cross edges rotating
            // in equal steps from its first to its last heading so bends are smoothed.
            if (!Licensing.ValidateFeature("FIELDDATA")) return null;

            // Parametros
            double Cobert = 15; //distancia máxima pra aplicar abertura
            double Angulo = 25; //angulo máximo pra aplicar abertura
            double maxDistInternal = double.MaxValue; //distancia máxima permitida
            // A missing, zero or negative maxDist leaves every segment joined.
            if (maxDist.HasValue && maxDist.Value > 0)
                maxDistInternal = maxDist.Value;

            List<List<Point>> coverage = new List<List<Point>>();
            if (LPoints.Count >= 2)
            {
                // Lat/long is decided from the first point, and that point's zone and hemisphere
                // are used to convert every ring back.
                bool LL = LPoints[0].IsLatLong();

                int angZ = 0;
                string angH = "S";
                if (LL)
                {
                    LPoints[0].FindUTMZone(out angZ, out angH);
                }


                Point pBase = null;
                Point pNext = null;
                Point pEsq1 = null;
                Point pEsq2 = null;
                Point pDir1 = null;
                Point pDir2 = null;
                Point p1 = null;
                Point p2 = null;

                double dist_1 = 0;
                // AngAnt holds the headings, in degrees, of the open group, while vPoint and vDist
                // hold its points and segment lengths. AngAntT, vPointGroup and vPointDistGroup
                // receive closed groups in matching order, and drawing reads their last entries.
                List<double> AngAnt = new List<double>();
                List<List<double>> AngAntT = new List<List<double>>();
                bool aberturaAngl = false;
                bool aberturaDist = false;

                List<List<Point>> vPointGroup = new List<List<Point>>();
                List<Point> vPoint = new List<Point>();
                List<double> vDist = new List<double>();
                List<List<double>> vPointDistGroup = new List<List<double>>();

                double cobertAcc = 0;

                for (int i = 0; i < LPoints.Count; i++)
                {
                    if (LL)
                        pBase = LPoints[i].ToUtm();
                    else
                        pBase = LPoints[i];

                    if (i < LPoints.Count - 1)
                    {
                        if (LL)
                            pNext = LPoints[i+1].ToUtm();
                        else
                            pNext = LPoints[i+1];

                        // Distance and Angle run on projected points here; Distance is called
                        // twice per segment with the same result.
                        if (pBase.Distance(pNext) <= maxDistInternal)
                        {
                            aberturaDist = false;
                            dist_1 = pBase.Distance(pNext);
                            double Ang = pBase.Angle(pNext);
                            cobertAcc += dist_1;

                            double AngI = TeltanoMath.rad2deg(Ang);
                            // The turn is measured from the group's first heading, not the
                            // previous one, and wrapped to at most 180. Example: a first heading
                            // of 350 and a current one of 20 give 330, wrapped to 30, which closes
                            // the group.
                            if (AngAnt.Count > 0)
                            {
                                double vBackAng = AngAnt.Last();
                                double val = System.Math.Abs(AngAnt.First() - AngI);
                                if (val > 180)
                                    val = 360 - val;
                                // cobertAcc counts distance added since the group started, but the
                                // group's first segment is reset to zero. With 5-unit segments the
                                // fourth segment reaches 15 and closes a group of three points.
                                if (val >= Angulo || cobertAcc >= Cobert)
                                {
                                    // The closed group keeps its first and last headings for
                                    // drawing. The new group starts with that last heading, so its
                                    // turn is measured from where the previous group ended, and
                                    // the current point then joins it.
                                    AngAntT.Add(new List<double>() { AngAnt.First(), AngAnt.Last() });
                                    vPointGroup.Add(vPoint);
                                    vPoint = new List<Point>();
                                    vPointDistGroup.Add(vDist);
                                    vDist = new List<double>();
                                    AngAnt.Clear();
                                    AngAnt.Add(vBackAng);
                                    aberturaAngl = true;
                                    cobertAcc = 0;
                                }
                                else
                                    aberturaAngl = false;

                                AngAnt.Add(AngI);
                                vPoint.Add(pBase);
                                vDist.Add(dist_1);
                            }
                            else
                            {
                                AngAnt.Add(AngI);
                                vPoint.Add(pBase);
                                vDist.Add(dist_1);
                                cobertAcc = 0;
                            }
                        }
                        else
                        {
                            // A segment longer than maxDist closes the group with the current
                            // point. A point with no open group gets heading 0 and length 0, so it
                            // is drawn as a line across, width wide. Otherwise dist_1 and the last
                            // heading still belong to the previous segment, and the point's ring
                            // extends along them.
                            if (AngAnt.Count == 0)
                            {
                                AngAnt.Add(0);
                                dist_1 = 0;
                            }

                            AngAntT.Add(new List<double>() { AngAnt.First(), AngAnt.Last() });

                            vPoint.Add(pBase);
                            vPointGroup.Add(vPoint);
                            vPoint = new List<Point>();

                            vDist.Add(dist_1);
                            vPointDistGroup.Add(vDist);
                            vDist = new List<double>();

                            aberturaDist = true;
                            cobertAcc = 0;

                            pNext = null;
                        }
                    }
                    else
                    {
                        // The last point closes the open group the same way, reusing the previous
                        // segment's length and heading.
                        if (AngAnt.Count == 0)
                        {
                            AngAnt.Add(0);
                            dist_1 = 0;
                        }

                        AngAntT.Add(new List<double>() { AngAnt.First(), AngAnt.Last() });

                        vPoint.Add(pBase);

                        vPointGroup.Add(vPoint);
                        vPoint = new List<Point>();

                        vDist.Add(dist_1);
                        vPointDistGroup.Add(vDist);
                        vDist = new List<double>();

                        aberturaAngl = true;
                        pNext = null;
                    }

                    // A group is drawn in the iteration that closes it, before the next point is
                    // read.
                    if (aberturaAngl || aberturaDist)
                    {
                        List<Point> vTempPts = vPointGroup.Last();
                        List<double> vTemp = AngAntT.Last();
                        double TempF = vTemp[0];
                        double TempS = vTemp[1];
                        double Diff = TempF - TempS;

                        // Diff is unwrapped only near ±360. Example: first 350 and last 10 give
                        // 340, which becomes -20; with four points fracDiff is -5, so the end
                        // edges turn to 355, 0, 5 and 10.
                        if (Diff >= 360 - Angulo)
                            Diff -= 360;
                        else if (Diff <= Angulo - 360)
                            Diff += 360;

                        double fracDiff = Diff / vTempPts.Count;

                        List<double> vTempD = vPointDistGroup.Last();

                        double refAngF = TeltanoMath.deg2rad(TempF);
                        for (int q = 0; q < vTempPts.Count; q++)
                        {
                            Point QTempPt = vTempPts[q];
                            double QTempDist = vTempD[q];
                            double angNext = refAngF;
                            if (q < vTempPts.Count - 1)
                                angNext = QTempPt.Angle(vTempPts[q + 1]);
                            else
                                angNext = TeltanoMath.deg2rad(TempS);

                            // The first ring of a chain starts half a segment behind the point.
                            // Later rings start at the previous ring's end, pEsq2, and reuse its
                            // far corners p2 and p1 as their near corners, so rings share edges
                            // without gaps.
                            if (pEsq1 == null)
                                pEsq1 = CalculateCoordinate(refAngF + System.Math.PI, QTempDist / 2, QTempPt);
                            else
                                pEsq1 = pEsq2;

                            // pEsq2 sits half a segment ahead along the point's own segment
                            // heading, which is the group's last heading for its final point, so
                            // it is the segment midpoint.
                            pEsq2 = CalculateCoordinate(angNext, QTempDist / 2, QTempPt);

                            // -π/2 puts a corner on the right of the heading and +π/2 on the left
                            // in a Y-up frame, so each ring runs right start, left start, left
                            // end, right end without crossing.
                            if (pDir1 == null)
                                pDir1 = CalculateCoordinate(refAngF - System.Math.PI / 2, width / 2, pEsq1);
                            else
                                pDir1 = p2;

                            if (pDir2 == null)
                                pDir2 = CalculateCoordinate(refAngF + System.Math.PI / 2, width / 2, pEsq1);
                            else
                                pDir2 = p1;

                            // The end edge uses the heading after this point's step, so the last
                            // point's end edge lies at the group's last heading.
                            refAngF = refAngF - TeltanoMath.deg2rad(fracDiff);

                            p1 = CalculateCoordinate(refAngF + System.Math.PI / 2, width / 2, pEsq2);
                            p2 = CalculateCoordinate(refAngF - System.Math.PI / 2, width / 2, pEsq2);

                            if (LL)
                                coverage.Add(new List<Point>() { pDir1.ToLatLong(angZ, angH), pDir2.ToLatLong(angZ, angH), p1.ToLatLong(angZ, angH), p2.ToLatLong(angZ, angH) });
                            else
                                coverage.Add(new List<Point>() { pDir1, pDir2, p1, p2 });

                        }
                        // Only a gap breaks the chain. The corners and AngAnt are reset so the
                        // next segment starts a fresh group and a new first ring, whereas after a
                        // turn break the corners carry on into the next group.
                        if (aberturaDist)
                        {
                            pDir2 = null;
                            pDir1 = null;
                            pEsq1 = null;
                            AngAnt.Clear();
                        }
                        aberturaDist = false;
                        aberturaAngl = false;

                    }
                }
            }
            return coverage;
        }

        /// <summary>
        /// Convert points in centerline to waterline
        /// </summary>
        public static List<List<Point>> ToCoverage(this List<Point> LPoints, List<double> LWidth, double? maxDist = null)
        {
            // Works like the single-width ToCoverage, except that each ring takes its width from
            // LWidth at the point's index. LWidth therefore needs at least as many entries as
            // LPoints, or indexing throws ArgumentOutOfRangeException.
            if (!Licensing.ValidateFeature("FIELDDATA")) return null;

            // Parametros
            double Cobert = 15; //distancia máxima pra aplicar abertura
            double Angulo = 25; //angulo máximo pra aplicar abertura
            double maxDistInternal = double.MaxValue; //distancia máxima permitida
            if (maxDist.HasValue && maxDist.Value > 0)
                maxDistInternal = maxDist.Value;

            List<List<Point>> coverage = new List<List<Point>>();
            if (LPoints.Count >= 2)
            {
                bool LL = LPoints[0].IsLatLong();

                int angZ = 0;
                string angH = "S";
                if (LL)
                {
                    LPoints[0].FindUTMZone(out angZ, out angH);
                }


                Point pBase = null;
                Point pNext = null;
                Point pEsq1 = null;
                Point pEsq2 = null;
                Point pDir1 = null;
                Point pDir2 = null;
                Point p1 = null;
                Point p2 = null;

                double dist_1 = 0;
                List<double> AngAnt = new List<double>();
                List<List<double>> AngAntT = new List<List<double>>();
                bool aberturaAngl = false;
                bool aberturaDist = false;

                List<List<Point>> vPointGroup = new List<List<Point>>();
                List<Point> vPoint = new List<Point>();
                List<double> vDist = new List<double>();
                List<List<double>> vPointDistGroup = new List<List<double>>();

                double cobertAcc = 0;
                int rendered = 0;

                for (int i = 0; i < LPoints.Count; i++)
                {
                    double width = LWidth[i];

                    if (LL)
                        pBase = LPoints[i].ToUtm();
                    else
                        pBase = LPoints[i];

                    if (i < LPoints.Count - 1)
                    {
                        if (LL)
                            pNext = LPoints[i + 1].ToUtm();
                        else
                            pNext = LPoints[i + 1];

                        if (pBase.Distance(pNext) <= maxDistInternal)
                        {
                            aberturaDist = false;
                            dist_1 = pBase.Distance(pNext);
                            double Ang = pBase.Angle(pNext);
                            cobertAcc += dist_1;

                            double AngI = TeltanoMath.rad2deg(Ang);
                            if (AngAnt.Count > 0)
                            {
                                double vBackAng = AngAnt.Last();
                                double val = System.Math.Abs(AngAnt.First() - AngI);
                                if (val > 180)
                                    val = 360 - val;
                                if (val >= Angulo || cobertAcc >= Cobert)
                                {
                                    AngAntT.Add(new List<double>() { AngAnt.First(), AngAnt.Last() });
                                    vPointGroup.Add(vPoint);
                                    vPoint = new List<Point>();
                                    vPointDistGroup.Add(vDist);
                                    vDist = new List<double>();
                                    AngAnt.Clear();
                                    AngAnt.Add(vBackAng);
                                    aberturaAngl = true;
                                    cobertAcc = 0;
                                }
                                else
                                    aberturaAngl = false;

                                AngAnt.Add(AngI);
                                vPoint.Add(pBase);
                                vDist.Add(dist_1);
                            }
                            else
                            {
                                AngAnt.Add(AngI);
                                vPoint.Add(pBase);
                                vDist.Add(dist_1);
                                cobertAcc = 0;
                            }
                        }
                        else
                        {
                            if (AngAnt.Count == 0)
                            {
                                AngAnt.Add(0);
                                dist_1 = 0;
                            }

                            AngAntT.Add(new List<double>() { AngAnt.First(), AngAnt.Last() });

                            vPoint.Add(pBase);
                            vPointGroup.Add(vPoint);
                            vPoint = new List<Point>();

                            vDist.Add(dist_1);
                            vPointDistGroup.Add(vDist);
                            vDist = new List<double>();

                            aberturaDist = true;
                            cobertAcc = 0;

                            pNext = null;
                        }
                    }
                    else
                    {
                        if (AngAnt.Count == 0)
                        {
                            AngAnt.Add(0);
                            dist_1 = 0;
                        }

                        AngAntT.Add(new List<double>() { AngAnt.First(), AngAnt.Last() });

                        vPoint.Add(pBase);

                        vPointGroup.Add(vPoint);
                        vPoint = new List<Point>();

                        vDist.Add(dist_1);
                        vPointDistGroup.Add(vDist);
                        vDist = new List<double>();

                        aberturaAngl = true;
                        pNext = null;
                    }

                    if (aberturaAngl || aberturaDist)
                    {
                        List<Point> vTempPts = vPointGroup.Last();
                        List<double> vTemp = AngAntT.Last();
                        double TempF = vTemp[0];
                        double TempS = vTemp[1];
                        double Diff = TempF - TempS;

                        if (Diff >= 360 - Angulo)
                            Diff -= 360;
                        else if (Diff <= Angulo - 360)
                            Diff += 360;

                        double fracDiff = Diff / vTempPts.Count;

                        List<double> vTempD = vPointDistGroup.Last();

                        double refAngF = TeltanoMath.deg2rad(TempF);
                        for (int q = 0; q < vTempPts.Count; q++)
                        {
                            Point QTempPt = vTempPts[q];
                            double QTempDist = vTempD[q];
                            double angNext = refAngF;
                            if (q < vTempPts.Count - 1)
                                angNext = QTempPt.Angle(vTempPts[q + 1]);
                            else
                                angNext = TeltanoMath.deg2rad(TempS);

                            // rendered counts the points of groups already drawn, and every point
                            // belongs to one group drawn in order, so rendered + q is the point's
                            // index in LPoints. Except at the start of a chain, the near corners
                            // come from the previous ring, so a width change tapers across one
                            // ring.
                            width = LWidth[rendered + q];

                            if (pEsq1 == null)
                                pEsq1 = CalculateCoordinate(refAngF + System.Math.PI, QTempDist / 2, QTempPt);
                            else
                                pEsq1 = pEsq2;

                            pEsq2 = CalculateCoordinate(angNext, QTempDist / 2, QTempPt);

                            if (pDir1 == null)
                                pDir1 = CalculateCoordinate(refAngF - System.Math.PI / 2, width / 2, pEsq1);
                            else
                                pDir1 = p2;

                            if (pDir2 == null)
                                pDir2 = CalculateCoordinate(refAngF + System.Math.PI / 2, width / 2, pEsq1);
                            else
                                pDir2 = p1;

                            refAngF = refAngF - TeltanoMath.deg2rad(fracDiff);

                            p1 = CalculateCoordinate(refAngF + System.Math.PI / 2, width / 2, pEsq2);
                            p2 = CalculateCoordinate(refAngF - System.Math.PI / 2, width / 2, pEsq2);

                            if (LL)
                                coverage.Add(new List<Point>() { pDir1.ToLatLong(angZ, angH), pDir2.ToLatLong(angZ, angH), p1.ToLatLong(angZ, angH), p2.ToLatLong(angZ, angH) });
                            else
                                coverage.Add(new List<Point>() { pDir1, pDir2, p1, p2 });

                        }
                        // Advancing by the group's size keeps the width index aligned with the
                        // next group's first point.
                        rendered += vTempPts.Count;
                        if (aberturaDist)
                        {
                            pDir2 = null;
                            pDir1 = null;
                            pEsq1 = null;
                            AngAnt.Clear();
                        }
                        aberturaDist = false;
                        aberturaAngl = false;

                    }
                }
            }
            return coverage;
        }

        /// <summary>
        /// Convert points in centerline to waterline
        /// </summary>
        public static List<List<Point>> ToCoverage_old(this List<Point> LPoints, double width, double? maxDist = null)
        {
            // Draws one ring per point, from the midpoint before it to the midpoint after it, each
            // square to the point's own outgoing heading, with no grouping or smoothing. Example:
            // points (0,0), (10,0), (20,0) with width 4 give rings (-5,-2),(-5,2),(5,2),(5,-2) and
            // (5,-2),(5,2),(15,2),(15,-2).
            if (!Licensing.ValidateFeature("FIELDDATA")) return null;

            // Parametros
            double maxDistInternal = double.MaxValue; //distancia máxima permitida
            if (maxDist.HasValue && maxDist.Value > 0)
                maxDistInternal = maxDist.Value;

            List<List<Point>> coverage = new List<List<Point>>();
            if (LPoints.Count >= 2)
            {
                bool LL = LPoints[0].IsLatLong();

                int angZ = 0;
                string angH = "S";
                if (LL)
                {
                    LPoints[0].FindUTMZone(out angZ, out angH);
                }

                Point pBase = null;
                Point pNext = null;
                Point pEsq1 = null;
                Point pEsq2 = null;
                Point pDir1 = null;
                Point pDir2 = null;
                Point p1 = null;
                Point p2 = null;

                double ang_1 = 0;
                double dist_1 = 0;

                for (int i = 0; i < LPoints.Count; i++)
                {
                    if (LL)
                        pBase = LPoints[i].ToUtm();
                    else
                        pBase = LPoints[i];

                    if (i < LPoints.Count - 1)
                    {
                        if (LL)
                            pNext = LPoints[i + 1].ToUtm();
                        else
                            pNext = LPoints[i + 1];

                        // A segment longer than maxDist, and the last point, keep ang_1 and dist_1
                        // from the previous segment, so the ring extends along it. Setting pNext
                        // to null then ends the chain after this ring.
                        if (pBase.Distance(pNext) <= maxDistInternal)
                        {
                            dist_1 = pBase.Distance(pNext);
                            ang_1 = pBase.Angle(pNext);
                        }
                        else
                            pNext = null;
                    }
                    else
                    {
                        pNext = null;
                    }

                    if (pEsq1 == null)
                        pEsq1 = CalculateCoordinate(ang_1 + System.Math.PI, dist_1 / 2, pBase);
                    else
                        pEsq1 = pEsq2;

                    pEsq2 = CalculateCoordinate(ang_1, dist_1 / 2, pBase);

                    if (pDir1 == null)
                        pDir1 = CalculateCoordinate(ang_1 - System.Math.PI / 2, width / 2, pEsq1);
                    else
                        pDir1 = p2;

                    if (pDir2 == null)
                        pDir2 = CalculateCoordinate(ang_1 + System.Math.PI / 2, width / 2, pEsq1);
                    else
                        pDir2 = p1;

                    p1 = CalculateCoordinate(ang_1 + System.Math.PI / 2, width / 2, pEsq2);
                    p2 = CalculateCoordinate(ang_1 - System.Math.PI / 2, width / 2, pEsq2);

                    if (LL)
                        coverage.Add(new List<Point>() { pDir1.ToLatLong(angZ, angH), pDir2.ToLatLong(angZ, angH), p1.ToLatLong(angZ, angH), p2.ToLatLong(angZ, angH) });
                    else
                        coverage.Add(new List<Point>() { pDir1, pDir2, p1, p2 });

                    // Clearing the corners makes the next point start a fresh ring half a segment
                    // behind itself instead of joining across the gap.
                    if (pNext == null)
                    {
                        pDir2 = null;
                        pDir1 = null;
                        pEsq1 = null;
                    }

                }
            }
            return coverage;
        }
    }
}

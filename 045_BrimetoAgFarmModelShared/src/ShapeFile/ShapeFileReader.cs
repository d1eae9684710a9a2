/*
 * Reads a shapefile sequentially from its .shp, stepping the matching .dbf reader in lockstep so
 * that GetValues returns the attributes of the shape last returned by Read. The constructor checks
 * the header's file code. Each Read takes the 8-byte record header, advances the .dbf one row, and
 * dispatches on the shape type to a point, polyline, polygon or multipoint reader. Polyline and
 * polygon both decode parts through ReadMultiLines; polygons then sort rings into outer rings and
 * holes by winding and bounding-box containment. Counts read from the file are checked against the
 * remaining stream length before arrays are sized.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Brimeto.Ag.FarmModel.Spatial;

namespace Brimeto.Ag.FarmModel.Shared.ShapeFile
{
    public class ShapeFileReader : IDisposable
    {
        readonly DBaseReader dbfReader;
        readonly Stream shpStream;

        /// <summary>
        /// If opening either file or the header check fails, the part already opened is released
        /// before rethrowing.
        /// </summary>
        public ShapeFileReader(string shpPath)
        {

            try
            {
                shpStream = new FileStream(shpPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);

                var dbfPath = Path.ChangeExtension(shpPath, ".dbf");
                dbfReader = new DBaseReader(dbfPath);

                if (ToBigInt32(ReadBytes(100), 0) != 9994)
                {
                    throw new InvalidOperationException("Not a shape file");
                }
            }
            catch
            {
                Dispose();
                throw;
            }
        }

        /// <summary>
        /// Returns null at end of stream, but also for Null shape records and skipped types, so
        /// null alone does not signal the end.
        /// </summary>
        public IGeometry Read()
        {
            // The record number in the 8-byte header is skipped and the length is used only to pass
            // over types not handled; records are read one after another, not through the shx.
            var recordHeader = ReadBytes(8);
            if (recordHeader == null)
                return null;

            // The .dbf row is advanced before the shape is decoded, keeping GetValues tied to this
            // record.
            if (!dbfReader.Read())
                throw new InvalidOperationException("DBF ended too soon?");

            switch ((ShapeType)ReadInt32())
            {
                case ShapeType.Null: return null;
                case ShapeType.Point: return ReadPoint(CoordinateType.XY);
                case ShapeType.PolyLine: return ReadPolyline(CoordinateType.XY);
                case ShapeType.Polygon: return ReadPolygon(CoordinateType.XY);
                case ShapeType.MultiPoint: return ReadMultiPoint(CoordinateType.XY);
                case ShapeType.PointM: return ReadPoint(CoordinateType.XYM);
                case ShapeType.PolyLineM: return ReadPolyline(CoordinateType.XYM);
                case ShapeType.PolygonM: return ReadPolygon(CoordinateType.XYM);
                case ShapeType.MultiPointM: return ReadMultiPoint(CoordinateType.XYM);
                case ShapeType.PointZ: return ReadPoint(CoordinateType.XYZM);
                case ShapeType.PolyLineZ: return ReadPolyline(CoordinateType.XYZM);
                case ShapeType.PolygonZ: return ReadPolygon(CoordinateType.XYZM);
                case ShapeType.MultiPointZ: return ReadMultiPoint(CoordinateType.XYZM);
            }

            // pass over the rest of the record content, the length being in 16-bit words
            var remaining = ToBigInt32(recordHeader, 4) * 2 - 4;
            CheckCount(remaining, 1);
            ReadBytes(remaining);
            return null;
        }

        MultiLine ReadPolyline(CoordinateType type)
        {
            var result = new MultiLine();
            result.AddRange(ReadMultiLines(type));
            return result;
        }

        /// <summary>
        /// Rings read as outer get the holes whose bounding box lies inside theirs; a hole goes to
        /// the first outer ring that contains it and is removed so no later ring takes it. If no
        /// ring reads as outer, only the first ring becomes a polygon.
        /// </summary>
        MultiPolygon ReadPolygon(CoordinateType type)
        {
            var result = new MultiPolygon();

            // read the multilines (polygon lines) out of shape file
            var lines = ReadMultiLines(type);

            // try to find the outer ring of the polygon
            var outerRings = new List<Line>();

            // inner rings
            var innerRings = new List<Line>();
            foreach (var line in lines)
            {
                if (IsOuterRing(line))
                {
                    // may be a candidate for outer ring
                    outerRings.Add(line);
                }
                else
                {
                    // surely a hole
                    innerRings.Add(line);
                }
            }

            // if there are 1 or more rings then do inner/outer matching
            if (outerRings.Count > 0 && innerRings.Count >= 0)
            {
                foreach (var outerRing in outerRings)
                {
                    // create a polygon with the current outer ring
                    var newPolygon = new Polygon { outerRing };

                    // find all the matching holes
                    foreach (var matchingInnerRing in innerRings.Where(innerRing => IsInnerRingInsideOuterRing(innerRing, outerRing)).ToList())
                    {
                        // add it to the current polygon
                        newPolygon.Add(matchingInnerRing);

                        // remove it from the original list of holes
                        innerRings.Remove(matchingInnerRing);
                    }

                    result.Add(newPolygon);
                }
            } // no outer ring found - use the first ring as the polygon
            else if (innerRings.Count > 0)
            {
                // Any further rings are not added in this case.
                result.Add(new Polygon() {innerRings[0]});
            }

            return result;
        }

        // checks if polygon ring is inside another other
        private bool IsInnerRingInsideOuterRing(Line innerRing, Line outerRing)
        {
            // Containment is tested on inclusive bounding boxes only, not on the ring shapes.
            var outerRingLongMin = outerRing.Min(p => p.Longitude);
            var outerRingLongMax = outerRing.Max(p => p.Longitude);
            var outerRingLatMin = outerRing.Min(p => p.Latitude);
            var outerRinglatMax = outerRing.Max(p => p.Latitude);

            var innerRingLongMin = innerRing.Min(p=> p.Longitude);
            var innerRingLongMax = innerRing.Max(p=> p.Longitude);
            var innerRingLatMin = innerRing.Min(p => p.Latitude);
            var innerRingLatMax = innerRing.Max(p => p.Latitude);

            return ( outerRingLongMin <= innerRingLongMin && outerRingLongMax >= innerRingLongMax
                && outerRingLatMin <= innerRingLatMin && outerRinglatMax >= innerRingLatMax);
        }

        // Sum (x2-x1)(y2+y1), where (x1,y1) and (x2,y2) are consecutive points
        // A negative result must have counter-clockwise winding order
        private bool IsOuterRing(Line ring)
        {
            // For the square (0,0),(0,1),(1,1),(1,0), only the edge from (0,1) to (1,1)
            // contributes: (1−0)(1+1) = 2 > 0, so the ring counts as outer. An empty ring sums to
            // 0 and is treated as a hole.
            double sum = 0;
            for (int j = 0; j < ring.Count; j++)
            {
                var p0 = ring[j];
                // The modulo wraps the last point back to the first; a duplicated closing point
                // adds a zero-length edge that contributes 0.
                var p1 = ring[(j+1)%ring.Count];
                sum += (p1.Longitude - p0.Longitude)*(p1.Latitude + p0.Latitude);
            }
            return sum > 0;
        }

        /// <summary>
        /// Decodes the part and point arrays shared by polyline and polygon records into one Line
        /// per part, attaching Z when present.
        /// </summary>
        List<Line> ReadMultiLines(CoordinateType type)
        {
            // Min & max coordinates
            ReadDouble();
            ReadDouble();
            ReadDouble();
            ReadDouble();

            int numParts = ReadInt32();
            var numPoints = ReadInt32();

            // Each count is checked to fit in the remaining bytes (4 per index, 16 per XY pair)
            // before an array is allocated from it.
            CheckCount(numParts, 4);
            var parts = new int[numParts];
            for (int i = 0; i < numParts; ++i)
            {
                parts[i] = ReadInt32();
            }

            CheckCount(numPoints, 2 * 8);
            for (int i = 0; i < numParts; ++i)
            {
                // Part starts must be non-decreasing and within 0..numPoints, so the per-part
                // lengths computed below are never negative.
                if (parts[i] < 0 || parts[i] > numPoints || (i > 0 && parts[i] < parts[i - 1]))
                {
                    throw new InvalidOperationException("Invalid part index");
                }
            }

            var points = new double[numPoints * 2];
            for (int i = 0; i < points.Length; ++i)
            {
                points[i] = ReadDouble();
            }

            double[] zvals = null;
            if (type == CoordinateType.XYZM)
            {
                // mins and maxes
                ReadDouble(); ReadDouble();

                zvals = new double[numPoints];
                for (int i = 0; i < zvals.Length; ++i)
                {
                    zvals[i] = ReadDouble();
                }
            }

            double[] mvals = null;
            // The M section is consumed to keep the stream positioned at the next record.
            if (type == CoordinateType.XYM || type == CoordinateType.XYZM)
            {
                // mins and maxes
                ReadDouble(); ReadDouble();
                
                mvals = new double[numPoints];
                for (int i = 0; i < mvals.Length; ++i)
                {
                    mvals[i] = ReadDouble();
                }
            }

            var result = new List<Line>();
            for (int linei = 0; linei < numParts; ++linei)
            {
                // last index = next line begin - 1
                var currPointsCount = (linei + 1 < numParts ? parts[linei + 1] : numPoints) - parts[linei];
                var line = new Line();
                for (int i = 0; i < currPointsCount; ++i)
                {
                    var pointIdx = parts[linei] + i;
                    var newPoint = new Point { Longitude = points[2 * pointIdx], Latitude = points[2 * pointIdx + 1] };
                    if (zvals != null)
                    {
                        newPoint.Altitude = zvals[pointIdx];
                    }
                    line.Add(newPoint);
                }
                result.Add(line);
            }
            return result;
        }

        Point ReadPoint(CoordinateType type)
        {
            var result = new Point();
            result.Longitude = ReadDouble();
            result.Latitude = ReadDouble();
            // Relies on the enum order XY < XYM < XYZM: a Z point reads Z and then M, and an M
            // point reads only M.
            if (type >= CoordinateType.XYZM)
            {
                result.Altitude = ReadDouble();
            }
            if (type >= CoordinateType.XYM)
            {
                ReadDouble();
            }
            return result;
        }

        /// <summary>
        /// Advances past a multipoint record's box, count, XY list and any Z and M sections.
        /// </summary>
        MultiPoint ReadMultiPoint(CoordinateType type)
        {
            var result = new MultiPoint();

            // 4 * double for min/max
            ReadBytes(4 * 8);
            
            var numPoints = ReadInt32();
            CheckCount(numPoints, 2 * 8);

            // consume pointlist
            ReadBytes(numPoints * 2 * 8);

            // consume Z values for xyzm-type
            if (type == CoordinateType.XYZM)
            {
                // min/max
                ReadBytes(2 * 8);

                // pointlist
                ReadBytes(numPoints * 8);
            }

            // consume m-values for xym & xyzm
            if (type == CoordinateType.XYM || type == CoordinateType.XYZM)
            {
                // min/max
                ReadBytes(2 * 8);

                // pointlist
                ReadBytes(numPoints * 8);
            }

            return result;
        }

        void CheckCount(int count, int itemSize)
        {
            // The long cast keeps count * itemSize from overflowing int.
            if (count < 0 || (long)count * itemSize > shpStream.Length - shpStream.Position)
            {
                throw new InvalidOperationException("Invalid record length");
            }
        }

        /// <summary>
        /// Returns null only when nothing is left to read; a shorter-than-requested read throws
        /// EndOfStreamException.
        /// </summary>
        byte[] ReadBytes(int count)
        {
            var buffer = new byte[count];
            int readCount = shpStream.Read(buffer, 0, buffer.Length);
            if (readCount == 0)
            {
                return null;
            }
            if (readCount != buffer.Length)
            {
                throw new EndOfStreamException();
            }

            return buffer;
        }

        int ReadInt32()
        {
            // BitConverter uses the machine byte order, which matches the little-endian body
            // fields on little-endian machines.
            return BitConverter.ToInt32(ReadBytes(4), 0);
        }

        double ReadDouble()
        {
            return BitConverter.Int64BitsToDouble(BitConverter.ToInt64(ReadBytes(8), 0));
        }

        public Dictionary<string, object> GetValues()
        {
            return dbfReader.GetValues();
        }

        /// <summary>
        /// Decodes a big-endian integer, as used for the file code and the record header fields.
        /// </summary>
        static int ToBigInt32(byte[] header, int index)
        {
            return header[index] << 24
                 | header[index + 1] << 16
                 | header[index + 2] << 8
                 | header[index + 3];
        }

        /// <summary>
        /// Null checks cover the constructor failing before both fields are set.
        /// </summary>
        public void Dispose()
        {
            if (shpStream != null)
            {
                shpStream.Dispose();
            }
            if (dbfReader != null)
            {
                dbfReader.Close();
            }
        }

        /// <summary>
        /// Member order matters, because ReadPoint compares these values with &gt;=.
        /// </summary>
        enum CoordinateType
        {
            XY,  // Lat/Lon
            XYM, // Lat/Lon/M
            XYZM,// Lat/Lon/Z/M
        }
    }
}

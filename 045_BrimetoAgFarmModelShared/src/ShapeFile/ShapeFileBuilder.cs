/*
 * Writes a shapefile set: geometry records go to a .shp file, an 8-byte offset and length entry
 * per record goes to a .shx file, and one attribute row per record goes through DBFBuilder to a
 * .dbf file with the same base name. The constructor writes placeholder headers. Each Write call
 * appends one record to all three files. Dispose patches the real file length and bounding box
 * into the .shp header and copies that header into the .shx. Polygons and lines share a multi-part
 * writer and points have their own, and both update the running header extents, so Dispose must be
 * called or the headers keep their placeholder values.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Brimeto.Ag.FarmModel.Spatial;

namespace Brimeto.Ag.FarmModel.Shared.ShapeFile
{
    public class ShapeFileBuilder : IDisposable
    {
        BinaryWriter _shapeFile;
        BinaryWriter _shxFile;
        DBFBuilder _dbfBuilder;
        /// <summary>
        /// One-based record number written into each .shp record header; it is advanced only after
        /// a record's geometry has been written.
        /// </summary>
        int _recordNum;
        ShapeType _shapeType;
        /// <summary>
        /// Extents over every record written so far, written into the .shp header by Dispose.
        /// </summary>
        double _hdrMinX, _hdrMinY, _hdrMaxX, _hdrMaxY, _hdrMinZ, _hdrMaxZ;

        /// <summary>
        /// Opens the .shp, .dbf and .shx files and writes a 100-byte .shp header whose length field
        /// counts only the header itself (50 words) and whose bounding box is zero. The .shx gets
        /// 100 zero bytes, which Dispose later overwrites.
        /// </summary>
        public ShapeFileBuilder(string filename, List<DBaseColumn> columns, ShapeType shapeType)
        {
            _shapeFile = new BinaryWriter(new FileStream(filename, FileMode.Create));
            var dbfPath = Path.ChangeExtension(filename, ".dbf");
            _dbfBuilder = new DBFBuilder(dbfPath, columns);

            var shxPath = Path.ChangeExtension(filename, ".shx");
            _shxFile = new BinaryWriter(new FileStream(shxPath, FileMode.Create));

            // file code = 9994
            _shapeFile.WriteBigEndian(9994);

            // Unused
            var unused = new byte[5 * 4];
            // Five unused integers fill bytes 4 to 23, so the file length lands at offset 24,
            // where Dispose seeks back to.
            _shapeFile.Write(unused, 0, unused.Length);

            // File length, will be set when closing
            _shapeFile.WriteBigEndian(50);

            // Version
            _shapeFile.Write(1000);

            // Version and shape type are written with BinaryWriter's little-endian Write, while
            // the file code and length use big-endian, because the format mixes the two byte
            // orders.
            _shapeType = shapeType;
            _shapeFile.Write((int)_shapeType);

            // Minimums start at MaxValue and maximums at MinValue, so the first coordinate written
            // replaces them.
            _hdrMinX = Double.MaxValue;
            _hdrMinY = Double.MaxValue;
            _hdrMinZ = Double.MaxValue;
            _hdrMaxX = Double.MinValue;
            _hdrMaxY = Double.MinValue;
            _hdrMaxZ = Double.MinValue;

            // Eight doubles fill bytes 36 to 99: the X/Y box, the Z range and the M range. Dispose
            // rewrites the box and, for Z types, the Z range; the M range stays zero.
            _shapeFile.Write(0.0d);
            _shapeFile.Write(0.0d);
            _shapeFile.Write(0.0d);
            _shapeFile.Write(0.0d);
            _shapeFile.Write(0.0d);
            _shapeFile.Write(0.0d);
            _shapeFile.Write(0.0d);
            _shapeFile.Write(0.0d);

            // Dummy header
            _shxFile.Write(new byte[100]);

            // Records are numbered from 1.
            _recordNum = 1;
        }

        /// <summary>
        /// True for the Z shape types; these also carry an M section, which IsShapeZorM accounts
        /// for.
        /// </summary>
        bool IsShapeZ
        {
            get
            {
                return _shapeType == ShapeType.PointZ || _shapeType == ShapeType.PolyLineZ || _shapeType == ShapeType.PolygonZ;
            }
        }

        bool IsShapeM
        {
            get
            {
                return _shapeType == ShapeType.PointM || _shapeType == ShapeType.PolyLineM || _shapeType == ShapeType.PolygonM;
            }
        }

        bool IsShapeZorM
        {
            get
            {
                return IsShapeZ || IsShapeM;
            }
        }

        /// <summary>
        /// Polygon families accept Polygon and MultiPolygon, point families accept Point, and
        /// polyline families accept Line and MultiLine. Any other geometry type throws here rather
        /// than returning false.
        /// </summary>
        bool IsValidShapeType(IGeometry geometry)
        {
            if (geometry is Polygon || geometry is MultiPolygon)
                return _shapeType == ShapeType.Polygon || _shapeType == ShapeType.PolygonZ || _shapeType == ShapeType.PolygonM;

            if (geometry is Point)
                return _shapeType == ShapeType.Point || _shapeType == ShapeType.PointZ || _shapeType == ShapeType.PointM;

            if (geometry is Line || geometry is MultiLine)
                return _shapeType == ShapeType.PolyLine || _shapeType == ShapeType.PolyLineZ || _shapeType == ShapeType.PolyLineM;

            throw new InvalidOperationException();
        }

        /// <summary>
        /// Writes, in order: the .shx offset of the record in 16-bit words, then the record number,
        /// then the content length to both files and the content itself via a helper, then the
        /// attribute row. For example, the first record starts right after the 100-byte header, so
        /// its .shx offset is 50.
        /// </summary>
        public bool Write(IGeometry geometry, IDictionary<string, object> values)
        {
            if (!IsValidShapeType(geometry))
            {
                throw new InvalidOperationException();
            }

            // All positions in the shp are in number of 16-bit words.

            _shxFile.WriteBigEndian((int)_shapeFile.BaseStream.Position / 2);

            // Record number, big-endian, forming the first half of the 8-byte record header.
            _shapeFile.WriteBigEndian(_recordNum);

            if (geometry is Polygon)
            {
                // A single polygon is wrapped so it takes the same multi-part path.
                var multiPolygon = new MultiPolygon();
                multiPolygon.Add((Polygon)geometry);
                WriteMultiPolygon(multiPolygon);
            }
            else if (geometry is MultiPolygon)
            {
                WriteMultiPolygon((MultiPolygon)geometry);
            }
            else if (geometry is Point)
            {
                WritePoint((Point)geometry);
            }
            else if (geometry is Line)
            {
                var multiLine = new MultiLine();
                multiLine.Add((Line)geometry);
                WriteMultiLine(multiLine);
            }
            else if (geometry is MultiLine)
            {
                WriteMultiLine((MultiLine)geometry);
            }
            else
            {
                return false;
            }

            _recordNum++;

            // One .dbf row per shape keeps record n of the .shp aligned with row n of the .dbf;
            // the return value is the .dbf write result.
            return _dbfBuilder.Write(values);
        }

        void WriteMultiLine(MultiLine multiline)
        {
            WriteMultiObject(multiline);
        }

        void WritePoint(Point point)
        {
            // Content length in 16-bit words: the 4-byte type plus 16 bytes of X and Y is 20
            // bytes, or 10 words. An M value adds 8 bytes for 14 words, and Z plus M adds 16 bytes
            // for 18 words.
            int contentLen = IsShapeZ ? 18 : (IsShapeM ? 14 : 10);

            _shapeFile.WriteBigEndian(contentLen);

            // This completes the .shx entry: offset, then content length.
            _shxFile.WriteBigEndian(contentLen);

            _shapeFile.Write((int)_shapeType);
            _shapeFile.Write(point.Longitude);
            _shapeFile.Write(point.Latitude);

            _hdrMinX = Math.Min(point.Longitude, _hdrMinX);
            _hdrMinY = Math.Min(point.Latitude, _hdrMinY);
            _hdrMaxX = Math.Max(point.Longitude, _hdrMaxX);
            _hdrMaxY = Math.Max(point.Latitude, _hdrMaxY);

            if (IsShapeZ)
            {
                // A missing altitude is written and counted in the Z range as 0.
                _hdrMinZ = Math.Min(_hdrMinZ, point.Altitude.GetValueOrDefault());
                _hdrMaxZ = Math.Max(_hdrMaxZ, point.Altitude.GetValueOrDefault());
                _shapeFile.Write(point.Altitude.GetValueOrDefault());
            }

            if (IsShapeZorM)
            {
                // The M value is necessary for the record syntax.
                // Always zero.
                _shapeFile.Write(0.0);
            }
        }

        /// <summary>
        /// Flattens every ring of every polygon, outer and holes alike, into the parts of one
        /// record, each ring closed by AsCloseCycle.
        /// </summary>
        void WriteMultiPolygon(MultiPolygon multipolygon)
        {
            WriteMultiObject(multipolygon.SelectMany(polygon => polygon.Select(AsCloseCycle)));
        }

        /// <summary>
        /// Yields the ring and appends the first point when the last point differs in longitude or
        /// latitude. For example, A,B,C gives A,B,C,A; A,B,A is unchanged; a single A gives A,A;
        /// and an empty ring yields nothing.
        /// </summary>
        IEnumerable<Point> AsCloseCycle(IList<Point> line)
        {
            var iter = line.GetEnumerator();
            if (!iter.MoveNext())
                yield break;

            var firstPt = iter.Current;
            yield return iter.Current;
            if (!iter.MoveNext())
            {
                yield return firstPt;
                yield break;
            }

            Point lastPt;
            do
            {
                lastPt = iter.Current;
                yield return iter.Current;
            } while (iter.MoveNext());

            // Only longitude and latitude are compared, so a ring whose ends differ only in
            // altitude counts as closed.
            if (firstPt.Longitude != lastPt.Longitude || lastPt.Latitude != firstPt.Latitude)
            {
                yield return firstPt;
            }
        }

        /// <summary>
        /// allParts is lazy and is enumerated several times (counts, box, part indices, XY, Z, M).
        /// For polygons, AsCloseCycle reruns on each pass and yields the same sequence each time,
        /// so counts and written points agree.
        /// </summary>
        void WriteMultiObject(IEnumerable<IEnumerable<Point>> allParts)
        {
            var allPoints = allParts.SelectMany(o => o);
            // Content length is counted in 16-bit words: 22 words cover the type, box, part count
            // and point count (44 bytes), each part index adds 2 words, and each X/Y pair adds 8.
            var parts = allParts.Count();
            var numPoints = allPoints.Count();

            // Two 16-bit record header values
            var contentLen =
                22                 // Shapetype (4 bytes), box (32 bytes), numparts (4)
                + 2 * parts        // 16-bit index to first vertex of each part
                + 8 * numPoints;   // Size of all points

            // Z types add a 16-byte range plus 8 bytes per point for Z, and every Z or M type adds
            // the same again for M.
            if (IsShapeZorM)
            {
                if (IsShapeZ)
                {
                    // Adjust contentLen for ZMin/ZMax, and the list of Z values
                    contentLen += 8 + 4 * numPoints;
                }
                // Adjust by the size of M section
                contentLen += 8 + 4 * numPoints;
            }

            _shapeFile.WriteBigEndian(contentLen);

            _shxFile.WriteBigEndian(contentLen);

            _shapeFile.Write((int)_shapeType);
            // First throws if the record has no points at all.
            WriteBox(allPoints);
            _shapeFile.Write(parts);
            _shapeFile.Write(numPoints);

            // Part start indices are running point counts: parts of 4 and 5 points give indices 0
            // and 4.
            int index = 0;
            foreach (var part in allParts)
            {
                _shapeFile.Write(index);
                index += part.Count();
            }

            // X and Y are interleaved per point; the Z and M arrays follow as separate blocks.
            foreach (var point in allPoints)
            {
                _shapeFile.Write(point.Longitude);
                _shapeFile.Write(point.Latitude);
            }

            if (IsShapeZ)
            {
                // zmin, zmax, zarray
                double zmin = allPoints.Min(p => p.Altitude.GetValueOrDefault());
                double zmax = allPoints.Max(p => p.Altitude.GetValueOrDefault());

                _hdrMinZ = Math.Min(_hdrMinZ, zmin);
                _hdrMaxZ = Math.Max(_hdrMaxZ, zmax);

                _shapeFile.Write(zmin);
                _shapeFile.Write(zmax);

                foreach (var point in allPoints)
                {
                    _shapeFile.Write(point.Altitude.GetValueOrDefault());
                }
            }

            if (IsShapeZorM)
            {
                // Boilerplate for the M member.
                // Actual values in the M array are unused
                const double mmin = 0;
                const double mmax = 0;

                _shapeFile.Write(mmin);
                _shapeFile.Write(mmax);

                foreach (var point in allPoints)
                {
                    _shapeFile.Write(0.0);
                }
            }
        }

        /// <summary>
        /// Scans the points for the record's box, writes it as Xmin, Ymin, Xmax, Ymax, and widens
        /// the header extents with it.
        /// </summary>
        void WriteBox(IEnumerable<Point> allPoints)
        {
            var firstPoint = allPoints.First();
            double southMin = firstPoint.Latitude;
            double northMax = firstPoint.Latitude;
            double westMin = firstPoint.Longitude;
            double eastMax = firstPoint.Longitude;

            foreach (var point in allPoints)
            {
                // We deliberately contrast with > and < instead of using Math.Max/Math.Min
                southMin = southMin > point.Latitude ? point.Latitude : southMin;
                northMax = northMax < point.Latitude ? point.Latitude : northMax;
                westMin = westMin > point.Longitude ? point.Longitude : westMin;
                eastMax = eastMax < point.Longitude ? point.Longitude : eastMax;
            }

            _hdrMinX = Math.Min(westMin, _hdrMinX);
            _hdrMinY = Math.Min(southMin, _hdrMinY);
            _hdrMaxX = Math.Max(eastMax, _hdrMaxX);
            _hdrMaxY = Math.Max(northMax, _hdrMaxY);

            _shapeFile.Write(westMin);
            _shapeFile.Write(southMin);
            _shapeFile.Write(eastMax);
            _shapeFile.Write(northMax);
        }

        /// <summary>
        /// Patches the .shp header with the final length and extents, copies the header into the
        /// .shx with the .shx length substituted, and closes all three files.
        /// </summary>
        public void Dispose()
        {
            // Rewrite header
            _shapeFile.Seek(24, SeekOrigin.Begin);
            // File length in words: a header plus one XY point record is 100 + 8 + 20 = 128 bytes,
            // or 64 words.
            _shapeFile.WriteBigEndian((int)_shapeFile.BaseStream.Length / 2);
            _shapeFile.Seek(36, SeekOrigin.Begin);
            _shapeFile.Write(_hdrMinX);
            _shapeFile.Write(_hdrMinY);
            _shapeFile.Write(_hdrMaxX);
            _shapeFile.Write(_hdrMaxY);
            // Z range occupies bytes 68 to 83, right after the box; it is left at zero for non-Z
            // types.
            if (IsShapeZ)
            {
                _shapeFile.Write(_hdrMinZ);
                _shapeFile.Write(_hdrMaxZ);
            }

            // Copy header to shx file
            var header = new byte[100];
            _shapeFile.Seek(0, SeekOrigin.Begin);
            // Reading back works because FileMode.Create without an access argument opens the
            // stream for read and write.
            _shapeFile.BaseStream.Read(header, 0, header.Length);
            // Each .shx entry is 8 bytes, so n records give 100 + 8n bytes, or 50 + 4n words.
            header.SetBigEndian(24, (int)_shxFile.BaseStream.Length / 2);
            _shxFile.Seek(0, SeekOrigin.Begin);
            _shxFile.Write(header, 0, header.Length);

            _shapeFile.Close();
            _shapeFile = null;

            _shxFile.Close();
            _shxFile = null;

            _dbfBuilder.Dispose();
            _dbfBuilder = null;
        }
    }
}

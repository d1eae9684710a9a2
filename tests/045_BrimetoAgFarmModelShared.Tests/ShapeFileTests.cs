/*
 * Round-trips shapefiles and dBase tables through ShapeFileBuilder/DBFBuilder and
 * ShapeFileReader/DBaseReader. The tests check geometry, attribute values and header bytes, and
 * how the reader handles records of a type it does not read and files another handle holds open.
 * ShapeFileTests gets a fresh temporary folder per test, made in the constructor and removed in
 * Dispose. Each builder is disposed by its using block before any reader opens the same files.
 * Further tests cover prescription file naming, list and time helpers, crop catalogue lookup and
 * removal of empty folders.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.Shared;
using Brimeto.Ag.FarmModel.Shared.Prescriptions;
using Brimeto.Ag.FarmModel.Shared.ShapeFile;
using Brimeto.Ag.FarmModel.Spatial;
using Xunit;

public class ShapeFileTests : IDisposable
{
    readonly string _dir = Path.Combine(Path.GetTempPath(), "t045_" + Guid.NewGuid().ToString("N"));

    public ShapeFileTests() { Directory.CreateDirectory(_dir); }
    public void Dispose() { Directory.Delete(_dir, true); }

    static Point P(double lon, double lat) => new Point { Longitude = lon, Latitude = lat };

    // Clockwise ring: the shapefile's outer ring.
    static Polygon Square(double lon, double lat, double size) =>
        new Polygon { new Line { P(lon, lat), P(lon, lat + size), P(lon + size, lat + size), P(lon + size, lat) } };

    [Fact]
    public void PolygonShapefileIsWrittenAndReadBack()
    {
        var path = Path.Combine(_dir, "fields.shp");
        var cols = new List<DBaseColumn>
        {
            new DBaseColumn("Name", DBaseType.Character, 20, 0, 0),
            new DBaseColumn("Rate", DBaseType.Numeric, 15, 3, 0),
            new DBaseColumn("Day", DBaseType.Date, 8, 0, 0),
        };
        using (var b = new ShapeFileBuilder(path, cols, ShapeType.Polygon))
        {
            b.Write(Square(-47.5, -15.8, 0.01), new Dictionary<string, object> { { "Name", "North" }, { "Rate", 12.3456 }, { "Day", new DateTime(2024, 3, 5) } });
            b.Write(Square(-47.4, -15.7, 0.02), new Dictionary<string, object> { { "Name", "South" }, { "Rate", 7.0 } });
        }
        // Writing the .shp also writes the .shx index beside it.
        Assert.True(File.Exists(Path.ChangeExtension(path, ".shx")));

        var read = new List<Tuple<IGeometry, Dictionary<string, object>>>();
        using (var r = new ShapeFileReader(path))
        {
            IGeometry g;
            // Read returns null at the end of the file, but also for a record of a type it does
            // not read (see RecordOfAnUnhandledTypeIsPassedOver), so this loop stops at the first
            // such record too.
            while ((g = r.Read()) != null)
                read.Add(Tuple.Create(g, r.GetValues()));
        }
        Assert.Equal(2, read.Count);
        // A one-ring polygon comes back as a MultiPolygon holding one polygon with one ring.
        var mp = Assert.IsType<MultiPolygon>(read[0].Item1);
        var ring = mp.Single().Single();
        Assert.Equal(5, ring.Count); // closed by the writer
        Assert.Equal(-47.5, ring[0].Longitude);
        // The second point's latitude, -15.8 + 0.01 = -15.79, shows that ring order is kept.
        Assert.Equal(-15.79, ring[1].Latitude, 9);
        // Column names are matched ignoring case: "name" and "RATE" find Name and Rate.
        Assert.Equal("North", read[0].Item2["name"]);
        // 12.3456 in a 3-decimal column is stored as 12.346.
        Assert.Equal(12.346, (double)read[0].Item2["RATE"], 6);
        Assert.Equal(new DateTime(2024, 3, 5), read[0].Item2["Day"]);
        Assert.Equal("South", read[1].Item2["Name"]);
        // A column left out of a record's dictionary reads back as null.
        Assert.Null(read[1].Item2["Day"]);
    }

    [Fact]
    public void PointAndLineShapefilesAreWrittenAndReadBack()
    {
        var pts = Path.Combine(_dir, "points.shp");
        var cols = new List<DBaseColumn> { new DBaseColumn("Id", DBaseType.Numeric, 15, 0, 0) };
        using (var b = new ShapeFileBuilder(pts, cols, ShapeType.PointZ))
            b.Write(new Point { Longitude = 10.5, Latitude = 45.25, Altitude = 120 }, new Dictionary<string, object> { { "Id", 7 } });
        using (var r = new ShapeFileReader(pts))
        {
            var p = Assert.IsType<Point>(r.Read());
            Assert.Equal(10.5, p.Longitude);
            Assert.Equal(45.25, p.Latitude);
            Assert.Equal(120, p.Altitude);
            // A numeric column with no decimals still reads back as a double, 7.0.
            Assert.Equal(7.0, r.GetValues()["Id"]);
            // The null after the only record marks the end of the file.
            Assert.Null(r.Read());
        }

        var lines = Path.Combine(_dir, "lines.shp");
        using (var b = new ShapeFileBuilder(lines, cols, ShapeType.PolyLine))
            b.Write(new Line { P(1, 2), P(3, 4), P(5, 6) }, new Dictionary<string, object> { { "Id", 1 } });
        using (var r = new ShapeFileReader(lines))
        {
            var ml = Assert.IsType<MultiLine>(r.Read());
            // A single Line comes back as a MultiLine whose first part keeps the point order.
            Assert.Equal(new[] { 1.0, 3, 5 }, ml[0].Select(p => p.Longitude));
        }
    }

    [Fact]
    public void DbfIsWrittenAndReadBack()
    {
        var path = Path.Combine(_dir, "table.dbf");
        var cols = new List<DBaseColumn>
        {
            new DBaseColumn("Event", DBaseType.Character, 32, 0, 0),
            new DBaseColumn("Area", DBaseType.Numeric, 15, 2, 0),
            new DBaseColumn("Done", DBaseType.Logical, 1, 0, 0),
        };
        using (var b = new DBFBuilder(path, cols))
        {
            b.Write(new Dictionary<string, object> { { "Event", "Spraying" }, { "Area", 1234.567 }, { "Done", true } });
            b.Write(new Dictionary<string, object> { { "Event", "Planting" } });
        }
        using (var r = new DBaseReader(path))
        {
            // RecordCount is unsigned, hence 2u.
            Assert.Equal(2u, r.RecordCount);
            Assert.Equal(3, r.FieldsCount);
            // GetName returns the column name in lower case; index 1 is the second column.
            Assert.Equal("area", r.GetName(1));
            Assert.Equal(typeof(double), r.GetFieldType(1));
            Assert.True(r.Read());
            var v = r.GetValues();
            Assert.Equal("Spraying", v["event"]);
            // Two decimals round 1234.567 to 1234.57.
            Assert.Equal(1234.57, (double)v["AREA"], 6);
            Assert.Equal(true, v["Done"]);
            // Read(1) jumps to the record at zero-based index 1, the second one. Read() after it
            // returns false because that was the last record.
            Assert.True(r.Read(1));
            Assert.Equal("Planting", r.GetValues()["Event"]);
            // The Area left out of the second record reads as null, not zero.
            Assert.Null(r.GetValues()["Area"]);
            Assert.False(r.Read());
        }
    }

    [Fact]
    public void PrescriptionsAreExportedAsPolygonShapefiles()
    {
        var client = new Client("c") { Name = "Acme Farms" };
        // The field name contains a slash, which the export turns into "_" in the file name.
        var field = new Field("c\\f\\North/40") { Name = "North/40", Farm = new Farm("c\\f") { Name = "Home", Client = client } };
        var map = new RxMap { Name = "Pass1", CropZoneName = "Corn 2024" };
        map.Channels.Add(new RxChannel { Name = "Seed", Units = Units.seeds_per_acre, Product = new Product("p") { Name = "Hybrid" } });
        var poly = new RxPolygon { Geometry = Square(-90, 40, 0.001) };
        poly.Values.Add(30000);
        map.Polygons.Add(poly);

        // A second work order with no RxMap is passed along with the first, and the path returned
        // is that of the first order's file.
        var path = RxUtilities.ExportPrescriptions(new[] { new WorkOrder { Field = field, RxMap = map }, new WorkOrder { Field = field } }, _dir, false);

        // Spaces are dropped and the slash replaced: "Acme Farms", "Home", "North/40" and "Corn
        // 2024" give AcmeFarms_Home_North_40_Corn2024.
        Assert.Equal(Path.Combine(_dir, "AcmeFarms_Home_North_40_Corn2024.shp"), path);
        using (var r = new ShapeFileReader(path))
        {
            Assert.IsType<MultiPolygon>(r.Read());
            // The seed value is written multiplied by a factor tied to seeds_per_acre.
            Assert.Equal(30000 * 4046.85642, (double)r.GetValues()["Seed"], 2);
        }
        // a second export of the same name gets a new file
        Assert.EndsWith("Corn2024(1).shp", FileName.ApplyTemplate(new WorkOrder { Field = field, RxMap = map }, _dir, null));
    }

    [Fact]
    public void NumericColumnsOfAnyLengthKeepRecordsAligned()
    {
        var path = Path.Combine(_dir, "short.dbf");
        var cols = new List<DBaseColumn>
        {
            new DBaseColumn("Rate", DBaseType.Numeric, 8, 2, 0),
            new DBaseColumn("Name", DBaseType.Character, 10, 0, 0),
        };
        using (var b = new DBFBuilder(path, cols))
        {
            b.Write(new Dictionary<string, object> { { "Rate", 1.5 }, { "Name", "first" } });
            b.Write(new Dictionary<string, object> { { "Rate", 2.25 }, { "Name", "second" } });
        }
        // the header's record length is the deletion flag and the column widths, 1 + 8 + 10
        var bytes = File.ReadAllBytes(path);
        // In a dBase header, bytes 8–9 hold the header length and bytes 10–11 the record length,
        // as 16-bit little-endian values.
        var start = BitConverter.ToInt16(bytes, 8);
        Assert.Equal(19, BitConverter.ToInt16(bytes, 10));
        // The file is exactly the header plus two 19-byte records, so the 8-wide numeric column
        // does not shift the second record.
        Assert.Equal(start + 2 * 19, bytes.Length);
        using (var r = new DBaseReader(path))
        {
            Assert.True(r.Read(1));
            // Reading record 1 directly lands on "second", which confirms the record offsets.
            Assert.Equal(2.25, (double)r.GetValues()["Rate"], 6);
            Assert.Equal("second", r.GetValues()["Name"]);
        }
    }

    [Fact]
    public void PointShapefileHeaderHoldsTheBox()
    {
        var path = Path.Combine(_dir, "box.shp");
        var cols = new List<DBaseColumn> { new DBaseColumn("Id", DBaseType.Numeric, 15, 0, 0) };
        using (var b = new ShapeFileBuilder(path, cols, ShapeType.PointZ))
        {
            b.Write(new Point { Longitude = 10.5, Latitude = 45.25, Altitude = 120 }, new Dictionary<string, object> { { "Id", 1 } });
            b.Write(new Point { Longitude = 11, Latitude = 44, Altitude = 80 }, new Dictionary<string, object> { { "Id", 2 } });
        }
        var header = File.ReadAllBytes(path);
        // From byte 36 the shapefile header stores six doubles: X min, Y min, X max, Y max, Z min,
        // Z max. For the two points these are 10.5, 44, 11, 45.25, 80 and 120.
        Assert.Equal(new[] { 10.5, 44, 11, 45.25, 80, 120 }, Enumerable.Range(0, 6).Select(i => BitConverter.ToDouble(header, 36 + 8 * i)));
    }

    [Fact]
    public void RecordOfAnUnhandledTypeIsPassedOver()
    {
        var path = Path.Combine(_dir, "patch.shp");
        var cols = new List<DBaseColumn> { new DBaseColumn("Name", DBaseType.Character, 20, 0, 0) };
        using (var b = new ShapeFileBuilder(path, cols, ShapeType.Polygon))
        {
            b.Write(Square(-47.5, -15.8, 0.01), new Dictionary<string, object> { { "Name", "North" } });
            b.Write(Square(-47.4, -15.7, 0.02), new Dictionary<string, object> { { "Name", "South" } });
        }
        // the first record becomes a multipatch (type 31), which the reader does not handle
        var bytes = File.ReadAllBytes(path);
        // Offset 108 lies past the 100-byte file header and the 8-byte record header, so it is the
        // first record's shape type.
        BitConverter.GetBytes(31).CopyTo(bytes, 108);
        File.WriteAllBytes(path, bytes);

        using (var r = new ShapeFileReader(path))
        {
            // The record of a type the reader does not read yields null rather than an exception,
            // and the next Read still moves on to the following record.
            Assert.Null(r.Read());
            var mp = Assert.IsType<MultiPolygon>(r.Read());
            Assert.Equal(-47.4, mp.Single().Single()[0].Longitude);
            // Attributes follow the geometry just read, so this gives the second record's "South",
            // not "North".
            Assert.Equal("South", r.GetValues()["Name"]);
        }
    }

    [Fact]
    public void ShapefileOpenForWritingElsewhereIsRead()
    {
        var path = Path.Combine(_dir, "open.shp");
        var cols = new List<DBaseColumn> { new DBaseColumn("Name", DBaseType.Character, 20, 0, 0) };
        using (var b = new ShapeFileBuilder(path, cols, ShapeType.Polygon))
            b.Write(Square(-47.5, -15.8, 0.01), new Dictionary<string, object> { { "Name", "North" } });

        // Both files are held open with write access and only read sharing. The reader passes only
        // if it opens them for reading alone while allowing others to write.
        using (new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.Read))
        using (new FileStream(Path.ChangeExtension(path, ".dbf"), FileMode.Open, FileAccess.ReadWrite, FileShare.Read))
        using (var r = new ShapeFileReader(path))
        {
            Assert.IsType<MultiPolygon>(r.Read());
            Assert.Equal("North", r.GetValues()["Name"]);
        }
    }

    [Fact]
    public void ExtensionsMergeAndRound()
    {
        var crops = new List<Crop>();
        var a = crops.GetOrAdd(new Crop("corn") { Name = "Corn" });
        // With the same key "corn", GetOrAdd returns the crop already in the list and ignores the
        // new one's name.
        var b = crops.GetOrAdd(new Crop("corn") { Name = "Other" });
        Assert.Same(a, b);
        Assert.Single(crops);
        Assert.Equal("abc", "abcdef".Truncate(3));
        // -172 minutes gives -180, twelve 15-minute steps, rather than the nearer -165.
        Assert.Equal(TimeSpan.FromHours(-3), TimeSpan.FromMinutes(-172).RoundTo(15));
    }
}

/// <summary>
/// These tests share no folder: one touches no files, and the other makes and deletes its own
/// temporary tree.
/// </summary>
public class CatalogueAndFolderTests
{
    [Fact]
    public void CropsAreMatchedToTheGreenStarCatalogue()
    {
        var crops = new Brimeto.Ag.FarmModel.Shared.RallaRia.GreenStarCrops();
        // A set MasterCrop decides the match over the crop name, and in the rice case over Subcrop
        // as well.
        Assert.Equal("Canola", crops.CropToGSCrop(new Crop("c") { Name = "whatever", MasterCrop = MasterCrop.Canola }).Name);
        Assert.Equal("Rice(Long)", crops.CropToGSCrop(new Crop("r") { Name = "Rice", MasterCrop = MasterCrop.RiceLong, Subcrop = "Rice(Medium)" }).Name);
        // Without a MasterCrop, the name is matched ignoring case.
        Assert.Equal("Lentils", crops.CropToGSCrop(new Crop("l") { Name = "lentils" }).Name);
        // Free text "Grain Barley" maps to entry 2, which GetByGs2Id names "Barley"; unknown text
        // gives null.
        Assert.Equal(2, crops.TextToGSCrop("Grain Barley").GS2ID);
        Assert.Null(crops.TextToGSCrop("no such crop"));
        Assert.Equal("Barley", crops.GetByGs2Id(2).Name);
    }

    [Fact]
    public void EmptyFoldersAreRemovedAndFilesKept()
    {
        var dir = Path.Combine(Path.GetTempPath(), "t045c_" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(Path.Combine(dir, "a", "b", "c"));
        Directory.CreateDirectory(Path.Combine(dir, "d"));
        File.WriteAllText(Path.Combine(dir, "d", "keep.txt"), "x");
        // Folders that hold no files at any depth are removed: a goes together with its empty b
        // and c, while d stays because it holds keep.txt.
        Utilities.ClearDirectory(dir);
        Assert.False(Directory.Exists(Path.Combine(dir, "a")));
        Assert.True(File.Exists(Path.Combine(dir, "d", "keep.txt")));
        Directory.Delete(dir, true);
    }
}

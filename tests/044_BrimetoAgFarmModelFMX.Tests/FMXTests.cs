/*
 * Checks reading and writing of an on-disk card folder of shapefiles and dBase tables through
 * FMXReader and FMXWriter. Each test instance gets a fresh temporary folder, made in the
 * constructor and deleted with its contents in Dispose, so tests never see each other's files. One
 * test builds a card by hand in WriteCard and reads it through Read into a Summary. Others build a
 * Summary in memory, write it, and read the result back to check what survives the round trip. The
 * remaining tests pin single helpers: time formatting, case-insensitive card path lookup,
 * calibration load files and prescription export.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.FMX;
using Brimeto.Ag.FarmModel.Guidance;
using Brimeto.Ag.FarmModel.Shared.ShapeFile;
using Brimeto.Ag.FarmModel.Spatial;
using Xunit;

public class FMXTests : IDisposable
{
    /// <summary>
    /// The Guid "N" format gives 32 hex digits without hyphens, so each instance gets its own
    /// folder name. xUnit creates one instance per test, so each test gets one folder.
    /// </summary>
    readonly string _dir = Path.Combine(Path.GetTempPath(), "t044_" + Guid.NewGuid().ToString("N"));

    public FMXTests() { Directory.CreateDirectory(_dir); }
    public void Dispose() { Directory.Delete(_dir, true); }

    /// <summary>
    /// Builds a 2D point; altitude stays at its default.
    /// </summary>
    static Point P(double lon, double lat) => new Point { Longitude = lon, Latitude = lat };

    /// <summary>
    /// Five points that start and end at (lon, lat), going north, then east, then south, which
    /// closes a ring of size degrees on a side. For example, Ring(-96.01, 41.5, 0.01) spans
    /// -96.01..-96.0 by 41.5..41.51.
    /// </summary>
    static Line Ring(double lon, double lat, double size) =>
        new Line { P(lon, lat), P(lon, lat + size), P(lon + size, lat + size), P(lon + size, lat), P(lon, lat) };

    /// <summary>
    /// Column helpers: C is text, 32 wide unless given; N is numeric, 15 wide with 3 decimals
    /// unless given; D is an 8-wide date.
    /// </summary>
    static DBaseColumn C(string name, byte len = 32) => new DBaseColumn(name, DBaseType.Character, len, 0, 0);
    static DBaseColumn N(string name, byte dec = 3) => new DBaseColumn(name, DBaseType.Numeric, 15, dec, 0);
    static DBaseColumn D(string name) => new DBaseColumn(name, DBaseType.Date, 8, 0, 0);

    /// <summary>
    /// Reads the card found from root into a new Summary and fails the test if ReadFiles reports
    /// false.
    /// </summary>
    static Summary Read(string root)
    {
        var folder = new FMXReader().ValidateFolder(root);
        var summary = new Summary();
        Assert.True(folder.ReadFiles(summary));
        return summary;
    }

    /// <summary>A card as a display leaves it, made here with the shapefile builders.</summary>
    void WriteCard(string root)
    {
        // The reader takes the folders below Data as client, farm and field, as the asserts in
        // CardFolderIsRead show: Acme, Home and North, with the task folder Planting inside the
        // field.
        var field = Path.Combine(root, "AgGPS", "Data", "Acme", "Home", "North");
        var task = Path.Combine(field, "Planting");
        Directory.CreateDirectory(task);

        using (var b = new ShapeFileBuilder(Path.Combine(field, "Boundary.shp"), new List<DBaseColumn> { C("Name"), N("Area") }, ShapeType.Polygon))
            b.Write(new Polygon { Ring(-96.01, 41.5, 0.01) }, new Dictionary<string, object> { { "Name", "North" }, { "Area", 86.0 } });
        // An empty file whose name carries the field origin. The test expects longitude -96.005
        // and altitude 350 from it.
        File.WriteAllText(Path.Combine(field, "-96.00500E41.50500N350H.pos"), "");

        var swathCols = new List<DBaseColumn> { D("Date"), C("Time", 10), N("Id", 0), C("Name"), N("Dist1"), N("Dist2"), C("UniqueID", 16) };
        using (var b = new ShapeFileBuilder(Path.Combine(field, "Swaths.shp"), swathCols, ShapeType.PolyLine))
        {
            // Date 2024-04-02 and "3:04:05PM" are expected to come back combined as UpdatedUTC
            // 15:04:05.
            b.Write(new Line { P(-96.01, 41.5), P(-96.0, 41.51) }, new Dictionary<string, object> { { "Date", new DateTime(2024, 4, 2) }, { "Time", "3:04:05PM" }, { "Id", 0 }, { "Name", "AB rows" }, { "UniqueID", "00AB" } });
            // A second swath with no date and Id 0. The test expects a single pattern, the first
            // one, so this record must not become a pattern.
            b.Write(new Line { P(-96.01, 41.5), P(-96.0, 41.5) }, new Dictionary<string, object> { { "Id", 0 }, { "Name", "deleted" } });
        }
        using (var b = new ShapeFileBuilder(Path.Combine(field, "PointFeature.shp"), new List<DBaseColumn> { N("Id", 0), C("Name") }, ShapeType.Point))
            b.Write(P(-96.005, 41.505), new Dictionary<string, object> { { "Id", 1000 }, { "Name", "Old well" } });

        var histCols = new List<DBaseColumn> { C("CLIENT"), C("FIELD"), C("EVENT"), C("OPERATOR"), C("MATERIAL"), C("CROP"), D("DATE_OPEN"), C("TIME_OPEN", 10),
                                               D("DATE_CLOSE"), C("TIME_CLOSE", 10), N("DURATION"), N("COVER_AREA"), C("SKYCOND", 15), C("WDIRECTION", 15) };
        using (var b = new DBFBuilder(Path.Combine(field, "EventHistory.dbf"), histCols))
        {
            // A row with EVENT "Other" and no dates. The test expects a single task, so only the
            // Planting row may yield one.
            b.Write(new Dictionary<string, object> { { "EVENT", "Other" }, { "OPERATOR", "" }, { "DURATION", 1.0 }, { "COVER_AREA", 0.0 } });
            // Values the reader must convert: the session is expected to last 90 minutes, matching
            // both DURATION 5400 and 8:00 to 9:30. COVER_AREA 20000 must read as 2.0 hectares,
            // "south-southeast" as 157.5 degrees, and "Jan Doe (42)" as operator name "Jan Doe"
            // with XREF "42".
            b.Write(new Dictionary<string, object>
            {
                { "EVENT", "Planting" }, { "OPERATOR", "Jan Doe (42)" }, { "MATERIAL", "Corn seed" }, { "CROP", "Corn" },
                { "DATE_OPEN", new DateTime(2024, 4, 2) }, { "TIME_OPEN", "8:00:00AM" }, { "DATE_CLOSE", new DateTime(2024, 4, 2) }, { "TIME_CLOSE", "9:30:00AM" },
                { "DURATION", 5400.0 }, { "COVER_AREA", 20000.0 }, { "SKYCOND", "mostly cloudy" }, { "WDIRECTION", "south-southeast" }
            });
        }

        var covCols = new List<DBaseColumn> { D("DateClosed"), C("TimeClosed", 10), N("AppldRate"), N("AppType", 0), C("Material"), N("Speed"), N("GPS_Status", 0) };
        using (var b = new ShapeFileBuilder(Path.Combine(task, "Coverage.shp"), covCols, ShapeType.Polygon))
        {
            // Three squares 0.0005 wide, each 0.001 further east. The loop index also makes
            // TimeClosed 8:10, 8:11 and 8:12 AM and AppldRate 300, 301 and 302, which the test
            // expects to read as seed rates 30.0, 30.1 and 30.2.
            for (int i = 0; i < 3; i++)
                b.Write(new Polygon { Ring(-96.01 + i * 0.001, 41.5, 0.0005) }, new Dictionary<string, object>
                {
                    { "DateClosed", new DateTime(2024, 4, 2) }, { "TimeClosed", "8:1" + i + ":00AM" }, { "AppldRate", 300.0 + i }, { "AppType", 0 },
                    { "Material", "Corn seed" }, { "Speed", 2.5 }, { "GPS_Status", 4 }
                });
        }
    }

    [Fact]
    public void CardFolderIsRead()
    {
        WriteCard(_dir);
        var folder = new FMXReader().ValidateFolder(Path.Combine(_dir, "AgGPS"));
        // Here ValidateFolder gets the AgGPS folder itself and lists the field folder, then the
        // task folder, by name.
        Assert.Equal(new[] { "North", "Planting" }, folder.Files.Select(f => f.Name));

        // Read hands ValidateFolder the folder above AgGPS this time.
        var s = Read(_dir);
        Assert.Equal("Acme", s.Clients.Single().Name);
        var field = s.Fields.Single();
        Assert.Equal("North", field.Name);
        Assert.Equal("Home", field.Farm.Name);
        Assert.Same(s.Clients.Single(), field.Farm.Client);
        // Assert.Equal with a precision rounds both doubles to that many decimals before
        // comparing, 6 here.
        Assert.Equal(-96.005, field.Origin.Longitude, 6);
        Assert.Equal(350, field.Origin.Altitude);
        // The boundary ring keeps all five points, including the closing point.
        Assert.Equal(5, field.Boundary.Single().Single().Count);

        var well = field.Landmarks.Single();
        Assert.Equal(LandmarkType.Well, well.Type);
        Assert.Equal("Old well", well.Name);
        Assert.IsType<Point>(well.Geometry);

        var ab = Assert.IsType<ABLine>(field.GuidanceGroups.Single().Patterns.Single());
        Assert.Equal("AB rows", ab.Name);
        Assert.Equal("00AB", ab.XREF);
        Assert.Equal(new DateTime(2024, 4, 2, 15, 4, 5), ab.UpdatedUTC);
        Assert.Equal(41.51, ab.B.Latitude, 9);

        var task = s.Tasks.Single();
        Assert.Same(field, task.Field);
        Assert.Equal("Corn", task.Crop.Name);
        var session = task.Sessions.Single();
        Assert.Equal("Planting1", session.Key);
        Assert.Equal(new DateTime(2024, 4, 2, 9, 30, 0), session.EndUTC);
        Assert.Equal(TimeSpan.FromMinutes(90), session.Duration);
        Assert.Equal(2.0, session.AreaHectares.Reported);
        Assert.Equal(SkyCondition.MostlyCloudy, session.Conditions.SkyCondition);
        Assert.Equal(157.5, session.Conditions.WindDirectionDEG);
        var op = session.Operators.Single().Operator;
        Assert.Equal("Jan Doe", op.Name);
        Assert.Equal("42", op.XREF);

        var product = Assert.IsType<Seed>(session.Products.Single().Product);
        Assert.Equal("Corn seed", product.Name);
        // The session's product is the same object as the summary's single product, so the reader
        // shares it rather than making a second copy.
        Assert.Same(product, s.Products.Single());

        var data = session.DataSets.Single();
        Assert.Equal(3, data.Samples.Count());
        var rate = data.SensorUses.Single(u => u.Sensor.SensorType == SensorType.SeedRate);
        // Each sample's seed-rate value, rounded to 6 places to hide floating-point error, must
        // equal 30.0, 30.1 and 30.2 in file order.
        Assert.Equal(new[] { 30.0, 30.1, 30.2 }, data.Samples.Select(x => Math.Round(x.SampleValues.Single(v => v.SensorUseValue.SensorUse == rate).SensorUseValue.Value, 6)));
        // ProductStats counts three samples for the seed product.
        Assert.Equal(3, rate.ProductStats[product]);
        var gps = data.Samples.First().SampleValues.Single(v => v.SensorUseValue.SensorUse.Sensor.SensorType == SensorType.GPSQuality);
        // GPS_Status 4 comes back as the numeric value of GPSQuality.RTKFix.
        Assert.Equal((double)(int)GPSQuality.RTKFix, gps.SensorUseValue.Value);
    }

    [Fact]
    public void SummaryIsWrittenAndReadBack()
    {
        // Keys are backslash-joined paths of client, farm and field (and task at the Task below),
        // while names are set separately.
        var client = new Client("Acme") { Name = "Acme" };
        var farm = new Farm("Acme\\Home") { Name = "Home", Client = client };
        var field = new Field("Acme\\Home\\East") { Name = "East", Farm = farm, Origin = new Point { Longitude = -96.5, Latitude = 41.25, Altitude = 300 } };
        field.Boundary = new MultiPolygon { new Polygon { Ring(-96.51, 41.24, 0.02) } };
        field.Landmarks.Add(new Landmark("rock") { Name = "Big rock", Type = LandmarkType.Rock, Geometry = P(-96.505, 41.245) });
        field.Landmarks.Add(new Landmark("pond") { Name = "Pond", Type = LandmarkType.Pond, Geometry = new Polygon { Ring(-96.502, 41.242, 0.001) } });
        var group = new PatternGroup("g1") { Name = "Rows" };
        group.Patterns.Add(new ABLine("ab1") { Name = "Rows", A = P(-96.51, 41.24), B = P(-96.49, 41.26), UpdatedUTC = new DateTime(2024, 5, 1, 10, 0, 0) });
        var pivotGroup = new PatternGroup("g2") { Name = "Pivot" };
        pivotGroup.Patterns.Add(new Pivot("pv") { Name = "Pivot", Center = P(-96.5, 41.25), Radius = 400 });
        field.GuidanceGroups.Add(group);
        field.GuidanceGroups.Add(pivotGroup);

        var product = new Product("urea") { Name = "Urea", Form = ProductForm.Solid };
        var task = new Task("Acme\\Home\\East\\Spreading") { Name = "Spreading", Field = field, Type = TaskType.Dry };
        var session = new Session("s1") { Name = "Spreading", StartUTC = new DateTime(2024, 5, 2, 13, 0, 0), EndUTC = new DateTime(2024, 5, 2, 14, 15, 0), Duration = TimeSpan.FromMinutes(75) };
        session.AreaHectares.Reported = 12.5;
        session.Conditions.SkyCondition = SkyCondition.Sunny;
        session.Conditions.SoilCondition = SoilCondition.Dry;
        session.Conditions.WindDirectionDEG = 270;
        session.Operators.Add(new OperatorUse { Operator = new Operator("ann") { Name = "Ann" } });
        session.Products.Add(new ProductUse { Product = product });
        var data = new DataSet("d1");
        // Only the rate sensor goes into SensorUses. Engine and height appear only in sample
        // values, yet the written Coverage.dbf still gets a Height column, checked below.
        var rate = new SensorUse { Sensor = Sensor.CreateSensor("Rate", SensorType.ApplicationRate, Units.MassFlowRateHectare, null) };
        data.SensorUses.Add(rate);
        // the height column takes the height sensor, not the engine speed
        var engine = new SensorUse { Sensor = Sensor.CreateSensor("Engine", SensorType.EngineSpeed, Units.Unknown, null) };
        var height = new SensorUse { Sensor = Sensor.CreateSensor("Height", SensorType.RawSensor, Units.Unknown, null) };
        // Samples are added through the builder that Open returns, which is disposed when the
        // block ends and before the data set is attached to the session.
        using (var b = data.Samples.Open())
        {
            for (int i = 0; i < 4; i++)
            {
                // Sample i is created 10 + i minutes after the start, so the fourth is at 13:10,
                // and its square sits i × 0.001 degrees further east.
                var sb = new SampleBuilder { CreatedUTC = session.StartUTC.AddMinutes(10 + i), Geometry = new Polygon { Ring(-96.51 + i * 0.001, 41.24, 0.0005) } };
                // Only the rate value carries the product, which is how the final check picks it
                // out with Product != null.
                sb.SampleValues.Add(new SampleValueBuilder { Product = product, SensorUseValue = new SensorUseValueBuilder { SensorUse = rate, Value = 0.01 * (i + 1) } });
                sb.SampleValues.Add(new SampleValueBuilder { SensorUseValue = new SensorUseValueBuilder { SensorUse = engine, Value = 2100 } });
                sb.SampleValues.Add(new SampleValueBuilder { SensorUseValue = new SensorUseValueBuilder { SensorUse = height, Value = 1.5 } });
                b.Add(sb);
            }
        }
        session.DataSets.Add(data);
        task.Sessions.Add(session);

        var summary = new Summary();
        summary.Clients.Add(client); summary.Farms.Add(farm); summary.Fields.Add(field);
        summary.Operators.Add(session.Operators.First().Operator); summary.Products.Add(product); summary.Tasks.Add(task);

        // Writes the card below _dir. The checks that follow expect AgGPS/Data/client/farm/field
        // folders named from the entities' names.
        new FMXWriter().WriteFiles(summary, _dir);

        var fieldDir = Path.Combine(_dir, "AgGPS", "Data", "Acme", "Home", "East");
        // The origin file name has five decimals per coordinate and altitude 300; see the altitude
        // note further down.
        Assert.True(File.Exists(Path.Combine(fieldDir, "-96.50000E41.25000N300.pos")));
        Assert.True(File.Exists(Path.Combine(fieldDir, "Spreading", "Coverage.shp")));
        using (var dbf = new DBaseReader(Path.Combine(fieldDir, "Spreading", "Coverage.dbf")))
        {
            Assert.True(dbf.Read());
            // The Height column must hold the height sensor's 1.5, not the engine's 2100.
            Assert.Equal(1.5, Convert.ToDouble(dbf.GetValues()["Height"]));
        }
        // Assert.Contains on the array of lines needs one whole line equal to "Urea" and another
        // equal to "Spreading".
        var dictionary = File.ReadAllLines(Path.Combine(_dir, "AgGPS", "Data Dictionary", "EZOffice_DataDictionary.txt"));
        Assert.Contains("Urea", dictionary);
        Assert.Contains("Spreading", dictionary);

        var back = Read(_dir);
        var f = back.Fields.Single();
        Assert.Equal("Acme\\Home\\East", f.Key);
        Assert.Equal(-96.5, f.Origin.Longitude);
        // the writer puts the altitude without the reader's "H" mark, so it is not read back
        var ring = f.Boundary.Single().Single();
        // Only latitudes are compared, point by point in order.
        Assert.Equal(Ring(-96.51, 41.24, 0.02).Select(p => p.Latitude), ring.Select(p => p.Latitude));
        Assert.Equal(new[] { "Big rock", "Pond" }, f.Landmarks.Select(l => l.Name).OrderBy(n => n));
        Assert.IsType<Polygon>(f.Landmarks.Single(l => l.Name == "Pond").Geometry);

        var patterns = f.GuidanceGroups.SelectMany(g => g.Patterns).ToList();
        var ab = Assert.IsType<ABLine>(patterns.Single(p => p.Name == "Rows"));
        Assert.Equal(-96.49, ab.B.Longitude, 9);
        Assert.Equal(new DateTime(2024, 5, 1, 10, 0, 0), ab.UpdatedUTC);
        var pivot = Assert.IsType<Pivot>(patterns.Single(p => p.Name == "Pivot"));
        // The radius must match to 3 decimals and the centre to 6.
        Assert.Equal(400, pivot.Radius, 3);
        Assert.Equal(-96.5, pivot.Center.Longitude, 6);
        Assert.Equal(41.25, pivot.Center.Latitude, 6);

        var t = back.Tasks.Single();
        Assert.Equal("Spreading", t.Name);
        var s = t.Sessions.Single();
        Assert.Equal(session.StartUTC, s.StartUTC);
        Assert.Equal(session.EndUTC, s.EndUTC);
        Assert.Equal(75, s.Duration.TotalMinutes);
        // Reported is nullable after reading, hence .Value.
        Assert.Equal(12.5, s.AreaHectares.Reported.Value, 6);
        Assert.Equal(SkyCondition.Sunny, s.Conditions.SkyCondition);
        Assert.Equal(SoilCondition.Dry, s.Conditions.SoilCondition);
        Assert.Equal(270, s.Conditions.WindDirectionDEG);
        Assert.Equal("Ann", s.Operators.Single().Operator.Name);
        Assert.Equal("Urea", s.Products.Single().Product.Name);
        var samples = s.DataSets.Single().Samples.ToList();
        Assert.Equal(4, samples.Count);
        Assert.Equal(session.StartUTC.AddMinutes(13), samples[3].CreatedUTC);
        // written as kg/skm (x10000), read back as kg/ha (x0.0001)
        Assert.Equal(new[] { 0.01, 0.02, 0.03, 0.04 }, samples.Select(x => Math.Round(x.SampleValues.Single(v => v.Product != null).SensorUseValue.Value, 6)));
    }

    [Fact]
    public void MultiPartLandmarksAreWritten()
    {
        // A field that holds only landmarks: a pond as a MultiPolygon and a ditch as a MultiLine,
        // multi-part geometries that the writer must handle.
        var field = new Field("Acme\\Home\\West") { Name = "West", Farm = new Farm("Acme\\Home") { Name = "Home", Client = new Client("Acme") { Name = "Acme" } } };
        field.Landmarks.Add(new Landmark("ponds") { Name = "Ponds", Type = LandmarkType.Pond, Geometry = new MultiPolygon { new Polygon { Ring(-96.502, 41.242, 0.001) } } });
        field.Landmarks.Add(new Landmark("ditch") { Name = "Ditch", Type = LandmarkType.Ditch, Geometry = new MultiLine { new Line { P(-96.5, 41.24), P(-96.49, 41.24) } } });
        var summary = new Summary();
        summary.Fields.Add(field);

        new FMXWriter().WriteFiles(summary, _dir);

        var f = Read(_dir).Fields.Single();
        // Both names must come back; they are sorted because read order is not checked.
        Assert.Equal(new[] { "Ditch", "Ponds" }, f.Landmarks.Select(l => l.Name).OrderBy(n => n));
    }

    [Fact]
    public void NoonHourIsWrittenAsTwelve()
    {
        // Hour 12 stays 12 with PM, hour 0 becomes 12 with AM, and later hours drop twelve with no
        // leading zero, so 14:05:09 gives "2:05:09PM".
        Assert.Equal("12:05:09PM", new DateTime(2024, 5, 2, 12, 5, 9).ToFmxFormat());
        Assert.Equal("12:30:00AM", new DateTime(2024, 5, 2, 0, 30, 0).ToFmxFormat());
        Assert.Equal("2:05:09PM", new DateTime(2024, 5, 2, 14, 5, 9).ToFmxFormat());
    }

    [Fact]
    public void CardPathIsFoundInAnyCase()
    {
        // Only the upper-case folder exists, so a lookup of AgGPS must match it regardless of
        // case.
        Directory.CreateDirectory(Path.Combine(_dir, "AGGPS"));
        // From the parent folder, the existing AGGPS child is returned.
        Assert.Equal(Path.Combine(_dir, "AGGPS"), ReaderUtilities.BuildCardPath(_dir, "AgGPS"));
        // Given the card folder itself, the same path is returned.
        Assert.Equal(Path.Combine(_dir, "AGGPS"), ReaderUtilities.BuildCardPath(Path.Combine(_dir, "AGGPS"), "AgGPS"));
        // Where no such folder exists, the path is built with the casing that was asked for.
        Assert.Equal(Path.Combine(_dir, "x", "AgGPS"), ReaderUtilities.BuildCardPath(Path.Combine(_dir, "x"), "AgGPS"));
    }

    [Fact]
    public void CalibrationLoadFileIsRead()
    {
        var path = Path.Combine(_dir, "Load_1.xml");
        // Each value sits in a value attribute. An actual_wet_weight of -1 is expected to read as
        // null rather than -1.
        File.WriteAllText(path, "<load><deviceSerialNumber value=\"SN42\"/><name value=\"Load 1\"/><recorded_wet_weight value=\"1234.5\"/>" +
                                "<actual_wet_weight value=\"-1\"/><actual_dry_weight value=\"1100\"/></load>");
        var load = FMXLoadFile.Create(path);
        Assert.Equal("SN42", load.SerialNumber);
        Assert.Equal("Load 1", load.Name);
        Assert.Equal(1234.5, load.RecordedWetWeight);
        Assert.Null(load.ActualWetWeight);
        Assert.Equal(1100, load.ActualDryWeight);
        // With no serial number and a weight that is not a number, Create returns null rather than
        // throwing.
        File.WriteAllText(path, "<load><name value=\"x\"/><recorded_wet_weight value=\"abc\"/></load>");
        Assert.Null(FMXLoadFile.Create(path));
    }

    [Fact]
    public void PrescriptionsAreWritten()
    {
        // Keys here ("c", "c\\f") differ from the names, and the output file name uses the names.
        var field = new Field("c\\f\\North") { Name = "North", Farm = new Farm("c\\f") { Name = "Home", Client = new Client("c") { Name = "Acme" } } };
        var map = new RxMap { Name = "Pass", CropZoneName = "Corn" };
        map.Channels.Add(new RxChannel { Name = "N", Units = Units.gallons_per_acre });
        map.Channels.Add(new RxChannel { Name = "Lime", Units = Units.tons_per_acre });
        var zone = new RxPolygon { Geometry = new Polygon { Ring(-96, 41, 0.01) } };
        zone.Values.Add(2);
        zone.Values.Add(3);
        map.Polygons.Add(zone);
        new FMXWriter().WritePrescriptions(new[] { new WorkOrder { Field = field, RxMap = map } }, _dir);

        // The file name joins the client, farm and field names and the crop zone name with
        // underscores: Acme_Home_North_Corn.
        var shp = Path.Combine(_dir, "Prescriptions", "Acme_Home_North_Corn.shp");
        using (var r = new ShapeFileReader(shp))
        {
            // The single square zone is read back as a MultiPolygon.
            Assert.IsType<MultiPolygon>(r.Read());
            var values = r.GetValues();
            // Each channel's value is written multiplied by a factor tied to its Units. The checks
            // use two decimals.
            Assert.Equal(2 * 1069.06637, (double)values["N"], 2);
            Assert.Equal(3 * 8921.79122, (double)values["Lime"], 2);
        }
    }
}

using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using BinaryTools;
using Xunit;

public class BinaryFileTests : IDisposable
{
    private readonly string dir = Path.Combine(Path.GetTempPath(), "f006_" + Guid.NewGuid().ToString("N"));

    public BinaryFileTests() { Directory.CreateDirectory(dir); }

    public void Dispose() { Directory.Delete(dir, true); }

    static EvenByteDeltaSet YieldSet(double[] yields, string[] crops)
    {
        var set = new EvenByteDeltaSet();
        set.ColumnDefinitions.AddDefinitionsRow("Yield", false, "Delta", 5.0, 0.01, string.Empty);
        set.ColumnDefinitions.AddDefinitionsRow("Distance", false, "Delta", 0, 0, string.Empty);
        set.ColumnDefinitions.AddDefinitionsRow("Crop", true, "Choice", 0, 0, "Soja,Milho");
        for (int i = 0; i < yields.Length; i++)
        {
            DataRow row = set.BinaryData.NewBinaryRecordRow();
            row[0] = double.IsNaN(yields[i]) ? (object)DBNull.Value : yields[i];
            row[1] = 1.5 * (i + 1);
            row[2] = crops[i];
            set.BinaryData.AddBinaryRecordRow(row);
        }
        return set;
    }

    [Fact]
    public void SaveThenLoad_GivesColumnsOffsetsAndValues()
    {
        string file = Path.Combine(dir, "yield.ebd");
        SaveBinary.Save(file, "field-1", "task-1", "1", YieldSet(new[] { 12.347, double.NaN, 13.0 }, new[] { "Soja", "Soja", "Milho" }));
        SaveBinary.Save(file, "field-1", "task-1", "2", YieldSet(new[] { 7.5 }, new[] { "Milho" }));

        Assert.Equal(new List<string> { "Yield", "Distance", "Crop" }, new LoadBinary().GetColumns(file));
        List<int> offsets = new LoadBinary().LoadOffsets(file);
        Assert.Equal(2, offsets.Count);
        Assert.Equal(0, offsets[0]);
        Assert.True(offsets[1] > 0);

        var first = new EvenByteDeltaSet();
        new LoadBinary(file, offsets[0], first);
        Assert.Equal(3, first.ColumnDefinitions.RowCount);
        Assert.Equal("Delta", first.ColumnDefinitions[0].ColumnType);
        Assert.Equal(0.01, first.ColumnDefinitions[0].Precision);
        Assert.Equal(5.0, first.ColumnDefinitions[0].MaxDelta);
        Assert.Equal("Choice", first.ColumnDefinitions[2].ColumnType);
        Assert.Equal("Soja,Milho", first.ColumnDefinitions[2].Choices);
        Assert.True(first.ColumnDefinitions[2].InfrequentlyChanges);

        Assert.Equal(3, first.BinaryData.RowCount);
        // Stored at a precision of 0.01; the empty cell repeats the value the writer held.
        Assert.Equal(12.35, (double)first.BinaryData[0]["Yield"], 9);
        Assert.Equal(12.35, (double)first.BinaryData[1]["Yield"], 9);
        Assert.Equal(13.0, (double)first.BinaryData[2]["Yield"], 9);
        Assert.Equal(4.5, (double)first.BinaryData[2]["Distance"]);
        Assert.Equal("Milho", first.BinaryData[2]["Crop"]);
        BinaryColumnData data = first.BinaryData.GetBinaryColumnData(2, 0);
        Assert.Equal(13.0, data.OriginalValue);
        Assert.Equal(12.35, data.BaseValue, 9);
        Assert.Equal(65, data.EncodedValue);
        Assert.False(data.Redefinition);

        var second = new EvenByteDeltaSet();
        new LoadBinary(file, offsets[1], second);
        Assert.Equal(1, second.BinaryData.RowCount);
        Assert.Equal(7.5, (double)second.BinaryData[0]["Yield"], 9);
        Assert.True(second.BinaryData.GetBinaryColumnData(0, 0).Redefinition);
    }

    [Fact]
    public void LoadWithBinaryInfo_AddsPositionAndSectionData()
    {
        var set = new EvenByteDeltaSet();
        foreach (string id in new[] { "lat", "lon", "dist", "head", "mass", "time" })
            set.ColumnDefinitions.AddDefinitionsRow(id, false, "Delta", 0, 0, string.Empty);
        set.ColumnDefinitions.AddDefinitionsRow("sec1", false, "Choice", 0, 0, "On,Off");
        DataRow row = set.BinaryData.NewBinaryRecordRow();
        row.ItemArray = new object[] { -23.55, -46.63, 1.2, 90.0, 3.3, 2.0, "On" };
        set.BinaryData.AddBinaryRecordRow(row);
        string file = Path.Combine(dir, "sections.ebd");
        SaveBinary.Save(file, "f", "t", "1", set);

        var info = new BinaryInfo("lat", "lon", "head", "mass", "kg", "dist", "time", 1, 12.0, null,
            new List<SectionInfo> { new SectionInfo(1, null, "sec1", 6.0, -3.0) });
        var loaded = new EvenByteDeltaSet();
        new LoadBinary(file, 0, loaded, info);
        Assert.Equal(-23.55, (double)loaded.BinaryData[0][BinaryColumns.LatitudeColumn.ToString()]);
        Assert.Equal(3.3, (double)loaded.BinaryData[0][BinaryColumns.MeterColumn.ToString()]);
        Assert.Equal(2.0, (double)loaded.BinaryData[0][BinaryColumns.ElapsedTimeColumn.ToString()]);
        var section = (SectionInfo)loaded.Tables["SectionData"].Rows[0]["Section1"];
        Assert.Equal("On", section.RecordingStatus);
        Assert.Equal(6.0, section.SectionWidth);
    }

    [Fact]
    public void LoadWithBinaryInfo_LeavesAnEmptyMappedCellEmpty()
    {
        var set = new EvenByteDeltaSet();
        foreach (string id in new[] { "lat", "lon", "dist", "head", "mass", "time" })
            set.ColumnDefinitions.AddDefinitionsRow(id, false, "Delta", 0, 0, string.Empty);
        set.ColumnDefinitions.AddDefinitionsRow("sec1", false, "Choice", 0, 0, "On,Off");
        // No mass reading on the first record.
        foreach (object[] values in new[] { new object[] { -23.55, -46.63, 1.2, 90.0, DBNull.Value, 2.0, "On" }, new object[] { -23.56, -46.63, 1.2, 90.0, 3.3, 4.0, "On" } })
        {
            DataRow row = set.BinaryData.NewBinaryRecordRow();
            row.ItemArray = values;
            set.BinaryData.AddBinaryRecordRow(row);
        }
        string file = Path.Combine(dir, "nomass.ebd");
        SaveBinary.Save(file, "f", "t", "1", set);

        var info = new BinaryInfo("lat", "lon", "head", "mass", "kg", "dist", "time", 1, 12.0, null,
            new List<SectionInfo> { new SectionInfo(1, null, "sec1", 6.0, -3.0) });
        var loaded = new EvenByteDeltaSet();
        new LoadBinary(file, 0, loaded, info);
        Assert.Equal(2, loaded.BinaryData.RowCount);
        Assert.True(loaded.BinaryData[0].IsNull(BinaryColumns.MeterColumn.ToString()));
        Assert.Equal(-23.55, (double)loaded.BinaryData[0][BinaryColumns.LatitudeColumn.ToString()]);
        Assert.Equal(3.3, (double)loaded.BinaryData[1][BinaryColumns.MeterColumn.ToString()]);
    }
}

// Reference values from PROJ (cs2cs, WGS84 UTM): one point per path (general zone north, near Greenwich, south).
public class ProjectionTests
{
    [Theory]
    [InlineData(45, -93, 15, 500000.0, 4982950.4002)]
    [InlineData(52.2, 0.12, 31, 303189.3143, 5787193.0251)]
    [InlineData(-23.55, -46.63, -23, 333624.1812, 7394647.5221)]
    public void LLToUTM_And_Back(double lat, double lon, int zone, double easting, double northing)
    {
        int zoneNumber;
        Coord utm = Projection.LLToUTM(lat, lon, out zoneNumber);
        Assert.Equal(zone, zoneNumber);
        // Within a centimetre of PROJ.
        Assert.InRange(utm.X - easting, -0.01, 0.01);
        Assert.InRange(utm.Y - northing, -0.01, 0.01);

        Coord ll = Projection.UTMtoLL(new Coord(easting, northing), zone);
        Assert.InRange(ll.X - lon, -1e-7, 1e-7);
        Assert.InRange(ll.Y - lat, -1e-7, 1e-7);
    }

    [Fact]
    public void LLToUTM_OnAZonesWesternEdge_UsesThatZonesMeridian()
    {
        // -12 degrees starts zone 29 (central meridian -9): the edge lies next to a point a hair east of it.
        int zone, zoneEast;
        Coord edge = Projection.LLToUTM(40, -12, out zone);
        Coord east = Projection.LLToUTM(40, -11.99999, out zoneEast);
        Assert.Equal(29, zone);
        Assert.Equal(29, zoneEast);
        Assert.InRange(east.X - edge.X, 0.0, 1.0);
        Assert.InRange(east.Y - edge.Y, -0.1, 0.1);

        Coord ll = Projection.UTMtoLL(edge, zone);
        Assert.InRange(ll.X + 12, -1e-6, 1e-6);
    }

    [Fact]
    public void GetDistance_IsGreatCircleMetres()
    {
        // One degree of arc on a sphere of 6372795 m.
        Assert.InRange(Projection.GetDistance(0, 0, 0, 1) - 111226.2553, -0.001, 0.001);
        Assert.InRange(Projection.GetDistance(10, 20, 11, 20) - 111226.2553, -0.001, 0.001);
        Assert.Equal(6372795.0 * Math.PI / 2, Projection.GetDistance(0, 0, 90, 0), 3);
        Assert.Equal(0.0, Projection.GetDistance(-23.55, -46.63, -23.55, -46.63));
    }
}

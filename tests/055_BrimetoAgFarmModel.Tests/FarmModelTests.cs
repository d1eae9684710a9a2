/*
 * Checks the farm model's distance, area and perimeter measures, the pivot circle and its centre,
 * buffered sample storage, property lookups and summary and field helpers. The shapes are small
 * and hand-built from P, which takes longitude before latitude. Measures are compared in metres
 * within narrow ranges, so small changes to the Earth model or the formulas show up here.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.Extensions;
using Brimeto.Ag.FarmModel.Guidance;
using Brimeto.Ag.FarmModel.Spatial;
using Xunit;

public class FarmModelTests
{
    static Point P(double lon, double lat) => new Point { Longitude = lon, Latitude = lat };

    [Fact]
    public void DistancesAreaAndPerimeterAreInMetres()
    {
        // One degree of latitude comes to 111195 m, consistent with a 6371 km radius: π/180 ×
        // 6,371,000 ≈ 111,194.9.
        Assert.Equal(111195, P(0, 0).GetDistance(P(0, 1)), 0);
        // about 1 km x 1 km at the equator
        double d = 1000 / 111195.0;
        var square = new Polygon { new Line { P(0, 0), P(0, d), P(d, d), P(d, 0), P(0, 0) } };
        Assert.InRange(square.GetArea(), 999000, 1001000);
        Assert.InRange(square.GetPerimeter(), 3999, 4001);
        // The second ring is subtracted as a hole: its side is d/4 = 250 m, giving 62,500 m², and
        // 1,000,000 − 62,500 = 937,500, inside the range.
        square.Add(new Line { P(d / 4, d / 4), P(d / 4, d / 2), P(d / 2, d / 2), P(d / 2, d / 4) });
        Assert.InRange(square.GetArea(), 936000, 938000);
    }

    [Fact]
    public void PivotCentreAndLine()
    {
        var pivot = new Pivot("p") { Center = P(-96.5, 41.25), Radius = 400 };
        // With no stored points under that key, ToLine builds 73 points, each within a metre of
        // the radius.
        var circle = pivot.ToLine("Brimeto_OriginalPoints");
        Assert.Equal(73, circle.Count);
        Assert.All(circle, p => Assert.InRange(pivot.Center.GetDistance(p), 399, 401));
        // The centre is recovered from only the first 20 circle points, to five decimals.
        var centre = SpatialUtilities.CalculateCenter(new Line(circle.Take(20)));
        Assert.Equal(-96.5, centre.Longitude, 5);
        Assert.Equal(41.25, centre.Latitude, 5);
        // Collinear points have no fitting circle, so the result is null.
        Assert.Null(SpatialUtilities.CalculateCenter(new Line { P(0, 0), P(1, 1), P(2, 2) }));

        var stored = new Line { P(1, 2), P(3, 4) };
        pivot.Properties["Brimeto_OriginalPoints"] = stored;
        // Once the property holds a Line, ToLine returns that same instance instead of building a
        // circle.
        Assert.Same(stored, pivot.ToLine("Brimeto_OriginalPoints"));
    }

    [Fact]
    public void SamplesAreStoredWhenTheBuilderIsDisposed()
    {
        var product = new Product("urea") { Name = "Urea" };
        var use = new SensorUse { Sensor = Sensor.CreateSensor("Rate", SensorType.ApplicationRate, Units.MassFlowRateHectare, null) };
        var data = new DataSet("d");
        // The selector hands each value to the dictionary for disposal, so the builder is disposed
        // when the using block ends.
        using (var dict = new DisposableDictionary<string, SampleListBuilder>(kv => kv.Value))
        {
            var builder = dict["s"] = data.Samples.Open();
            for (int i = 0; i < 3; i++)
            {
                var sb = new SampleBuilder { CreatedUTC = new DateTime(2024, 1, 1).AddMinutes(i), Geometry = P(i, i) };
                sb.SampleValues.Add(new SampleValueBuilder { Product = product, SensorUseValue = new SensorUseValueBuilder { SensorUse = use, Value = i } });
                builder.Add(sb);
            }
            // Samples added through the builder are not visible until it is disposed.
            Assert.Empty(data.Samples);
        }
        Assert.Equal(new[] { 0.0, 1, 2 }, data.Samples.Select(s => s.SampleValues.Single().SensorUseValue.Value));
        // ProductStats counts the stored samples per product, here 3.
        Assert.Equal(3, use.ProductStats[product]);
    }

    [Fact]
    public void PropertiesAndSummaryHelpers()
    {
        IDictionary<string, object> props = new Dictionary<string, object> { { "a", 1.5 }, { "b", "2.5" }, { "c", null } };
        // GetValue converts stored values: the string "2.5" becomes 2.5, null stays null and a
        // missing key gives the supplied default.
        Assert.Equal(1.5, props.GetValue("a", 0.0));
        Assert.Equal(2.5, props.GetValue<double?>("b"));
        Assert.Null(props.GetValue<double?>("c"));
        Assert.Equal("x", props.GetValue("missing", "x"));
        Assert.False(props.TryGetValue("missing", out double _));

        var used = new Product("u") { Name = "Used" };
        var session = new Session("s");
        session.Products.Add(new ProductUse { Product = used });
        var task = new Task("t") { Name = "Spraying" };
        task.Sessions.Add(session);
        var summary = new Summary();
        summary.Products.Add(new Product("n") { Name = "Unused" });
        summary.Tasks.Add(task);
        summary.FinalizeSummary();
        // After FinalizeSummary, the CoverageMaterials filter lists only products used in a
        // session, so "Unused" is left out.
        Assert.Equal(new[] { "Used" }, summary.Products(ProductFilter.CoverageMaterials).Select(p => p.Name));
        Assert.Equal(new[] { "Spraying" }, summary.OperationTypes);

        var field = new Field("f") { Boundary = new MultiPolygon { new Polygon { new Line { P(0, 0), P(0, 2), P(2, 2), P(2, 0) } } } };
        // With false no origin is created; with true one is made at the boundary square's middle
        // latitude, 1.
        Assert.Null(field.GetOrCreateOrigin(false));
        Assert.Equal(1, field.GetOrCreateOrigin(true).Latitude);
        field.Landmarks.Add(new Landmark("o") { Type = LandmarkType.AreaObstacle });
        field.Landmarks.Add(new Landmark("r") { Type = LandmarkType.Rock });
        // The removal uses a new landmark with the same key; the false/false query then returns
        // nothing, while the true/true query still lists "r" after "o".
        field.Landmarks.Remove(new Landmark("r"));
        Assert.Empty(field.GetLandmarks(false, false));
        Assert.Equal(new[] { "o", "r" }, field.GetLandmarks(true, true).Select(l => l.Key));
    }
}

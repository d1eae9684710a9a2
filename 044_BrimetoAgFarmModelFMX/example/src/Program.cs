using System;
using System.IO;
using System.Linq;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.FMX;
using Brimeto.Ag.FarmModel.Guidance;
using Brimeto.Ag.FarmModel.Spatial;

// Reads an FMX card folder (the card root or its AgGPS folder) and prints what it holds.
// A folder without AgGPS first gets a small card written by FMXWriter, so the example can be tried.
static class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 1)
        {
            Console.Error.WriteLine("usage: FMXExample <card folder>");
            return 2;
        }
        var folder = args[0];
        if (ReaderUtilities.BuildCardPath(folder, "AgGPS") == Path.Combine(folder, "AgGPS") && !Directory.Exists(Path.Combine(folder, "AgGPS")))
        {
            new FMXWriter().WriteFiles(DemoSummary(), folder);
            Console.WriteLine("wrote a demo card to " + folder);
        }

        var reader = new FMXReader().ValidateFolder(folder);
        Console.WriteLine("files: " + string.Join(", ", reader.Files.Select(f => f.Name)));
        var summary = new Summary();
        reader.ReadFiles(summary);

        foreach (var field in summary.Fields)
        {
            Console.WriteLine("field {0} / {1} / {2}", field.Farm?.Client?.Name, field.Farm?.Name, field.Name);
            if (field.Boundary != null)
                Console.WriteLine("  boundary: {0} polygon(s), {1:F2} ha", field.Boundary.Count, field.Boundary.Sum(p => p.GetArea()) / 10000);
            foreach (var landmark in field.Landmarks)
                Console.WriteLine("  landmark: {0} ({1}, {2})", landmark.Name, landmark.Type, landmark.Geometry.GetType().Name);
            foreach (var pattern in field.GuidanceGroups.SelectMany(g => g.Patterns))
                Console.WriteLine("  guidance: {0} {1}", pattern.GetType().Name, pattern.Name);
        }
        foreach (var task in summary.Tasks)
        {
            Console.WriteLine("task {0} on {1}", task.Name, task.Field?.Name);
            foreach (var session in task.Sessions)
                Console.WriteLine("  session {0:u} - {1:u}, {2} ha, operator {3}, {4} sample(s)", session.StartUTC, session.EndUTC,
                    session.AreaHectares.Reported, session.Operators.FirstOrDefault()?.Operator.Name, session.DataSets.Sum(d => d.Samples.Count));
        }
        foreach (var message in summary.LogMessages)
            Console.WriteLine("log: " + message);
        return 0;
    }

    static Line Ring(double lon, double lat, double size) =>
        new Line { P(lon, lat), P(lon, lat + size), P(lon + size, lat + size), P(lon + size, lat), P(lon, lat) };

    static Point P(double lon, double lat) => new Point { Longitude = lon, Latitude = lat };

    static Summary DemoSummary()
    {
        var field = new Field("Demo\\Home\\North") { Name = "North", Farm = new Farm("Demo\\Home") { Name = "Home", Client = new Client("Demo") { Name = "Demo" } } };
        field.Boundary = new MultiPolygon { new Polygon { Ring(-47.9, -15.8, 0.01) } };
        field.Landmarks.Add(new Landmark("w") { Name = "Well", Type = LandmarkType.Well, Geometry = P(-47.895, -15.795) });
        var group = new PatternGroup("g") { Name = "AB" };
        group.Patterns.Add(new ABLine("ab") { Name = "AB", A = P(-47.9, -15.8), B = P(-47.89, -15.79) });
        field.GuidanceGroups.Add(group);
        var task = new Task("Demo\\Home\\North\\Spraying") { Name = "Spraying", Field = field, Type = TaskType.Liquid };
        var session = new Session("s") { Name = "Spraying", StartUTC = new DateTime(2024, 5, 2, 13, 0, 0), EndUTC = new DateTime(2024, 5, 2, 14, 0, 0), Duration = TimeSpan.FromHours(1) };
        session.AreaHectares.Reported = 100;
        var data = new DataSet("d");
        using (var samples = data.Samples.Open())
            samples.Add(new SampleBuilder { CreatedUTC = session.StartUTC.AddMinutes(5), Geometry = new Polygon { Ring(-47.9, -15.8, 0.001) } });
        session.DataSets.Add(data);
        task.Sessions.Add(session);
        var summary = new Summary();
        summary.Clients.Add(field.Farm.Client);
        summary.Farms.Add(field.Farm);
        summary.Fields.Add(field);
        summary.Tasks.Add(task);
        return summary;
    }
}

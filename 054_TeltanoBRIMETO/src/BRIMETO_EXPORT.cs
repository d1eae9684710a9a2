using System;
using System.Collections.Generic;
using System.Linq;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.FMX;
using Brimeto.Ag.FarmModel.Guidance;
using Brimeto.Ag.FarmModel.Spatial;
using Teltano.Licensing;
using FData = Teltano.FieldData;

namespace Teltano.BRIMETO
{
    /// <summary>
    /// Fields to a Brimeto display card: client, farm and field with boundary, AB lines and curves, put in the
    /// farm model and written by 044's FMX writer (AgGPS\Data\client\farm\field).
    /// </summary>
    public class BRIMETO_EXPORT
    {
        public enum BrimetoFormat { Teltano }

        readonly string _folder;
        public bool authorized { get; private set; }
        public Exception _exception = null;

        public BRIMETO_EXPORT(string secret, string folder)
        {
            LicenseProvider.Initialize(secret, "");
            authorized = LicenseProvider.ValidateFeature("BRIMETO-EXP");
            _folder = folder;
        }

        static Point P(FData.Point p) => new Point { Longitude = p.X, Latitude = p.Y };

        /// <summary>With addFarmName the field is named "farm - field".</summary>
        public bool Export_Brimeto(List<FData.Field> fields, BrimetoFormat format, bool segment, bool addFarmName, bool newFieldPerAdaptiveGroup, bool jobNames)
        {
            if (!authorized)
            {
                _exception = LicenseProvider.exception;
                return false;
            }
            try
            {
                var summary = new Summary();
                foreach (var f in fields)
                {
                    var client = summary.Clients.FirstOrDefault(c => c.Name == f.ClientName);
                    if (client == null) summary.Clients.Add(client = new Client(f.ClientName) { Name = f.ClientName });
                    var farm = summary.Farms.FirstOrDefault(x => x.Name == f.FarmName && x.Client == client);
                    if (farm == null) summary.Farms.Add(farm = new Farm(f.ClientName + "\\" + f.FarmName) { Name = f.FarmName, Client = client });
                    string name = addFarmName ? f.FarmName + " - " + f.FieldName : f.FieldName;
                    var field = new Field(farm.Key + "\\" + name) { Name = name, Farm = farm };
                    var outer = f.Boundaries.Where(b => b.Type == FData.Boundary.BoundaryType.External).ToList();
                    if (outer.Count > 0)
                    {
                        field.Boundary = new MultiPolygon();
                        foreach (var b in outer)
                            field.Boundary.Add(new Polygon { new Line(b.Points.Select(P).ToList()) });
                    }
                    var group = new PatternGroup(field.Key + "\\AB") { Name = name };
                    foreach (var ab in f.ABLines)
                        group.Patterns.Add(new ABLine(field.Key + "\\" + ab.Name) { Name = ab.Name, A = P(ab.A), B = P(ab.B) });
                    foreach (var cu in f.ABCurves)
                    {
                        var curve = new Curve(field.Key + "\\" + cu.Name) { Name = cu.Name };
                        foreach (var p in cu.Points) curve.Points.Add(P(p));
                        group.Patterns.Add(curve);
                    }
                    if (group.Patterns.Count > 0) field.GuidanceGroups.Add(group);
                    summary.Fields.Add(field);
                }
                new FMXWriter().WriteFiles(summary, _folder);
                return true;
            }
            catch (Exception ex)
            {
                _exception = ex;
                return false;
            }
        }
    }
}

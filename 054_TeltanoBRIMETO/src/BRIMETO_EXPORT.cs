/*
 * Turns the program's own field records into a Brimeto farm model and writes the whole model to
 * one folder. The licence check runs in the constructor and again at each export. A failed export
 * stores the cause in _exception and returns false instead of throwing. Export_Brimeto walks the
 * fields in order and reuses a client or farm already created under the same name. It calls
 * NewField for every field, and with newFieldPerAdaptiveGroup for every adaptive group too, so all
 * objects sit in one Summary before a single write.
 */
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
    /// Fields to a Brimeto display card: client, farm and field with boundary (internal boundaries as area landmarks),
    /// AB lines, AB curves, adaptive curves (one guidance group per adaptive group, or per curve with segment; with
    /// newFieldPerAdaptiveGroup each adaptive group is a field of its own, named "field - group") and flags as
    /// point landmarks, put in the farm model and written by 044's FMX writer (AgGPS\Data\client\farm\field).
    /// </summary>
    public class BRIMETO_EXPORT
    {
        public enum BrimetoFormat { Teltano }

        readonly string _folder;
        public bool authorized => Licensing.authorized;
        /// <summary>
        /// Set when an export returns false, to either the licence provider's exception or the one
        /// caught while building or writing; a later successful export does not reset it.
        /// </summary>
        public Exception _exception = null;

        public BRIMETO_EXPORT(string secret, string folder)
        {
            // The provider is initialised before the first feature check. That check's result is
            // cached only on success, so Export_Brimeto can ask again.
            LicenseProvider.Initialize(secret, "");
            Licensing.ValidateFeature("BRIMETO-EXP");
            _folder = folder;
        }

        /// <summary>
        /// X becomes longitude and Y latitude, so X=10.5, Y=52.1 gives Longitude 10.5, Latitude
        /// 52.1.
        /// </summary>
        static Point P(FData.Point p) => new Point { Longitude = p.X, Latitude = p.Y };

        /// <summary>A field of the summary with the boundaries and flags of f; internal boundaries are area landmarks.</summary>
        static Field NewField(Summary summary, Farm farm, string name, FData.Field f)
        {
            // The key joins the farm key and the field name with a backslash: farm key "C\F" and
            // name "Lot 4" give "C\F\Lot 4". Landmark and guidance keys extend it the same way.
            var field = new Field(farm.Key + "\\" + name) { Name = name, Farm = farm };
            var outer = f.Boundaries.Where(b => b.Type == FData.Boundary.BoundaryType.External).ToList();
            // A field without external boundaries keeps a null Boundary. Each external boundary
            // becomes its own single-ring polygon, so two outer boundaries give two polygons.
            if (outer.Count > 0)
            {
                field.Boundary = new MultiPolygon();
                foreach (var b in outer)
                    field.Boundary.Add(new Polygon { new Line(b.Points.Select(P).ToList()) });
            }
            // Internal boundaries are area landmarks (the card keeps one ring per boundary polygon).
            foreach (var b in f.Boundaries.Where(b => b.Type == FData.Boundary.BoundaryType.Internal))
                field.Landmarks.Add(new Landmark(field.Key + "\\" + b.Name) { Name = b.Name, Type = LandmarkType.Default, Geometry = new Polygon { new Line(b.Points.Select(P).ToList()) } });
            // A null Flags list is treated as empty.
            foreach (var flag in f.Flags ?? new List<FData.Flag>())
                field.Landmarks.Add(new Landmark(field.Key + "\\" + flag.Name) { Name = flag.Name, Type = LandmarkType.SinglePoint, Geometry = P(flag.Point) });
            // The field joins the summary here, so every call, including the one per adaptive
            // group, adds a separate field to the output.
            summary.Fields.Add(field);
            return field;
        }

        /// <summary>With addFarmName the field is named "farm - field".</summary>
        public bool Export_Brimeto(List<FData.Field> fields, BrimetoFormat format, bool segment, bool addFarmName, bool newFieldPerAdaptiveGroup, bool jobNames)
        {
            // The same cached check as in the constructor; once it has succeeded, the provider is
            // not asked again.
            if (!Licensing.ValidateFeature("BRIMETO-EXP"))
            {
                _exception = LicenseProvider.exception;
                return false;
            }
            try
            {
                var summary = new Summary();
                foreach (var f in fields)
                {
                    // Clients match by name only, so input fields with the same client name share
                    // one Client.
                    var client = summary.Clients.FirstOrDefault(c => c.Name == f.ClientName);
                    if (client == null) summary.Clients.Add(client = new Client(f.ClientName) { Name = f.ClientName });
                    // Farms match by name and by the Client object just found, so equal farm names
                    // under different clients stay separate.
                    var farm = summary.Farms.FirstOrDefault(x => x.Name == f.FarmName && x.Client == client);
                    if (farm == null) summary.Farms.Add(farm = new Farm(f.ClientName + "\\" + f.FarmName) { Name = f.FarmName, Client = client });
                    string name = addFarmName ? f.FarmName + " - " + f.FieldName : f.FieldName;
                    var field = NewField(summary, farm, name, f);
                    // Adaptive curves are grouped by their Group value: curves a1 and a2 in group
                    // "G" and b1 in "H" give two groups.
                    var adaptives = (f.Adaptives ?? new List<FData.AdaptiveCurve>()).GroupBy(a => a.Group).ToList();
                    foreach (var ag in adaptives)
                    {
                        // With newFieldPerAdaptiveGroup each group gets a new field that carries
                        // its own landmarks and boundary built again from f. The AB group below
                        // still goes to the main field.
                        var target = newFieldPerAdaptiveGroup ? NewField(summary, farm, name + " - " + ag.Key, f) : field;
                        // Each element of this loop becomes one PatternGroup. With segment, a1, a2
                        // and b1 give three groups, each named after its curve. Without segment
                        // they give two groups, named "G" and "H".
                        foreach (var part in segment ? ag.Select(a => new[] { a }) : new[] { ag.ToArray() })
                        {
                            var g = new PatternGroup(target.Key + "\\" + part[0].Name) { Name = segment ? part[0].Name : ag.Key };
                            foreach (var a in part)
                            {
                                var curve = new Curve(g.Key + "\\" + a.Name) { Name = a.Name };
                                foreach (var p in a.Points) curve.Points.Add(P(p));
                                g.Patterns.Add(curve);
                            }
                            target.GuidanceGroups.Add(g);
                        }
                    }
                    // AB lines and AB curves share one group named like the field, and it is added
                    // only to the main field.
                    var group = new PatternGroup(field.Key + "\\AB") { Name = name };
                    foreach (var ab in f.ABLines)
                        group.Patterns.Add(new ABLine(field.Key + "\\" + ab.Name) { Name = ab.Name, A = P(ab.A), B = P(ab.B) });
                    foreach (var cu in f.ABCurves)
                    {
                        var curve = new Curve(field.Key + "\\" + cu.Name) { Name = cu.Name };
                        foreach (var p in cu.Points) curve.Points.Add(P(p));
                        group.Patterns.Add(curve);
                    }
                    // An empty group is dropped, so a field with no AB lines or curves gets no AB
                    // group.
                    if (group.Patterns.Count > 0) field.GuidanceGroups.Add(group);
                }
                // Writing happens once, after every field is built. An exception anywhere, the
                // writer included, is stored in _exception and the method returns false.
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

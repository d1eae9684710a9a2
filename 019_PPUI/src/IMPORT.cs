/*
 * Reads fields from a data folder with the ADAPT plug-in and writes them either as a JSON list or
 * as two shapefiles. LeCampos turns each catalog field of every imported model into a Field with
 * its farm and client names, boundary rings, AB lines and AB curves. Importa calls LeCampos and
 * picks the output by Program.outputFormat; for shapefiles, Ring closes the polygon rings and Atts
 * gives every feature the same five attributes. The import button runs Importa on the chosen
 * folder, shows success or an empty-result message, and then closes the form.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AGK_Translation_Loader;
using AgGateway.ADAPT.ApplicationDataModel.ADM;
using AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries;
using AgGateway.ADAPT.ApplicationDataModel.Guidance;
using NetTopologySuite.Features;
using NetTopologySuite.Geometries;
using NetTopologySuite.IO.Esri;
using Newtonsoft.Json;
using PrecisionPlanting.ADAPT._2020;
using Teltano.FieldData;
using Point = Teltano.FieldData.Point;

namespace PP_UI
{
    /// <summary>
    /// /R: a folder written by the Precision Planting 2020 plug-in is read back through it. Its
    /// fields go to Program.jsonFile as a JSON list of fields (format JSON), or to boundary and
    /// guidance shapefiles beside it (format SHP, into Program.outputDest when given).
    /// </summary>
    public class IMPORT : Form
    {
        internal TextBox txtCaminho = new TextBox { Left = 12, Top = 12, Width = 300 };
        Button btnFolder = new Button { Left = 318, Top = 10, Width = 30, Text = "..." };
        internal Button btnImport = new Button { Left = 12, Top = 44, Width = 160 };
        Button btnSair = new Button { Left = 188, Top = 44, Width = 160 };

        public IMPORT()
        {
            Text = Program.APPNAME;
            ClientSize = new System.Drawing.Size(360, 80);
            btnImport.Text = I18n.TXT("@Adapt_btnImport");
            btnSair.Text = I18n.TXT("@JD_EXP_btnSair");
            // Disabled until a folder is typed or picked; both the TextChanged handler and the
            // folder dialog enable it.
            btnImport.Enabled = false;
            btnFolder.Click += btnFolder_Click;
            txtCaminho.TextChanged += (s, e) => btnImport.Enabled = txtCaminho.Text.Length > 0;
            btnImport.Click += btnImport_Click;
            btnSair.Click += (s, e) => Close();
            Controls.AddRange(new Control[] { txtCaminho, btnFolder, btnImport, btnSair });
        }

        private void btnFolder_Click(object sender, EventArgs e)
        {
            using (var fbd = new FolderBrowserDialog())
            {
                if (fbd.ShowDialog() == DialogResult.OK)
                {
                    txtCaminho.Text = fbd.SelectedPath;
                    btnImport.Enabled = true;
                }
            }
        }

        /// <summary>The fields of every model the plug-in finds in the folder.</summary>
        internal static List<Field> LeCampos(string folder)
        {
            var plugin = new Plugin();
            plugin.Initialize(null);
            var fields = new List<Field>();
            // A folder the plug-in does not recognise yields an empty list, which Importa reports
            // as failure.
            if (!plugin.IsDataCardSupported(folder, null)) return fields;
            foreach (ApplicationDataModel model in plugin.Import(folder, null))
            {
                Catalog c = model.Catalog;
                foreach (var f in c.Fields)
                {
                    // Farm and client are looked up by reference id in the model's catalog; when
                    // there is no match the name is left null, and Atts later writes it as an
                    // empty string.
                    var field = new Field
                    {
                        FieldName = f.Description,
                        FarmName = c.Farms.Find(x => x.Id.ReferenceId == f.FarmId)?.Description,
                        ClientName = c.Growers.Find(x => x.Id.ReferenceId == f.GrowerId)?.Name,
                        Boundaries = new List<Boundary>(),
                        Headlands = new List<Headland>(),
                        ABLines = new List<ABLine>(),
                        ABCurves = new List<ABCurve>(),
                        Adaptives = new List<AdaptiveCurve>(),
                    };
                    foreach (FieldBoundary fb in c.FieldBoundaries.Where(x => x.FieldId == f.Id.ReferenceId))
                    {
                        // Each polygon gives one External boundary from its exterior ring,
                        // followed by one Internal boundary per interior ring.
                        foreach (var poly in fb.SpatialData.Polygons)
                        {
                            field.Boundaries.Add(new Boundary { Type = Boundary.BoundaryType.External, Name = fb.Description, Points = Pts(poly.ExteriorRing.Points) });
                            foreach (var ring in poly.InteriorRings)
                            {
                                // The name and passable flag come from the attribute entry whose
                                // Shape equals this ring; without such an entry the name stays
                                // null and Passable is false.
                                var att = fb.InteriorBoundaryAttributes.Find(x => x.Shape == ring);
                                field.Boundaries.Add(new Boundary { Type = Boundary.BoundaryType.Internal, Name = att?.Description, Passable = att?.IsPassable ?? false, Points = Pts(ring.Points) });
                            }
                        }
                    }
                    // Guidance reaches the field in two steps: first the groups listed in the
                    // field's GuidanceGroupIds, then the patterns each of those groups lists.
                    foreach (var gg in c.GuidanceGroups.Where(x => f.GuidanceGroupIds.Contains(x.Id.ReferenceId)))
                    {
                        foreach (var gp in c.GuidancePatterns.Where(x => gg.GuidancePatternIds.Contains(x.Id.ReferenceId)))
                        {
                            // Only AB lines, and AB curves with at least one shape, are kept; a
                            // curve contributes only its first shape, and other pattern kinds are
                            // dropped.
                            if (gp is AbLine ab)
                                field.ABLines.Add(new ABLine { Name = gp.Description, A = new Point(ab.A.X, ab.A.Y), B = new Point(ab.B.X, ab.B.Y) });
                            else if (gp is AbCurve cu && cu.Shape.Count > 0)
                                field.ABCurves.Add(new ABCurve { Name = gp.Description, Points = Pts(cu.Shape[0].Points) });
                        }
                    }
                    fields.Add(field);
                }
            }
            return fields;
        }

        /// <summary>
        /// Copies only X and Y into the program's own point type.
        /// </summary>
        static List<Point> Pts(List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> pts) => pts.Select(p => new Point(p.X, p.Y)).ToList();

        /// <summary>Writes the fields in Program.outputFormat; true when any field was read.</summary>
        internal bool Importa(string folder)
        {
            List<Field> fields = LeCampos(folder);
            if (fields.Count == 0) return false;
            // JSON output overwrites Program.jsonFile with the whole list and writes no
            // shapefiles.
            if (Program.outputFormat == "JSON")
            {
                File.WriteAllText(Program.jsonFile, JsonConvert.SerializeObject(fields));
                return true;
            }
            // Shapefiles go to Program.outputDest, or, when it is empty, to the folder that holds
            // Program.jsonFile.
            string dest = string.IsNullOrEmpty(Program.outputDest) ? Path.GetDirectoryName(Path.GetFullPath(Program.jsonFile)) : Program.outputDest;
            var factory = new GeometryFactory();
            var bnd = new List<IFeature>();
            // AB lines and AB curves share one line layer and are told apart by the TIPO
            // attribute.
            var lin = new List<IFeature>();
            foreach (Field f in fields)
            {
                foreach (Boundary b in f.Boundaries)
                    bnd.Add(new Feature(factory.CreatePolygon(Ring(b.Points)), Atts(f, b.Name, b.Type.ToString())));
                foreach (ABLine l in f.ABLines)
                    lin.Add(new Feature(factory.CreateLineString(new[] { new Coordinate(l.A.X, l.A.Y), new Coordinate(l.B.X, l.B.Y) }), Atts(f, l.Name, "ABLine")));
                foreach (ABCurve l in f.ABCurves)
                    lin.Add(new Feature(factory.CreateLineString(l.Points.Select(p => new Coordinate(p.X, p.Y)).ToArray()), Atts(f, l.Name, "ABCurve")));
            }
            // A layer with no features writes no file, so PP_LIN.shp is absent when no field had
            // guidance; the result is still true.
            if (bnd.Count > 0) Shapefile.WriteAllFeatures(bnd, Path.Combine(dest, "PP_BND.shp"));
            if (lin.Count > 0) Shapefile.WriteAllFeatures(lin, Path.Combine(dest, "PP_LIN.shp"));
            return true;
        }

        static Coordinate[] Ring(List<Point> pts)
        {
            var c = pts.Select(p => new Coordinate(p.X, p.Y)).ToList();
            // Shapefile polygons need a closed ring. When the last point differs from the first in
            // X or Y, a copy of the first is appended, so A,B,C becomes A,B,C,A, while A,B,C,A
            // stays unchanged.
            if (!c[0].Equals2D(c[c.Count - 1])) c.Add(c[0].Copy());
            return c.ToArray();
        }

        /// <summary>
        /// Null names become empty strings. Boundaries carry External or Internal as TIPO, and
        /// guidance lines carry ABLine or ABCurve.
        /// </summary>
        static AttributesTable Atts(Field f, string name, string type) => new AttributesTable
        {
            { "CLIENTE", f.ClientName ?? "" }, { "FAZENDA", f.FarmName ?? "" }, { "TALHAO", f.FieldName ?? "" },
            { "NOME", name ?? "" }, { "TIPO", type },
        };

        private void btnImport_Click(object sender, EventArgs e)
        {
            if (Importa(txtCaminho.Text))
                MessageBox.Show(I18n.TXT("@Adapt_SUCESSO"), Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
            else
                MessageBox.Show(I18n.TXT("@Adapt_lbStatus_Vazio"), Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            // Closes the form whether the import succeeded or not.
            Close();
        }
    }
}

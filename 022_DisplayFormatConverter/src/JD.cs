/*
 * Puts guidance line and swath shapefiles onto a display card in one of three card formats.
 * Exporta maps the destination folder to a temporary drive letter and builds the factory for the
 * format. It then finds or creates the client, farm and field named in Utils, appends one curve
 * per non-empty feature set to that field's stream, and exports the setup and the stream. Curva
 * builds each curve from a feature set's coordinates.
 */
namespace Display_Format_Converter {
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using DotSpatial.Data;
    using RallaRia.RepresentationSystem;
    using RallaRia.UnitSystem;
    using RallaRia.VALVIDEX.Models.RCD.Setup;
    using RallaRia.VALVIDEX.Models.RCD.Spatial;
    using RallaRia.VALVIDEX.ModelsImpl.Factories;
    using RallaRia.VALVIDEX.SpatialTools;
    using Teltano.IO;
    using Coordinate = DotSpatial.Topology.Coordinate;

    /// <summary>
    /// Writes guidance lines (line and swath shapefiles) to a display card through the display SDK: each line
    /// shapefile becomes a curved track line of the field Utils.CLIENTE / FAZENDA / TALHAO, its lines stored relative
    /// to the first point, every line opened and closed by a 999.9 marker point (the layout the importers read).
    /// </summary>
    internal static class JD {
        const string PastaSetups = @"C:\Teltano\AgroCAD\JDPlugin\Setups";
        static readonly Guid hostID = new Guid("6f1e2d3c-4b5a-4978-8695-a4b3c2d1e0f9");

        /// <summary>
        /// Card goes to the source folder chosen (merge of all items) or to the folder of the file being converted,
        /// mapped to Utils.auxDrive while written. GS3_2630 and GS2_1800 cards take the setup Utils.setupJD (also as
        /// profile name); GS2_2600 cards have no profile.
        /// </summary>
        internal static void Exporta(IFeatureSet linhas, IFeatureSet swaths, string formato) {
            string destino = MainScreen.mergeAllItems ? MainScreen.selectedFolder : MainScreen.upFolder;
            // The factories are given the drive root rather than the folder itself; the finally
            // block removes the mapping even when a later step throws.
            Subst.MapDrive(Utils.auxDrive, destino);
            try {
                string raiz = Utils.auxDrive + ":\\";
                string perfil = string.IsNullOrEmpty(Utils.setupJD) ? Program.APPNAME : Utils.setupJD;
                RcdModelFactory factory;
                if (formato == "GS3_2630") factory = GS3ModelFactory.Create(raiz, hostID, true, false);
                else if (formato == "GS2_1800") factory = GS3BModelFactory.Create(raiz, hostID, true, false);
                else factory = GS2ModelFactory.Create(raiz, hostID, true, false);
                if (!(factory is GS2ModelFactory)) factory.CreateProfile(perfil);

                ISetupStream setupStream = factory.CreateCardModel().SetupStream;
                ISetup setup = setupStream.Setup;
                // An empty setup on a profile-based card is first filled with the clients, farms
                // and fields of the named library setup, so the lookups below can match those
                // entries instead of adding new ones.
                if (setup.Clients.Count == 0 && !(factory is GS2ModelFactory) && Utils.setupJD != string.Empty) {
                    ISetup biblioteca = GS2ModelFactory.Create(Path.Combine(PastaSetups, Utils.setupJD), hostID).CreateCardModel().SetupStream.Setup;
                    foreach (IClient c in biblioteca.Clients) setup.Clients.Add(c);
                    foreach (IFarm f in biblioteca.Farms) setup.Farms.Add(f);
                    foreach (IField f in biblioteca.Fields) setup.Fields.Add(f);
                }
                // The client is matched by name, the farm by name and client, and the field by
                // name and farm. Each missing one is created and added, so repeated runs reuse the
                // same hierarchy.
                IClient cliente = setup.Clients.FirstOrDefault(c => c.Name == Utils.CLIENTE);
                if (cliente == null) setup.Clients.Add(cliente = factory.CreateClient(Utils.CLIENTE));
                IFarm fazenda = setup.Farms.FirstOrDefault(f => f.Name == Utils.FAZENDA && f.Client == cliente);
                if (fazenda == null) setup.Farms.Add(fazenda = factory.CreateFarm(Utils.FAZENDA, cliente));
                IField talhao = setup.Fields.FirstOrDefault(f => f.Name == Utils.TALHAO && f.Farm == fazenda);
                if (talhao == null) setup.Fields.Add(talhao = factory.CreateField(Utils.TALHAO, fazenda));

                // A field already on the card keeps its lines; the new ones are added.
                IFieldImportExportStream stream = factory.CreateCardModel().FieldImportExportStreams.FirstOrDefault(s => s.Field.ID == talhao.ID)
                    ?? factory.CreateFieldImportExportStream(talhao);
                List<ICurvedTrackLine> curvas = stream.CurvedTrackLines.ToList();
                // Lines and swaths each become a separate curve and are skipped when null or
                // empty. A curve is named after its source file, or after the field when the set
                // has no file name.
                foreach (IFeatureSet fs in new[] { linhas, swaths }) {
                    if (fs == null || fs.Features.Count == 0) continue;
                    string nome = string.IsNullOrEmpty(fs.Filename) ? Utils.TALHAO : Path.GetFileNameWithoutExtension(fs.Filename);
                    curvas.Add(Curva(factory, fs, nome));
                }
                stream.CurvedTrackLines = curvas;
                setupStream.Export();
                stream.Export();
            } finally {
                Subst.UnmapDrive(Utils.auxDrive);
            }
        }

        static ICurvedTrackLine Curva(RcdModelFactory factory, IFeatureSet fs, string nome) {
            // Features with no coordinates are dropped before the origin and the bounds are taken.
            List<IList<Coordinate>> linhas = fs.Features.Select(f => f.Coordinates).Where(c => c.Count > 0).ToList();
            Coordinate origem = linhas[0][0];
            // The bounds span every kept point: north and south are the largest and smallest Y,
            // and east and west are the largest and smallest X.
            double norte = linhas.SelectMany(l => l).Max(c => c.Y), sul = linhas.SelectMany(l => l).Min(c => c.Y);
            double leste = linhas.SelectMany(l => l).Max(c => c.X), oeste = linhas.SelectMany(l => l).Min(c => c.X);
            UnitOfMeasure cm = UnitSystemManager.Instance.UnitOfMeasures["cm"];
            ICurvedTrackLine curva = factory.CreateCurvedTrackLine(factory.CreateMBR(norte, sul, leste, oeste), factory.CreateSpatialPoint(origem.X, origem.Y),
                new VariableNumber(new VariableRepresentation(127, cm.UnitType), new BaseNumber(0, cm)),
                new VariableNumber(new VariableRepresentation(128, cm.UnitType), new BaseNumber(0, cm)), nome);

            UnitOfMeasure grau = UnitSystemManager.Instance.UnitOfMeasures["arcdeg"];
            DefShapeLayerBase layer = new DefPointShapeLayer(grau, grau);
            // The slope attribute is created on the layer before any point, and ponto sets its
            // value right after adding each point.
            curva.Slope = layer.AddSpatialValueDouble();
            Action<Coordinate, double> ponto = (c, valor) => {
                // Points are stored relative to the origin: with origin (500, 200), the coordinate
                // (510, 205) is written as (10, 5).
                layer.NewShape().NewPart().NewPoint().SetXY(c.X - origem.X, c.Y - origem.Y);
                curva.Slope.Value = valor;
            };
            // A line of three points yields five: a 999.9 marker at its first point, the three
            // points with value 1, and a 999.9 marker at its last point.
            foreach (IList<Coordinate> linha in linhas) {
                ponto(linha[0], 999.9);
                foreach (Coordinate c in linha) ponto(c, 1);
                ponto(linha[linha.Count - 1], 999.9);
            }
            curva.ShapeLayer = layer;
            return curva;
        }
    }
}

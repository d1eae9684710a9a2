/*
 * Maps the chosen card folder to a free drive letter, opens the card through the display factory
 * picked by the radio buttons, and falls back to a named setup folder from the library when the
 * card holds no clients. btnLer must run first: it maps the drive into auxDrive and caches the
 * setup in _setupLido, which the cascading client, farm and field combo boxes then filter. The
 * delete handlers reload the setup from the card, export it, and then copy it back into the
 * library. The remaining helpers build boundary, flag and curve layers and write the streams, with
 * the export itself handed to a background worker.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AGK_Translation_Loader;
using DotSpatial.Data;
using RallaRia.RepresentationSystem;
using RallaRia.UnitSystem;
using RallaRia.VALVIDEX.Models;
using RallaRia.VALVIDEX.Models.RCD.Enums;
using RallaRia.VALVIDEX.Models.RCD.Setup;
using RallaRia.VALVIDEX.Models.RCD.Spatial;
using RallaRia.VALVIDEX.ModelsImpl.Factories;
using RallaRia.VALVIDEX.SpatialTools;
using Teltano.IO;
using Boundary = Teltano.FieldData.Boundary;
using Coordinate = DotSpatial.Topology.Coordinate;
using Flag = Teltano.FieldData.Flag;
using Headland = Teltano.FieldData.Headland;
using Point = Teltano.FieldData.Point;

namespace ExportaDados
{
    public partial class frmExportar : Form
    {
        /// <summary>Separator of the client#farm#field#gleba#curve file names of the curve renaming.</summary>
        internal static char _separador = '#';

        /// <summary>Library of saved setups, one folder each.</summary>
        const string PastaSetups = @"C:\Teltano\AgroCAD\JDPlugin\Setups";

        /// <summary>Drive letter the card folder is mapped to while the card is written.</summary>
        char auxDrive;
        /// <summary>
        /// Passed unchanged to every factory Create call, both for the card and for the library
        /// folders.
        /// </summary>
        readonly Guid _hostID = new Guid("6f1e2d3c-4b5a-4978-8695-a4b3c2d1e0f9");
        string jsonFile;
        /// <summary>
        /// A field initializer, so the value is read from Program once per form instance; later
        /// changes to Program._pathExport are not seen here.
        /// </summary>
        string _pathExport = Program._pathExport;
        /// <summary>
        /// Incremented by CriaBoundary for each interior boundary it skips because that boundary
        /// has fewer than three points.
        /// </summary>
        int QtIntBoundErr;

        public frmExportar(string json)
        {
            InitializeComponent();
            jsonFile = json;
            // The Replace turns the backslashes into the platform separator; on Windows it changes
            // nothing.
            DirectoryInfo setups = new DirectoryInfo(PastaSetups.Replace('\\', Path.DirectorySeparatorChar));
            // When the library folder is missing the list stays empty, and btnLer then stops with
            // its error message because nothing can be selected.
            if (setups.Exists)
            {
                foreach (DirectoryInfo setup in setups.GetDirectories())
                {
                    // Only folder names are listed; CarregaSetup and SalvaSetup rebuild the full
                    // path with Path.Combine(PastaSetups, name).
                    cbxSetup.Items.Add(setup.Name);
                }
            }
        }

        /// <summary>Reads "client#farm#field" (the code of JDEXP.txt).</summary>
        internal static bool LeCodigo(string codigo, out string cliente, out string fazenda, out string talhao)
        {
            // Every piece is kept, so extra separators simply add parts; "A#B#C#D" gives A, B and
            // C and ignores D.
            string[] partes = codigo.Split(_separador);
            // The out values are set before the length check because every return path must assign
            // them; a short code such as "A#B" returns false with all three empty.
            cliente = fazenda = talhao = string.Empty;
            if (partes.Length < 3) return false;
            cliente = partes[0];
            fazenda = partes[1];
            talhao = partes[2];
            return true;
        }

        /// <summary>Maps the card folder to a free drive letter (released first if one is mapped).</summary>
        private void montaDrive()
        {
            // Releasing first means the form holds at most one mapping at a time.
            liberaDrive();
            // The stored letter is later turned into a root such as "E:\" by FabricaSelecionada,
            // DetectaSetupExistente and the delete handlers.
            auxDrive = Subst.GetAvailable();
            Subst.MapDrive(auxDrive, txtCaminho.Text);
        }

        private void liberaDrive()
        {
            // '\0' marks "nothing mapped", so calling this twice, or before any mapping exists,
            // does nothing.
            if (auxDrive != '\0')
            {
                Subst.UnmapDrive(auxDrive);
                auxDrive = '\0';
            }
        }

        /// <summary>Makes the card's folder of the chosen display and gives the setup chosen in the list.</summary>
        private string DetectaSetupExistente(string pasta)
        {
            // CreateDirectory does nothing when the folder already exists; with auxDrive 'E' and
            // pasta "GS3_2630" it makes "E:\GS3_2630".
            Directory.CreateDirectory(Path.Combine(auxDrive.ToString() + ":\\", pasta).Replace('\\', Path.DirectorySeparatorChar));
            string setup = "";
            // Invoke reads the selection on the combo box's own thread, so this can be called from
            // the worker; it is synchronous, so setup is filled before the return.
            cbxSetup.Invoke(new Action(() => setup = cbxSetup.SelectedItem.ToString()));
            return setup;
        }

        /// <summary>
        /// The card's setup (on the profile typed, for displays with profiles); a card that has none yet gets the clients, farms and fields of the named setup of the
        /// library (kept there as a GS2 card).
        /// </summary>
        private ISetupStream CarregaSetup(dynamic factory, string setup)
        {
            // A GS2 factory is never given a profile. Every other factory switches to the typed
            // profile with its surrounding blanks trimmed.
            if (!(factory is GS2ModelFactory))
            {
                // factory is dynamic, so SelectProfile is resolved at run time on the concrete
                // factory type.
                factory.SelectProfile(txtPerfil.Text.Trim());
            }
            ISetupStream setupStream = ((RcdModelFactory)factory).CreateCardModel().SetupStream;
            // The fallback depends only on the client count; a card with farms or fields but no
            // clients is still overwritten by CopiaSetup.
            if (setupStream.Setup.Clients.Count == 0)
            {
                ISetup biblioteca = GS2ModelFactory.Create(Path.Combine(PastaSetups, setup), _hostID).CreateCardModel().SetupStream.Setup;
                // This only changes the setup in memory; nothing reaches the card until a caller
                // runs Export.
                CopiaSetup(biblioteca, setupStream.Setup);
            }
            return setupStream;
        }

        /// <summary>Saves the card's setup into the library under the given name.</summary>
        private void SalvaSetup(RcdModelFactory factory, string setup)
        {
            ISetupStream biblioteca = GS2ModelFactory.Create(Path.Combine(PastaSetups, setup), _hostID, true).CreateCardModel().SetupStream;
            // A fresh card model is created here, so the card is read again. That is why the
            // delete handlers call Export before SalvaSetup, so the library receives the setup
            // after the removal.
            CopiaSetup(factory.CreateCardModel().SetupStream.Setup, biblioteca.Setup);
            biblioteca.Export();
        }

        private static void CopiaSetup(ISetup origem, ISetup destino)
        {
            // Clearing first makes the destination an exact replacement of the source rather than
            // a merge.
            destino.Clients.Clear();
            destino.Farms.Clear();
            destino.Fields.Clear();
            // Clients are added before farms and farms before fields, so owners are present before
            // the items that refer to them.
            foreach (IClient cliente in origem.Clients) destino.Clients.Add(cliente);
            foreach (IFarm fazenda in origem.Farms) destino.Farms.Add(fazenda);
            foreach (IField talhao in origem.Fields) destino.Fields.Add(talhao);
        }

        /// <summary>Finds or adds the client, farm and field in the setup; fieldIndex is the field's place in Setup.Fields.</summary>
        private ISetupStream CriaCFT(dynamic factory, ISetupStream setupStream, string cliente, string fazenda, string talhao, out int fieldIndex)
        {
            ISetup setup = setupStream.Setup;
            // Only the first client with this name is used; later duplicates are ignored.
            IClient client = setup.Clients.FirstOrDefault(c => c.Name == cliente);
            if (client == null)
            {
                client = factory.CreateClient(cliente);
                setup.Clients.Add(client);
            }
            // A farm must match both the name and this exact client object, so farms with the same
            // name under other clients are not reused.
            IFarm farm = setup.Farms.FirstOrDefault(f => f.Name == fazenda && f.Client == client);
            if (farm == null)
            {
                farm = factory.CreateFarm(fazenda, client);
                setup.Farms.Add(farm);
            }
            // The index is the field's position in setup.Fields at this moment; any later add or
            // remove can move it.
            fieldIndex = setup.Fields.ToList().FindIndex(f => f.Name == talhao && f.Farm == farm);
            if (fieldIndex == -1)
            {
                setup.Fields.Add((IField)factory.CreateField(talhao, farm));
                // A new field is appended, so with four fields already present its index is 4.
                fieldIndex = setup.Fields.Count - 1;
            }
            return setupStream;
        }

        /// <summary>A number of the given representation code and unit.</summary>
        private VariableNumber CreateVariableNumber(int representacao, string unidade, double valor)
        {
            // The unit is looked up by its key; its unit type goes into the representation and the
            // unit itself goes with the value.
            UnitOfMeasure uom = UnitSystemManager.Instance.UnitOfMeasures[unidade];
            return new VariableNumber(new VariableRepresentation(representacao, uom.UnitType), new BaseNumber(valor, uom));
        }

        private DefinedTypeValue CreateDefinedType(int dominio, int membro)
        {
            return new DefinedTypeValue(dominio, membro);
        }

        /// <summary>Headland groups: the exterior offset, and the interior one when given.</summary>
        private IList<IHeadlandGroup> CreateHeadlands(dynamic factory, bool novo, double externo, double interno = double.NaN)
        {
            List<IHeadlandGroup> grupos = new List<IHeadlandGroup>();
            // The exterior group always comes first. The group name is the enum member's name.
            grupos.Add(factory.CreateHeadlandGroup(BoundaryType.HeadlandExterior.ToString(), externo));
            // NaN is the default that means "no interior"; CreateHeadlands(f, true, 12) gives one
            // group, and passing 12 and 6 gives two.
            if (!double.IsNaN(interno))
            {
                grupos.Add(factory.CreateHeadlandGroup(BoundaryType.HeadlandInterior.ToString(), interno));
            }
            return grupos;
        }

        private IBoundary CriaBoundary(dynamic factory, IField field, bool novo, IMBR mbr, List<Point> pontos)
        {
            return CriaBoundary(factory, field, novo, mbr, pontos, new List<Boundary>());
        }

        private IBoundary CriaBoundary(dynamic factory, IField field, bool novo, IMBR mbr, List<Point> pontos, List<Boundary> internos)
        {
            // Both headland lists are empty and grupos is null, so only the exterior and interior
            // rings are written.
            return CriaBoundary(factory, field, novo, mbr, pontos, internos, new List<Headland>(), new List<Headland>(), null);
        }

        /// <summary>Exterior boundary and interior boundaries, with the headlands of the one kind given.</summary>
        private IBoundary CriaBoundary(dynamic factory, IField field, bool novo, IMBR mbr, List<Point> pontos, List<Boundary> internos, List<Headland> cabeceiras, bool cabeceirasInternas, IList<IHeadlandGroup> grupos)
        {
            // The flag decides which slot the one list fills; true puts the headlands in the
            // interior slot and leaves the exterior slot empty.
            return cabeceirasInternas
                ? CriaBoundary(factory, field, novo, mbr, pontos, internos, new List<Headland>(), cabeceiras, grupos)
                : CriaBoundary(factory, field, novo, mbr, pontos, internos, cabeceiras, new List<Headland>(), grupos);
        }

        /// <summary>
        /// The field's boundary layer: one shape a ring (X longitude, Y latitude) with its type (exterior, interior,
        /// headland exterior or interior); interior rings refer to an attribute holding their name and passability.
        /// </summary>
        private IBoundary CriaBoundary(dynamic factory, IField field, bool novo, IMBR mbr, List<Point> pontos, List<Boundary> internos, List<Headland> cabeceirasExternas, List<Headland> cabeceirasInternas, IList<IHeadlandGroup> grupos)
        {
            IBoundary boundary = factory.CreateBoundary(field, mbr);
            DefShapeLayerBase layer = (DefShapeLayerBase)boundary.ShapeLayer;
            // The exterior ring is written first, with attribute -1, meaning it refers to no
            // interior attribute.
            AddAnel(boundary, layer, pontos, BoundaryType.Exterior, -1);
            // Ids rise only for accepted rings, so they stay consecutive; interior rings of 5, 2
            // and 4 points get ids 1 and 2, and QtIntBoundErr goes up by one.
            long id = 1;
            // A null list is treated as empty. Headland rings below are not checked for point
            // count.
            foreach (Boundary interno in internos ?? new List<Boundary>())
            {
                if (interno.Points == null || interno.Points.Count < 3)
                {
                    QtIntBoundErr++;
                    continue;
                }
                // The attribute is added before its ring, and both carry the same id; a null name
                // becomes an empty string.
                boundary.InteriorBoundaryAttributes.Add(factory.CreateBoundaryAttribute(id, interno.Name ?? "", interno.Passable));
                AddAnel(boundary, layer, interno.Points, BoundaryType.Interior, id++);
            }
            foreach (Headland cabeceira in cabeceirasExternas ?? new List<Headland>())
            {
                AddAnel(boundary, layer, cabeceira.Points, BoundaryType.HeadlandExterior, -1);
            }
            foreach (Headland cabeceira in cabeceirasInternas ?? new List<Headland>())
            {
                AddAnel(boundary, layer, cabeceira.Points, BoundaryType.HeadlandInterior, -1);
            }
            return boundary;
        }

        private static void AddAnel(IBoundary boundary, DefShapeLayerBase layer, List<Point> pontos, BoundaryType tipo, long atributo)
        {
            // Each ring becomes a new shape with a single part.
            DefPart part = layer.NewShape().NewPart();
            foreach (Point ponto in pontos)
            {
                part.NewPoint().SetXY(ponto.X, ponto.Y);
            }
            // The type and attribute-reference columns are set once per ring, after its points are
            // added.
            boundary.SpatialColumns[BoundaryColumnType.Type].Value = (long)tipo;
            boundary.SpatialColumns[BoundaryColumnType.AttributeRefEId].Value = atributo;
        }

        /// <summary>One flag session a flag name, holding the points of the field's flags of that name.</summary>
        private IFieldFlagStream CreateFlagExportStream(dynamic factory, IField field, List<IFlag> flags, IMBR mbr, List<Flag> bandeiras)
        {
            // One session layer is made for every flag in flags, even when no bandeira matches it,
            // so a session can be empty.
            IFieldFlagStream stream = factory.CreateFieldFlagStream(field);
            foreach (IFlag flag in flags)
            {
                IFlagSessionLayer sessao = factory.CreateFlagSessionLayer(flag, FlagType.Point);
                DefShapeLayerBase layer = (DefShapeLayerBase)sessao.ShapeLayer;
                // Flags are matched by exact name, and flags without a point are skipped.
                foreach (Flag bandeira in bandeiras.Where(b => b.Name == flag.Name && b.Point != null))
                {
                    layer.NewShape().NewPart().NewPoint().SetXY(bandeira.Point.X, bandeira.Point.Y);
                }
                stream.FlagSessionLayers.Add(sessao);
            }
            return stream;
        }

        /// <summary>Writes the setup and the field's streams to the card.</summary>
        private void exportar(dynamic factory, ISetupStream setupStream, IFieldImportExportStream fieldStream, IFieldABCurveStream abCurveStream)
        {
            // The setup is written first, then the field stream; the curve stream is written only
            // when it is not null.
            setupStream.Export();
            fieldStream.Export();
            if (abCurveStream != null)
            {
                abCurveStream.Export();
            }
        }

        /// <summary>The curve's points (relative to its reference point) as a point layer, with each point's marker as its value.</summary>
        private void CriaValoresNaLinha(ICurvedTrackLine curva, List<Point> pontos, BackgroundWorker worker, DoWorkEventArgs e)
        {
            // Degrees are used for both axes of the layer.
            UnitOfMeasure grau = UnitSystemManager.Instance.UnitOfMeasures["arcdeg"];
            DefShapeLayerBase layer = new DefPointShapeLayer(grau, grau);
            // The value column is created before any point is added, so each point can receive its
            // value right after it is placed.
            curva.Slope = layer.AddSpatialValueDouble();
            foreach (Point ponto in pontos)
            {
                // Cancellation is checked before every point; returning here skips the final
                // assignment, so the curve keeps its previous layer.
                if (worker.CancellationPending)
                {
                    e.Cancel = true;
                    return;
                }
                layer.NewShape().NewPart().NewPoint().SetXY(ponto.X, ponto.Y);
                // The point's Z is stored as the value of the point just added.
                curva.Slope.Value = Convert.ToDouble(ponto.Z);
            }
            curva.ShapeLayer = layer;
        }

        /// <summary>
        /// Joins several boundary polygons into one ring: each further polygon is spliced in at the closest pair of
        /// vertices (there and back along the link).
        /// </summary>
        private IList<Coordinate> UneLimites(IFeatureSet poligonos)
        {
            List<Coordinate> anel = new List<Coordinate>();
            foreach (Feature poligono in poligonos.Features)
            {
                // The closing vertex, which repeats the first, is dropped; the ring is closed once
                // at the end instead.
                List<Coordinate> outro = poligono.Coordinates.Take(poligono.Coordinates.Count - 1).ToList();
                if (anel.Count == 0)
                {
                    anel.AddRange(outro);
                    continue;
                }
                ZWLB menor = null;
                // Every vertex pair is compared, so the cost is the product of the two vertex
                // counts.
                for (int i = 0; i < anel.Count; i++)
                {
                    for (int j = 0; j < outro.Count; j++)
                    {
                        double distancia = anel[i].Distance(outro[j]);
                        // The strict comparison keeps the first pair found when two distances tie.
                        if (menor == null || distancia < menor.distancia)
                        {
                            menor = new ZWLB(poligono, distancia, i, j, anel[i], outro[j]);
                        }
                    }
                }
                // The other ring is rotated to start and end at vertex j; for [a,b,c,d] with j=2
                // this gives [c,d,a,b,c]. Then P1 is added to return along the link.
                List<Coordinate> volta = outro.Skip(menor.posicao2).Concat(outro.Take(menor.posicao2 + 1)).ToList();
                volta.Add(menor.P1);
                // Inserting after position i gives anel[i], c, d, a, b, c, anel[i], anel[i+1] and
                // so on, which makes one continuous ring.
                anel.InsertRange(menor.posicao + 1, volta);
            }
            // The ring is closed by repeating its first vertex.
            anel.Add(anel[0]);
            return anel;
        }

        private void btnExportar_Click(object sender, EventArgs e)
        {
            // The button is disabled so that no second run can start while the worker is busy;
            // RunWorkerAsync throws if the worker is already running.
            btnExportar.Enabled = false;
            bgw.RunWorkerAsync();
        }

        private void bgw_DoWork(object sender, DoWorkEventArgs e)
        {
            // The worker is passed through so that exporta can check CancellationPending.
            exporta((BackgroundWorker)sender, e);
        }

        /// <summary>Maps the card and lists the clients of the chosen setup.</summary>
        private void btnLer_Click(object sender, EventArgs e)
        {
            if (cbxSetup.SelectedIndex == -1)
            {
                MessageBox.Show(I18n.TXT("@JD_EXP_Erro_1"));
                return;
            }
            // The card is remapped on every read, which releases any previous letter.
            montaDrive();
            RcdModelFactory factory = FabricaSelecionada(auxDrive.ToString() + ":\\");
            // The cached setup feeds the combo boxes, while the delete handlers reload their own
            // copy from the card.
            _setupLido = CarregaSetup(factory, cbxSetup.SelectedItem.ToString()).Setup;
            cbxCliente.Items.Clear();
            cbxFazenda.Items.Clear();
            cbxTalhão.Items.Clear();
            foreach (IClient cliente in _setupLido.Clients)
            {
                cbxCliente.Items.Add(cliente.Name);
            }
            btnExportar.Enabled = true;
        }

        ISetup _setupLido;

        /// <summary>The factory of the chosen display, on the card's profile.</summary>
        private RcdModelFactory FabricaSelecionada(string raiz)
        {
            RcdModelFactory factory;
            // GS2 returns without a profile, matching CarregaSetup; the other displays are checked
            // in this order, and GS3 is used when none of them is checked.
            if (rdbGS2.Checked) return GS2ModelFactory.Create(raiz, _hostID, true);
            if (rdbGS21800.Checked) factory = GS3BModelFactory.Create(raiz, _hostID, true, false);
            else if (rdbSDU.Checked) factory = CommandCenterModelFactory.Create(raiz, _hostID, true);
            else factory = GS3ModelFactory.Create(raiz, _hostID, true);
            factory.SelectProfile(txtPerfil.Text.Trim());
            return factory;
        }

        private void cbxCliente_SelectedIndexChanged(object sender, EventArgs e)
        {
            // SelectedIndex becomes -1 when the delete handlers clear the selection, and the lists
            // are left as they are in that case.
            if (cbxCliente.SelectedIndex == -1) return;
            cbxFazenda.Items.Clear();
            cbxTalhão.Items.Clear();
            // Farms are filtered by client name, not by client object.
            foreach (IFarm fazenda in _setupLido.Farms.Where(f => f.Client.Name == cbxCliente.SelectedItem.ToString()))
            {
                cbxFazenda.Items.Add(fazenda.Name);
            }
            cbxFazenda.Enabled = true;
            btnExcCli.Enabled = true;
        }

        private void cbxFazenda_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (cbxFazenda.SelectedIndex == -1) return;
            cbxTalhão.Items.Clear();
            // Fields are filtered by farm name only, so fields of same-named farms under other
            // clients are listed too.
            foreach (IField talhao in _setupLido.Fields.Where(f => f.Farm.Name == cbxFazenda.SelectedItem.ToString()))
            {
                cbxTalhão.Items.Add(talhao.Name);
            }
            cbxTalhão.Enabled = true;
            btnExcFaz.Enabled = true;
        }

        private void cbxTalhão_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The delete button follows the selection and turns off again when the selection is
            // cleared.
            btnExcTal.Enabled = cbxTalhão.SelectedIndex != -1;
        }
    }
}

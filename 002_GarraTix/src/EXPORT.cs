/*
 * Exports a list of fields, or a list of featuresets, to one or more target formats chosen in a
 * brand tree. The constructors filter or register areas and reproject the input to EPSG 4326.
 * DefaultFormOptions then builds the controls and fills the brand tree, the coordinate-system
 * combo, the field tree and the setup combos. Picking a brand runs LiberaControles, which enables
 * only that brand's option groups. Picking a folder sets _selectedFolder and _mappedFolder. OK
 * turns the checked tree nodes into new Field objects and runs DoExport once per chosen brand,
 * sharing _mappedFolder, _mergeISO, _error and the drive letter in letra.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System;
using System.Drawing;
using Microsoft.Win32;
using System.Collections.Generic;
using Teltano.FieldData;
using Field = Teltano.FieldData.Field;
using Boundary = Teltano.FieldData.Boundary;
using File = System.IO.File;
using Point = System.Drawing.Point;
using System.Threading.Tasks;
using System.Globalization;
using AGK_Translation_Loader;
using System.Threading;
using Teltano.BRIMETO.AgAPI.Models;
using System.Text.RegularExpressions;
using System.Security.Principal;
using Teltano.GeoAPI;
using NetTopologySuite.Geometries;
using PrecisionPlanting.ADAPT;
using Teltano.Licensing;
using static Teltano.GeoAPI.CS_Convertion;
using static Teltano.GeoAPI.Featureset;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using AGE;
using static AGK_Translation_Loader.I18n;

namespace GarraTix
{
	public partial class EXPORT : Form
	{
		#region PROPRIEDADES
		/// <summary>
		/// Created on the first connection in ConnectBrimetoAg and reused afterwards; its _LOrgs
		/// list backs the organization combo by position.
		/// </summary>
		private GarraTix.Models.BRIMETO_AG _brimetoAg = null;

		/// <summary>
		/// Set to RETURN = 0 by the Cancel button and by Escape; read by whoever opened the dialog.
		/// </summary>
		public IMPORT_RET _importRet = new IMPORT_RET();
		private Brands.Name _selectedBrand;
		private string _selectedFolder = "";
		private string _mappedFolder = "";
		/// <summary>
		/// Static, so it keeps the last picked folder for every later instance in the same process;
		/// it seeds the folder picker's start path.
		/// </summary>
		private static string _lastFolder = "";
		/// <summary>
		/// Reset at each OK click and overwritten by each failing exporter, so it holds the latest
		/// failure; its message is shown only when no brand succeeded.
		/// </summary>
		private Exception _error = new Exception();

		private object _impInstance = null;

		/// <summary>
		/// All three start at 4326. EPSG_DEST and EPSG_WGS84 go to the shapefile writer; EPSG_PROJ
		/// is replaced by the caller's input code and handed to the ADAPT loader and the
		/// online-upload model.
		/// </summary>
		private int EPSG_DEST = 4326;
		private int EPSG_PROJ = 4326;
		private int EPSG_WGS84 = 4326;

		/// <summary>
		/// Field count taken before any area filtering, so EXPORT_Shown can tell "no fields at all"
		/// from "every field was filtered out".
		/// </summary>
		private int qtLFieldsOri = 0;

		/// <summary>
		/// Chosen from cbxProductType by index; passed to the whole-list CNH export only, not to
		/// the per-farm one.
		/// </summary>
		private Teltano.CNH.CNH_EXPORT.ProductType _productType = Teltano.CNH.CNH_EXPORT.ProductType.SEED;
		#endregion

		#region VARIAVEIS	

		/// <summary>
		/// Non-null only when the featureset constructor is used. It switches the dialog into
		/// generic mode: only the shapefile brand is listed, DoExport writes the featuresets, and
		/// OK closes the form.
		/// </summary>
		List<Featureset> LFS_GEN = null;

		/// <summary>
		/// Drive letter used by MapDriveIfNeeded for long paths. It is unmapped on load, on close,
		/// before each new mapping and after each online upload.
		/// </summary>
		char letra = 'a';
		private string _charTemp = "$$$";

		/// <summary>
		/// Passed to the license provider and to every exporter constructor.
		/// </summary>
		private string secret = null;
		private List<Field> LFields = new List<Field>();
		/// <summary>
		/// Cache flag for GetBrimetoAgContents; GetBrimetoAgCFT clears it so the next call reads
		/// the lists again.
		/// </summary>
		private bool _haveReadContents = false;
		/// <summary>
		/// -2 means no organization chosen yet; brand selection and each pass of the OK loop reset
		/// it.
		/// </summary>
		private int _currentOrgSelected = -2;
		/// <summary>
		/// True only while treeBrands_AfterSelect runs LiberaControles. The extra dialog therefore
		/// opens on a user pick, not when btnExpand re-runs LiberaControles.
		/// </summary>
		private bool _showTapDialog = false;

		/// <summary>
		/// Each folder pick resets it to true, and the TASKDATA or cn1 prompts in
		/// TreatDisplayFolders may turn it false. When false, MergeOrCleanISOFolder empties
		/// TASKDATA before an ISOXML export.
		/// </summary>
		private bool _mergeISO = true;
		/// <summary>
		/// Both setup paths are recomputed by CheckSetupsPath during construction; these values
		/// only hold until then.
		/// </summary>
		private string _pathJDSetups = Path.Combine(Utils.basePath, "CONFIG\\RallaRia\\Setups");
		private string _pathJDDefaultSetup = Path.Combine(Utils.basePath, "CONFIG\\RallaRia\\Default\\GS3_2630");

		/// <summary>
		/// Used in the fields constructor to fetch allowed areas from the server when the engine
		/// has none loaded.
		/// </summary>
		private AGAreaManager.AREAS _areas_instance = new AGAreaManager.AREAS("&&^cei2;;", "ha");

		#endregion

		#region CONTRUTORES

		/// <summary>
		/// The fields constructor. It counts the input before filtering, then either keeps only
		/// allowed areas or registers the areas, and reprojects to 4326. It must store LFields
		/// before DefaultFormOptions, because that method sorts and displays this.LFields.
		/// </summary>
		public EXPORT(string secret, int EPSG_IN, List<Field> LFields, bool BlockNonRegisteredAreas = false)
		{
			qtLFieldsOri = LFields.Count;
			if (BlockNonRegisteredAreas)
			{
				// The parameter is reassigned, so only the allowed subset is reprojected and
				// shown. The count in qtLFieldsOri still reflects the full input.
				LFields = AllowOrBlockAreas.AllowedAreas(LFields);
			}
			else
			{
				try
				{
					// Limits are fetched only when the engine's list is null or empty. Any failure
					// here or in RegisterAreas is swallowed, and the export goes on unfiltered.
					if (AGENGINE.AGE_ALLOWED_LIMITS == null || AGENGINE.AGE_ALLOWED_LIMITS.Count == 0)
					{
						_areas_instance.GetAreasFromServer();
					}
					AllowOrBlockAreas.RegisterAreas(LFields, EPSG_IN);
				}
				catch
				{

				}
			}
			// All exporters below receive WGS84 coordinates. EPSG_PROJ keeps the caller's code for
			// the ADAPT and online-upload paths.
			CS_Convertion.Reproject(LFields, EPSG_IN, 4326);
			this.secret = secret;
			EPSG_PROJ = EPSG_IN;
			LFS_GEN = null;
			this.LFields = LFields;
			// true lists every brand and shows the expand button. Multi-export is allowed only in
			// this constructor.
			DefaultFormOptions(true);
			ckbMulti.Enabled = true;
		}
		/// <summary>
		/// The featureset constructor registers no areas. LFields stays the empty list from its
		/// declaration, so the field tree is empty and DoExport uses LFS_GEN instead.
		/// </summary>
		public EXPORT(string secret, int EPSG_IN, List<Featureset> LFeaturesets, bool BlockNonRegisteredAreas = false)
		{
			if (BlockNonRegisteredAreas)
			{
				LFeaturesets = AllowOrBlockAreas.AllowedAreas(LFeaturesets);
			}
			CS_Convertion.Reproject(LFeaturesets, EPSG_IN, 4326);
			this.secret = secret;
			EPSG_PROJ = EPSG_IN;
			LFS_GEN = LFeaturesets;
			DefaultFormOptions(false);
			ckbMulti.Enabled = false;
		}

		#endregion

		/// <summary>
		/// Builds the whole form. The order matters: the culture and InitializeComponent come
		/// first, then the path checks, where CheckSetupsPath can throw and abort construction.
		/// After that the combos and trees are filled, and licensing is initialized last.
		/// </summary>
		private void DefaultFormOptions(bool classification = true)
		{
			// Invariant culture on the UI thread makes number formatting and parsing independent
			// of the user's regional settings for every later step.
			System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.InvariantCulture;
			InitializeComponent();
			Utils.BasePathCheck();
			GarraTix.Models.ADAPT.CheckAdaptPluginsPath();
			CheckSetupsPath();
			Text = "AgEngine - " + I18n.TXT("@GEI_EXP_title") + "  |  V: " + this.ProductVersion;

			btnCancel.Text = I18n.TXT("@BT_SAIR");
			btnOK.Text = I18n.TXT("@BT_EXPORTAR");

			ckbSplitFolder.Text = I18n.TXT("@SplitFoldersByCFT");
			ckbSplitGroups.Text = I18n.TXT("@SplitGroupsInFiles");
			gbGeneric.Text = I18n.TXT("@GEI_gbGeneric");
			ckbSegmenta.Text = I18n.TXT("@Subdividir_Segmentos");
			ckbSubtract.Text = I18n.TXT("@Subtrair_Limites_Internos");
			ckbAddInternals.Text = I18n.TXT("@Adicionar_Limites_Internos_Sobrepostos");
			gbRateSHP.Text = I18n.TXT("@RateSHP");
			lbRate.Text = I18n.TXT("@PP_EXP_VISUAL_lbRate");
			btnPP_Info.Text = I18n.TXT("@PP_EXO_VISUAL_btnInfo");
			ckbSplitFolderByFarm.Text = I18n.TXT("@SplitFoldersByFarm");

			lbProduto.Text = I18n.TXT("@Adapt_PRODUTO") + ":";
			cbxProductType.Items.Add(I18n.TXT("@ProductSEED"));
			cbxProductType.Items.Add(I18n.TXT("@ProductSPRAY"));
			cbxProductType.Items.Add(I18n.TXT("@ProductSPREAD"));
			// Setting index 0 raises cbxProductType_SelectedIndexChanged, which keeps _productType
			// at the first product type.
			cbxProductType.SelectedIndex = 0;

			gbJD_Perfil.Text = I18n.TXT("@JD_EXP_lbPerfil");
			ckbJD_Perfil.Text = I18n.TXT("@JD_EXP_ckbPerfil");

			ckbNewFieldPerAdaptiveGroup.Text = I18n.TXT("@NewFieldPerAdaptiveGroup");
			ckbAddFarmName.Text = I18n.TXT("@Brimeto_EXP_ckbAddFarmName");
			ckbJobNames.Text = I18n.TXT("@Brimeto_EXP_ckbJobNames");

			gbOrgs.Text = I18n.TXT("@OPC_gb1");

			// Row height follows the icon height plus 2 pixels, so each brand icon fits its row.
			treeBrands.ItemHeight = this.imageListBrands.ImageSize.Height + 2;
			treeBrands.Indent = 0;

			btnExpand.Visible = classification;

			// The options panel starts collapsed. ResizeForm(false) shrinks the designer width by
			// 486 pixels to match, and ExpandCollapsePanel later adds them back.
			FormBorderStyle = FormBorderStyle.FixedSingle;
			splitContainer1.FixedPanel = FixedPanel.Panel2;
			splitContainer1.IsSplitterFixed = true;
			splitContainer1.Panel1MinSize = 400;
			splitContainer1.Panel2MinSize = 296;
			splitContainer1.Panel2Collapsed = true;
			ResizeForm(false);

			// These labels must stay identical to the ones PopulateTree writes. SelectNodesbyType
			// finds nodes by text prefix.
			ckbSelectAll.Text = I18n.TXT("@SELECTALLNODES");
			cbSelect.Items.Add(I18n.TXT("@BOUNDARIES"));
			cbSelect.Items.Add(I18n.TXT("@OBSTACLES"));
			cbSelect.Items.Add(I18n.TXT("@EXTHEADLANDS"));
			cbSelect.Items.Add(I18n.TXT("@INTHEADLANDS"));
			cbSelect.Items.Add(I18n.TXT("@ADAPTIVES"));
			cbSelect.Items.Add(I18n.TXT("@ABCURVES"));
			cbSelect.Items.Add(I18n.TXT("@ABLINES"));
			cbSelect.Items.Add(I18n.TXT("@FLAGS"));

			// Sorted by client, then farm, then field, so the tree and the profile list come out
			// in that order.
			this.LFields = LFields.OrderBy(x => x.ClientName).ThenBy(x => x.FarmName).ThenBy(x => x.FieldName).ToList();
			// PopulateTree replaces LFields with the merged list before Populate_cbxJD_Setup reads
			// farm names from it. LiberaControles runs with no brand selected, so the folder
			// button starts disabled.
			PopolateBrands(classification);
			PopulateCS();
			PopulateTree();
			LiberaControles();
			Populate_cbxJD_Setup();


			LicenseProvider.Initialize(secret, Path.Combine(Utils.basePath, "DLLs"));
			Licensing.ValidateFeature("INTERFACES");
			try
			{
				// Drops any mapping left on the current drive letter; errors are ignored because
				// usually nothing is mapped.
				Teltano.IO.Subst.UnmapDrive(letra);
			}
			catch
			{
			}
		}

		/// <summary>
		/// Picks the folder of display setups and the default setup folder. When the executable
		/// path contains either of two host-application names, the host's own folders are
		/// preferred, falling back to the base path if they are missing. The final setups folder
		/// must exist, or construction stops with DirectoryNotFoundException.
		/// </summary>
		internal void CheckSetupsPath()
		{
			string currentPath = Path.GetDirectoryName(Application.ExecutablePath);
			if (currentPath.Contains("Autodesk") || currentPath.Contains("AutoCAD"))
			{
				_pathJDSetups = Path.Combine(Utils.basePathAgroCAD, "JDPlugin\\Setups");
				_pathJDDefaultSetup = Path.Combine(Utils.basePathAgroCAD, "ADAPT\\Setup\\GS3_2630");
				if (!Directory.Exists(_pathJDSetups))
				{
					_pathJDSetups = Path.Combine(Utils.basePath, "CONFIG\\RallaRia\\Setups");
					_pathJDDefaultSetup = Path.Combine(Utils.basePath, "CONFIG\\RallaRia\\Default\\GS3_2630");
				}
			}
			else
			{
				_pathJDSetups = Path.Combine(Utils.basePath, "CONFIG\\RallaRia\\Setups");
				_pathJDDefaultSetup = Path.Combine(Utils.basePath, "CONFIG\\RallaRia\\Default\\GS3_2630");
			}
			// Backslashes are swapped for the platform separator only for this existence check;
			// the stored path keeps backslashes.
			if (!Directory.Exists(_pathJDSetups.Replace('\\', Path.DirectorySeparatorChar)))
			{
				throw new DirectoryNotFoundException(_pathJDSetups);
			}
		}

		/// <summary>
		/// Grows or shrinks the form by 486 pixels and moves it by half that, so it stays centred.
		/// For example, width 800 at X = 500 expands to 1286 at X = 257. Calls must alternate,
		/// which the ExpandCollapsePanel methods ensure by checking Panel2Collapsed first.
		/// </summary>
		private void ResizeForm(bool Expand)
		{
			int width = 486;
			Size figSize = new Size(Width, Height);

			if (Expand)
			{
				figSize.Width += width;
				Location = new Point(Location.X - (width / 2), Location.Y);
			}
			else
			{
				figSize.Width -= width;
				Location = new Point(Location.X + (width / 2), Location.Y);
			}
			Size = figSize;
		}

		/// <summary>
		/// Each node's Name is later parsed with Enum.Parse into Brands.Name, so keys must match
		/// the enum members exactly. The last argument is an index into imageListBrands, whose
		/// order is fixed by the designer.
		/// </summary>
		private void PopolateBrands(bool classification = true)
		{
			if (classification)
			{
				treeBrands.Nodes.Add("WELVEDEX", "WELVEDEX", 0);
				treeBrands.Nodes.Add("AGRES", "Agres", 21);
				treeBrands.Nodes.Add("CNH", "CNH Industrial", 1);
				treeBrands.Nodes.Add("DJI", "DJI", 20);
				treeBrands.Nodes.Add("VELBEVO", "Velbevo", 19);
				treeBrands.Nodes.Add("FJDYNAMICS", "FJDynamics", 22);
				treeBrands.Nodes.Add("HEXAGON", "Hexagon", 3);
				treeBrands.Nodes.Add("ISOXML", "Isoxml", 4);
				treeBrands.Nodes.Add("WELBEBEX", "Welbebex", 5);
				treeBrands.Nodes.Add("RALLARIA", "RallaRia", 6);
				treeBrands.Nodes.Add("PLA", "PLA", 9);
				treeBrands.Nodes.Add("PRECISION_PLANTING", "Precision Planting", 10);
				treeBrands.Nodes.Add("RAVEN", "Raven", 11);
				treeBrands.Nodes.Add("SHP", "Shapefile (" + I18n.TXT("@Generic") + ")", 12);
				treeBrands.Nodes.Add("PRIVEREX", "Priverex", 14);
				treeBrands.Nodes.Add("SELVATRO", "Selvatro", 16);
				treeBrands.Nodes.Add("SELVATRO_TAP", "Selvatro (TAP)", 15);
				treeBrands.Nodes.Add("BRIMETO", "Brimeto", 17);
				treeBrands.Nodes.Add("BRIMETO_AG", "Brimeto (TAS)", 17);
			}
			else{
				// Generic mode offers only the shapefile writer.
				treeBrands.Nodes.Add("SHP", "Shapefile Genérico", 12);
			}
		}

		/// <summary>
		/// Resets every option group to disabled and clears the split-folder and subtract boxes,
		/// then enables what the selected brand uses. Because subtract was just cleared, each
		/// "gbRateSHP.Enabled = ckbSubtract.Checked" below yields false. The rate group and
		/// add-internals only come back through ckbSubtract_CheckedChanged. Re-running this, as
		/// btnExpand does, also drops those two choices.
		/// </summary>
		private void LiberaControles()
		{
			btnFolder.Enabled = true;
			cbCoords.Enabled = false;
			gbGeneric.Enabled = false;

			gbSHP.Enabled = false;
			ckbSplitFolder.Checked = false;
			ckbSubtract.Checked = false;

			gbCNH.Enabled = false;

			gbJD.Enabled = false;

			gbBrimeto.Enabled = false;

			btnPP_Info.BackColor = Control.DefaultBackColor;
			gbRateSHP.Enabled = false;

			gbOrgs.Enabled = false;

			if (treeBrands.SelectedNode != null)
			{
				lbStatus.Text = I18n.TXT("@GEI_EXP_ExportFolder");
				switch (_selectedBrand)
				{
					case Brands.Name.WELVEDEX:
						gbSHP.Enabled = true;
						gbRateSHP.Enabled = false;
						btnPP_Info.Enabled = false;
						gbRateSHP.Enabled = ckbSubtract.Checked;
						ckbAddInternals.Enabled = ckbSubtract.Checked;
						break;

					case Brands.Name.CNH:
						gbGeneric.Enabled = true;
						gbCNH.Enabled = true;
						break;

					case Brands.Name.FJDYNAMICS:
						gbSHP.Enabled = true;
						gbRateSHP.Enabled = false;
						btnPP_Info.Enabled = false;
						gbRateSHP.Enabled = ckbSubtract.Checked;
						ckbAddInternals.Enabled = ckbSubtract.Checked;
						// This brand always splits groups into files, and cannot use subtraction
						// or a rate.
						ckbSplitGroups.Checked = true;
						ckbSubtract.Enabled = false;
						ckbRate.Checked = false;
						break;

					case Brands.Name.HEXAGON:
						gbSHP.Enabled = true;
						gbRateSHP.Enabled = false;
						btnPP_Info.Enabled = false;
						gbRateSHP.Enabled = ckbSubtract.Checked;
						ckbAddInternals.Enabled = ckbSubtract.Checked;
						break;

					case Brands.Name.RALLARIA:
						gbGeneric.Enabled = true;
						gbJD.Enabled = true;
						// At least one display format must be ticked; when none is, the first one
						// is ticked again.
						if (!ckbJD_1800.Checked & !ckbJD_2600.Checked & !ckbJD_CC.Checked & !ckbJD_Gen4_GS3.Checked)
						{
							ckbJD_Gen4_GS3.Checked = true;
						}
						break;

					// This brand and the next one need no local folder, so the folder button is
					// disabled.
					case Brands.Name.JD_OPSCENTER:
						btnFolder.Enabled = false;
						gbGeneric.Enabled = true;
						break;

					case Brands.Name.LAUNCH_PAD:
						btnFolder.Enabled = false;
						break;

					case Brands.Name.PLA:
						gbSHP.Enabled = true;
						gbRateSHP.Enabled = false;
						btnPP_Info.Enabled = false;
						gbRateSHP.Enabled = ckbSubtract.Checked;
						ckbAddInternals.Enabled = ckbSubtract.Checked;
						break;

					case Brands.Name.PRECISION_PLANTING:
						// The rate group is enabled here without subtraction, and the info button
						// turns gold to draw attention.
						gbRateSHP.Enabled = true;
						btnPP_Info.Enabled = true;
						btnPP_Info.BackColor = Color.Gold;
						break;

					case Brands.Name.SHP:
						cbCoords.Enabled = true;
						gbSHP.Enabled = true;
						gbRateSHP.Enabled = false;
						btnPP_Info.Enabled = false;
						gbRateSHP.Enabled = ckbSubtract.Checked;
						ckbAddInternals.Enabled = ckbSubtract.Checked;
						break;

					case Brands.Name.PRIVEREX:
						gbSHP.Enabled = true;
						ckbSplitFolder.Enabled = false;
						gbRateSHP.Enabled = false;
						btnPP_Info.Enabled = false;
						gbRateSHP.Enabled = ckbSubtract.Checked;
						ckbAddInternals.Enabled = ckbSubtract.Checked;
						break;

					case Brands.Name.SELVATRO:
						gbSHP.Enabled = true;
						gbRateSHP.Enabled = false;
						btnPP_Info.Enabled = false;
						gbRateSHP.Enabled = ckbSubtract.Checked;
						ckbAddInternals.Enabled = ckbSubtract.Checked;
						break;

					case Brands.Name.SELVATRO_TAP:
						gbSHP.Enabled = false;
						// Opens only on a user pick, and _showTapDialog is cleared first so a
						// nested LiberaControles call cannot open it twice.
						if (_showTapDialog)
						{
							_showTapDialog = false;
							Teltano.Selvatro.TAP.IMPORT_EXPORT tapForm = new Teltano.Selvatro.TAP.IMPORT_EXPORT();
							(tapForm as Form).ShowDialog();
						}
						break;

					case Brands.Name.BRIMETO:
						gbGeneric.Enabled = true;
						gbBrimeto.Enabled = true;
						break;

					case Brands.Name.BRIMETO_AG:
						gbGeneric.Enabled = false;
						cbxOrgs.Enabled = true;
						btnFolder.Enabled = false;
						// Connecting also expands the options panel, where the organization combo
						// lives.
						ConnectBrimetoAg();
						break;

					case Brands.Name.VALTRA:
						break;

					default:
						break;
				}
				// Once a folder is chosen, the status tells the user to press OK. While the panel
				// is collapsed it also points to the expand button.
				if (!string.IsNullOrEmpty(txtFolder.Text))
				{
					if (splitContainer1.Panel2Collapsed)
						lbStatus.Text = I18n.TXT("@Clique") + " " + I18n.TXT("@Em") + " '" + btnOK.Text + "' " + I18n.TXT("@GEI_EXP_ToExport") + " " + I18n.TXT("Ou") + " "
							  + I18n.TXT("Em") + " '" + btnExpand.Text + "' " + I18n.TXT("@GEI_EXP_ToAdvanced");
					else
						lbStatus.Text = I18n.TXT("@Clique") + " " + I18n.TXT("@Em") + " '" + btnOK.Text + "' " + I18n.TXT("@GEI_EXP_ToExport");
				}
			}
			else
			{
				// No brand selected: the folder cannot be picked yet.
				btnFolder.Enabled = false;
				lbStatus.Text = I18n.TXT("@GEI_lbStatus_SelFabricante");
			}
		}

		/// <summary>
		/// Each line of the coordinate-system file becomes one combo item. If the file is missing,
		/// the combo stays empty.
		/// </summary>
		private void PopulateCS()
		{
			if (File.Exists(Utils._csFile))
			{
				string[] linhasCS = File.ReadAllLines(Utils._csFile);
				this.cbCoords.Items.AddRange(linhasCS);
				cbCoords.SelectedIndex = FindLLIndex(linhasCS.ToList());
			}
		}

		private int FindLLIndex(List<string> csList)
		{
			// Returns the first line whose code field is 4326. FindIndex gives -1 when none
			// matches, and that leaves the combo unselected.
			return csList.FindIndex(x => x.StartsWith("4326;"));
		}

		/// <summary>
		/// Handles a brand pick by a user. Programmatic selection (Unknown action) is ignored, the
		/// enum is parsed from the node key, and the organization choice is reset before the
		/// controls are re-enabled.
		/// </summary>
		private void treeBrands_AfterSelect(object sender, TreeViewEventArgs e)
		{
			if (e.Action == TreeViewAction.Unknown) { return; }
			treeBrands.SelectedImageIndex = e.Node.ImageIndex;
			var checkValue = Enum.Parse(typeof(Brands.Name), e.Node.Name);
			_selectedBrand = (Brands.Name)checkValue;
			_currentOrgSelected = -2;
			_showTapDialog = true;
			LiberaControles();
			_showTapDialog = false;

		}

		/// <summary>
		/// LiberaControles runs after the toggle so the status text matches the new panel state.
		/// </summary>
		private void btnExpand_Click(object sender, EventArgs e)
		{
			ExpandCollapsePanel();
			LiberaControles();
		}

		/// <summary>
		/// Toggles the panel. When expanding, the form is widened before the panel opens; when
		/// collapsing, the panel closes before the form narrows.
		/// </summary>
		private void ExpandCollapsePanel()
		{
			if (splitContainer1.Panel2Collapsed)
			{
				ResizeForm(true);
				splitContainer1.Panel2Collapsed = false;
				btnExpand.Text = "<<";
			}
			else
			{
				splitContainer1.Panel2Collapsed = true;
				ResizeForm(false);
				btnExpand.Text = ">>";
			}
		}

		/// <summary>
		/// Idempotent form of the toggle. It does nothing when the panel is already in the
		/// requested state, so ResizeForm is never applied twice in one direction.
		/// </summary>
		private void ExpandCollapsePanel(bool Expand)
		{
			if (Expand)
			{
				if (splitContainer1.Panel2Collapsed)
				{
					ResizeForm(true);
					splitContainer1.Panel2Collapsed = false;
					btnExpand.Text = "<<";
				}
			}
			else
			{
				if (!splitContainer1.Panel2Collapsed)
				{
					splitContainer1.Panel2Collapsed = true;
					ResizeForm(false);
					btnExpand.Text = ">>";
				}
			}
		}

		/// <summary>
		/// One root node per field, with the tag [client, farm, field] that Nodes2FieldExport reads
		/// back. Child nodes hold typed lists in their tags, and their text starts with the
		/// localized label and ends with the item count. The label prefix is how nodes are
		/// recognized later.
		/// </summary>
		private void PopulateTree()
		{
			tree.BeginUpdate();
			// Fields with repeated names are merged first, and LFields is replaced by the merged
			// list for the rest of the dialog.
			List<Field> mergedList = LFields.MergeRepeatedFields();
			this.LFields = mergedList;
			foreach (Field field in LFields)
			{
				string txtNodo = field.ClientName + "  |  " + field.FarmName + "  |  " + field.FieldName;
				TreeNode nodo = tree.Nodes.Add(txtNodo);
				nodo.ForeColor = Color.Red;
				nodo.BackColor = Color.Yellow;
				var tag = new List<string> { field.ClientName, field.FarmName, field.FieldName };
				nodo.Tag = tag;
				// Boundaries are grouped by Type. Regular goes under the boundaries label and
				// every other type under obstacles.
				var GroupBoundaryTypes = field.Boundaries.GroupBy(x => x.Type).ToList();
				foreach (var item in GroupBoundaryTypes)
				{
					if (item.Key == Boundary.BoundaryType.Regular)
					{
						nodo.Nodes.Add(I18n.TXT("@BOUNDARIES") + "   (" + item.Count().ToString() + ")").Tag = item.ToList();
					}
					else
					{
						nodo.Nodes.Add(I18n.TXT("@OBSTACLES") + "   (" + item.Count().ToString() + ")").Tag = item.ToList();
					}
				}
				// Headland groups use the same split, comparing against the Regular boundary type:
				// Regular means external, anything else internal.
				var GroupHeadlandTypes = field.Headlands.GroupBy(x => x.Type).ToList();
				foreach (var item in GroupHeadlandTypes)
				{
					if (item.Key == Boundary.BoundaryType.Regular)
					{
						nodo.Nodes.Add(I18n.TXT("@EXTHEADLANDS") + "   (" + item.Count().ToString() + ")").Tag = item.ToList();
					}
					else
					{
						nodo.Nodes.Add(I18n.TXT("@INTHEADLANDS") + "   (" + item.Count().ToString() + ")").Tag = item.ToList();
					}
				}
				if (field.Adaptives.Count > 0)
				{
					TreeNode adaptives = null;
					adaptives = nodo.Nodes.Add(I18n.TXT("@ADAPTIVES") + "   (" + field.Adaptives.Count.ToString() + ")");
					// Adaptive curves are grouped by Group in key order. The parent node gets no
					// list of its own.
					var GroupAdaptiveTypes = field.Adaptives.GroupBy(x => x.Group).OrderBy(x => x.Key).ToList().Select((x) => x.ToList()).ToList();
					foreach (var item in GroupAdaptiveTypes)
					{
						// One node per distinct name in a group, each tagged with the whole group
						// and its full count. A name matching the default curve label is skipped
						// when the group has other names. Example: names A, A and the default
						// label give one node "A (3)". Names A and B give two nodes, both "(2)"
						// and both tagged with the same list.
						var firstItems = item.GroupBy(x => x.Name).ToList().Select(x => x.First()).ToList();
						foreach (var itemIn in firstItems)
						{
							if (firstItems.Count > 1 & itemIn.Name.ToUpperInvariant() == I18n.TXT("@JD_EXP_CURVA").ToUpperInvariant())
							{

							}
							else
							{
								string txtNODE = "";
								if (!string.IsNullOrEmpty(itemIn.Name))
								{
									txtNODE = itemIn.Name;
								}
								else
								{
									txtNODE = I18n.TXT("@JD_EXP_CURVA");
								}
								adaptives.Nodes.Add(txtNODE + "   (" + item.Count().ToString() + ")").Tag = item.ToList();
								// A null tag marks the parent as a container only;
								// Nodes2FieldExport skips level-1 nodes whose tag is null.
								adaptives.Tag = null;
							}
						}
					}
				}
				if (field.ABCurves.Count > 0)
				{
					nodo.Nodes.Add(I18n.TXT("@ABCURVES") + "   (" + field.ABCurves.Count.ToString() + ")").Tag = field.ABCurves;
				}
				if (field.ABLines.Count > 0)
				{
					nodo.Nodes.Add(I18n.TXT("@ABLINES") + "   (" + field.ABLines.Count.ToString() + ")").Tag = field.ABLines;
				}
				if (field.Flags.Count > 0)
				{
					nodo.Nodes.Add(I18n.TXT("@FLAGS") + "   (" + field.Flags.Count.ToString() + ")").Tag = field.Flags;
				}
			}
			// Checking ckbSelectAll raises its CheckedChanged, which checks every node, so all
			// data starts selected.
			ExpandCollapseAll(tree, true);
			tree.EndUpdate();
			tree.TabStop = false;
			ckbSelectAll.Checked = true;
		}

		/// <summary>
		/// Pushes a node's check state down to its children and colours checked leaves blue and
		/// unchecked ones black. Setting Checked on a child raises this handler again for that
		/// child. Parents are never updated from their children.
		/// </summary>
		private void tree_AfterCheck(object sender, TreeViewEventArgs e)
		{
			int level = e.Node.Level;
			switch (level)
			{
				case 0:
					foreach (TreeNode itemLvl_1 in e.Node.Nodes)
					{
						if (itemLvl_1.Nodes.Count > 0)
						{
							itemLvl_1.Checked = e.Node.Checked;
							foreach (TreeNode itemLvl_2 in itemLvl_1.Nodes)
							{
								itemLvl_2.Checked = e.Node.Checked;
								if (e.Node.Checked)
								{
									itemLvl_2.ForeColor = System.Drawing.Color.Blue;
								}
								else
								{
									itemLvl_2.ForeColor = System.Drawing.Color.Black;
								}
							}
						}
						else
						{
							itemLvl_1.Checked = e.Node.Checked;
							if (e.Node.Checked)
							{
								itemLvl_1.ForeColor = System.Drawing.Color.Blue;
							}
							else
							{
								itemLvl_1.ForeColor = System.Drawing.Color.Black;
							}
						}
					}
					break;

				case 1:
					if (e.Node.Nodes.Count > 0)
					{
						foreach (TreeNode itemLvl_2 in e.Node.Nodes)
						{
							itemLvl_2.Checked = e.Node.Checked;
							if (e.Node.Checked)
							{
								itemLvl_2.ForeColor = System.Drawing.Color.Blue;
							}
							else
							{
								itemLvl_2.ForeColor = System.Drawing.Color.Black;
							}
						}

					}
					else
					{
						if (e.Node.Checked)
						{
							e.Node.ForeColor = System.Drawing.Color.Blue;
						}
						else
						{
							e.Node.ForeColor = System.Drawing.Color.Black;
						}
					}
					break;
				case 2:
					if (e.Node.Checked)
					{
						e.Node.ForeColor = System.Drawing.Color.Blue;
					}
					else
					{
						e.Node.ForeColor = System.Drawing.Color.Black;
					}
					break;
				default:
					break;
			}
		}

		/// <summary>
		/// Expands or collapses every node, then scrolls back to the first root.
		/// </summary>
		private void ExpandCollapseAll(TreeView treeView, bool check)
		{
			if (check)
				treeView.ExpandAll();
			else
				treeView.CollapseAll();
			if (treeView.Nodes.Count > 0)
				treeView.Nodes[0].EnsureVisible();
		}

		/// <summary>
		/// Each assignment raises tree_AfterCheck, so the cascade and colouring happen as well.
		/// </summary>
		private void CheckAllNodes(TreeNodeCollection nodes)
		{
			foreach (TreeNode node in nodes)
			{
				node.Checked = true;
				CheckChildren(node, true);
			}
		}

		private void UncheckAllNodes(TreeNodeCollection nodes)
		{
			foreach (TreeNode node in nodes)
			{
				node.Checked = false;
				CheckChildren(node, false);
			}
		}

		/// <summary>
		/// Depth-first, setting a node's children before the node itself.
		/// </summary>
		private void CheckChildren(TreeNode rootNode, bool isChecked)
		{
			foreach (TreeNode node in rootNode.Nodes)
			{
				CheckChildren(node, isChecked);
				node.Checked = isChecked;
			}
		}

		/// <summary>
		/// Pre-order walk: a checked parent is listed before its checked descendants.
		/// Nodes2FieldExport depends on that order. It is also used on the flat brand tree in
		/// multi-export.
		/// </summary>
		private void FindCheckedNodes(List<TreeNode> checked_nodes, TreeNodeCollection nodes)
		{
			foreach (TreeNode node in nodes)
			{
				if (node.Checked)
				{
					checked_nodes.Add(node);
				}

				FindCheckedNodes(checked_nodes, node.Nodes);
			}
		}

		private void btnAuthOrgs_Click(object sender, EventArgs e)
		{
			switch (_selectedBrand)
			{
				case Brands.Name.BRIMETO_AG:
					GarraTix.Models.BRIMETO_AG.AuthorizeOrgs();
					break;
				default:
					break;
			}
		}

		/// <summary>
		/// Also fires when PopulateBrimetoAgOrgs sets index 0, so the model's orgId starts at the
		/// first organization.
		/// </summary>
		private void cbxOrgs_SelectedIndexChanged(object sender, EventArgs e)
		{
			switch (_selectedBrand)
			{
				case Brands.Name.BRIMETO_AG:
					_currentOrgSelected = this.cbxOrgs.SelectedIndex;
					// The combo index is used directly as the index into _LOrgs. This works only
					// because PopulateBrimetoAgOrgs fills the combo in list order.
					_brimetoAg.orgId = _brimetoAg._LOrgs[_currentOrgSelected].Id;
					break;
				default:
					break;
			}
		}

		/// <summary>
		/// The button's DialogResult (Cancel) closes the modal form; here only the return code is
		/// set.
		/// </summary>
		private void btnCancel_Click(object sender, EventArgs e)
		{
			this._importRet = new IMPORT_RET { RETURN = 0 };
		}

		/// <summary>
		/// Escape with no modifier keys cancels like the button. This matters because the designer
		/// hides the control box.
		/// </summary>
		protected override bool ProcessDialogKey(Keys keyData)
		{
			if ((ModifierKeys == 0) && (keyData == Keys.Escape))
			{
				this._importRet = new IMPORT_RET { RETURN = 0 };
				DialogResult = DialogResult.Cancel;
				Close();
			}
			return base.ProcessDialogKey(keyData);
		}

		/// <summary>
		/// Builds the field list once from the checked nodes, then exports it for the selected
		/// brand, or for every checked brand in multi mode. Each successful brand is unchecked, so
		/// pressing OK again retries only the failures. If any brand succeeded, a per-brand summary
		/// is shown; otherwise the status shows the failure with the last error.
		/// </summary>
		private void btnOK_Click(object sender, EventArgs e)
		{
			List<bool> LebResult = new List<bool>();
			List<string> LBrandName = new List<string>();
			_error = new Exception();

			List<TreeNode> checked_nodes = new List<TreeNode>();
			FindCheckedNodes(checked_nodes, tree.Nodes);
			List<Field> newLFields = Nodes2FieldExport(checked_nodes);

			List<TreeNode> brand_nodes = new List<TreeNode>();
			if (!ckbMulti.Checked)
			{
				brand_nodes.Add(treeBrands.SelectedNode);
			}
			else
			{
				FindCheckedNodes(brand_nodes, treeBrands.Nodes);
			}

			lbStatus.Text = I18n.TXT("@Exporting") + "...";
			statusStrip.Refresh();
			for (int i = 0; i < brand_nodes.Count; i++)
			{
				// The brand state is overwritten for each pass, so DoExport and its helpers read
				// the brand being exported now, not the one highlighted in the tree.
				var checkValue = Enum.Parse(typeof(Brands.Name), brand_nodes[i].Name);
				_selectedBrand = (Brands.Name)checkValue;
				_currentOrgSelected = -2;
				LBrandName.Add(_selectedBrand.ToString());
				bool r = DoExport(newLFields);
				LebResult.Add(r);
				if (r)
				{
					// Looks the node up by key, which equals the enum name given in
					// PopolateBrands.
					treeBrands.Nodes[_selectedBrand.ToString()].Checked = false;
				}
			}
			bool HaveReturn = false;
			int CountReturn = 0;
			string qDetalhes_old = string.Empty;
			for (int i = 0; i < LebResult.Count; i++)
			{
				if (LebResult[i])
				{
					HaveReturn = true;
					CountReturn++;
					qDetalhes_old = qDetalhes_old + LBrandName[i] + ": " + I18n.TXT("@JD_EXP_EXPORTACAO_OK") + '\n';
				}
				else
				{
					qDetalhes_old = qDetalhes_old + LBrandName[i] + ": " + I18n.TXT("@JD_EXP_Erro_EXPORT") + '\n';
				}
			}
			if (HaveReturn)
			{
				string qStatus = I18n.TXT("@JD_EXP_EXPORTACAO_OK");
				lbStatus.Text = qStatus;
				MessageBox.Show(qDetalhes_old, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);

			}
			else
			{
				string qStatus = I18n.TXT("@JD_EXP_Erro_EXPORT");
				lbStatus.Text = qStatus;
				// Very long error messages are cut to about 10000 characters before showing.
				if (_error?.Message?.Length < 10000)
					MessageBox.Show(qStatus + "\n\n" + _error?.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
				else
					MessageBox.Show(qStatus + "\n\n" + _error?.Message.Substring(1, 10000), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			newLFields.Clear();
			newLFields = null;
			GC.Collect();
			// In generic mode the dialog closes after one export, whatever the result.
			if (LFS_GEN != null)
			{
				Close();
			}
		}

		/// <summary>
		/// Runs the writer chosen by _selectedBrand into _mappedFolder. It returns false at once
		/// when there are no fields and no featuresets, and false for brands without a case. Many
		/// cases write one format and then ISOXML into the same folder; the value returned is the
		/// last step's result.
		/// </summary>
		private bool DoExport(List<Field> newLFields)
		{
			bool exportOK = false;
			if (newLFields.Count == 0 & LFS_GEN == null)
			{
				return exportOK;
			}
			this.Cursor = Cursors.WaitCursor;
			switch (_selectedBrand)
			{
				case Brands.Name.WELVEDEX:
					// A rate is sent only when ckbRate is checked and enabled. Enabled reads false
					// while its parent group is disabled, so the rate needs the group turned on by
					// subtraction or by that one brand.
					double? Rate = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							Rate = Convert.ToDouble(nudRate.Value);
						}
					}
					GarraTix.Models.SHP_EXPORT welvedex_shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, ckbSplitFolder.Checked,
													   ckbSplitGroups.Checked, true, ckbSubtract.Checked, ckbAddInternals.Checked, Rate);

					foreach (Field field in newLFields)
					{
						exportOK = welvedex_shp.ExportSHP(field);
					}

					welvedex_shp = null;
					// TASKDATA is cleared first when the user declined to merge, and the ISOXML
					// plugin is loaded before the exporter reads _pathAdaptPlugins.
					MergeOrCleanISOFolder(_mappedFolder);
					LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.ISOXML);
					Teltano.ISOXML.ISOXML_EXPORT iso_welvedex = new Teltano.ISOXML.ISOXML_EXPORT(secret, GarraTix.Models.ADAPT._pathAdaptPlugins, _mappedFolder, "/AGROCAD");
					exportOK = iso_welvedex.ExportISOXML(newLFields, false);
					if (!exportOK)
					{
						_error = iso_welvedex._exception;
					}
					iso_welvedex = null;

					break;

				case Brands.Name.AGRES:
					double? RateAGRES = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							RateAGRES = Convert.ToDouble(nudRate.Value);
						}
					}
					GarraTix.Models.SHP_EXPORT ags_shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, ckbSplitFolder.Checked,
													   ckbSplitGroups.Checked, true, ckbSubtract.Checked, ckbAddInternals.Checked, RateAGRES);

					foreach (Field field in newLFields)
					{
						exportOK = ags_shp.ExportSHP(field);
					}

					ags_shp = null;
					break;

				case Brands.Name.CNH:
					// Without the per-farm option, the whole list goes to one target. With it, the
					// loop below writes one subfolder per farm.
					if (!ckbSplitFolderByFarm.Checked)
					{
						exportOK = Teltano.CNH.CNH_EXPORT.ExportCN1(secret, _mappedFolder, ckbSegmenta.Checked, 15, newLFields, _productType);
						// A folder ending in cn1 is trimmed to its parent so ISOXML lands beside
						// it. This changes the shared _mappedFolder, so later brands in the same
						// OK click use the trimmed path.
						if (_mappedFolder.EndsWith("cn1", System.StringComparison.InvariantCultureIgnoreCase))
						{
							_mappedFolder = _mappedFolder.Substring(0, _mappedFolder.LastIndexOf("\\"));
						}
						MergeOrCleanISOFolder(_mappedFolder);
						LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.ISOXML);
						Teltano.ISOXML.ISOXML_EXPORT iso = new Teltano.ISOXML.ISOXML_EXPORT(secret, GarraTix.Models.ADAPT._pathAdaptPlugins, _mappedFolder, "/AGROCAD");
						exportOK = iso.ExportISOXML(newLFields, ckbSegmenta.Checked);
						if (!exportOK)
						{
							_error = iso._exception;
						}
						iso = null;
						break;
					}
					//Export by farm
					foreach (var groupByFarm in newLFields.GroupBy(x => x.FarmName).ToList())
					{
						List<Field> newLFieldsByFarm = groupByFarm.ToList();
						// Subfolder name is the farm name with characters invalid in file names
						// removed.
						string _mappedFolderByFarm = Path.Combine(_mappedFolder, Teltano.IO.IO.RemoveInvalidFilenameChars(groupByFarm.Key));
						exportOK = Teltano.CNH.CNH_EXPORT.ExportCN1(secret, _mappedFolderByFarm, ckbSegmenta.Checked, 15, newLFieldsByFarm);
						if (_mappedFolderByFarm.EndsWith("cn1", System.StringComparison.InvariantCultureIgnoreCase))
						{
							_mappedFolderByFarm = _mappedFolderByFarm.Substring(0, _mappedFolderByFarm.LastIndexOf("\\"));
						}
						MergeOrCleanISOFolder(_mappedFolderByFarm);
						LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.ISOXML);
						Teltano.ISOXML.ISOXML_EXPORT iso = new Teltano.ISOXML.ISOXML_EXPORT(secret, GarraTix.Models.ADAPT._pathAdaptPlugins, _mappedFolderByFarm, "/AGROCAD");
						exportOK = iso.ExportISOXML(newLFieldsByFarm, ckbSegmenta.Checked);
						if (!exportOK)
						{
							_error = iso._exception;
						}
						iso = null;
					}
					break;

				case Brands.Name.DJI:
					double? RateDji = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							RateDji = Convert.ToDouble(nudRate.Value);
						}
					}
					GarraTix.Models.SHP_EXPORT dji_shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, ckbSplitFolder.Checked,
													   ckbSplitGroups.Checked, true, ckbSubtract.Checked, ckbAddInternals.Checked, RateDji);

					foreach (Field field in newLFields)
					{
						exportOK = dji_shp.ExportSHP(field);
					}
					dji_shp = null;
					break;

				// Three brand values share one writer and the same ISOXML step.
				case Brands.Name.VELBEVO:
				case Brands.Name.MASSEY:
				case Brands.Name.VALTRA:
					Teltano.WELVEDEX.VELBEVO_EXPORT velbevo = new Teltano.WELVEDEX.VELBEVO_EXPORT(secret, _mappedFolder);
					foreach (Field field in newLFields)
					{
						exportOK = velbevo.ExportVELBEVO(field);
						if (!exportOK)
						{
							_error = velbevo._exception;
						}
					}
					velbevo = null;
					MergeOrCleanISOFolder(_mappedFolder);
					LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.ISOXML);
					Teltano.ISOXML.ISOXML_EXPORT iso_velbevo = new Teltano.ISOXML.ISOXML_EXPORT(secret, GarraTix.Models.ADAPT._pathAdaptPlugins, _mappedFolder, "/AGROCAD");
					exportOK = iso_velbevo.ExportISOXML(newLFields, false);
					if (!exportOK)
					{
						_error = iso_velbevo._exception;
					}
					iso_velbevo = null;
					break;

				case Brands.Name.FJDYNAMICS:
					double? RateFJD = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							RateFJD = Convert.ToDouble(nudRate.Value);
						}
					}
					GarraTix.Models.SHP_EXPORT fjd_shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, ckbSplitFolder.Checked,
													   ckbSplitGroups.Checked, true, ckbSubtract.Checked, ckbAddInternals.Checked, RateFJD);

					foreach (Field field in newLFields)
					{
						exportOK = fjd_shp.ExportSHP(field);
					}

					fjd_shp = null;
					MergeOrCleanISOFolder(_mappedFolder);
					LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.ISOXML);
					Teltano.ISOXML.ISOXML_EXPORT iso_fjd = new Teltano.ISOXML.ISOXML_EXPORT(secret, GarraTix.Models.ADAPT._pathAdaptPlugins, _mappedFolder, "/AGROCAD");
					exportOK = iso_fjd.ExportISOXML(newLFields, false);
					if (!exportOK)
					{
						_error = iso_fjd._exception;
					}
					iso_fjd = null;
					break;

				case Brands.Name.HEXAGON:
					double? RateHEX = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							RateHEX = Convert.ToDouble(nudRate.Value);
						}
					}
					GarraTix.Models.SHP_EXPORT hexag_shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, ckbSplitFolder.Checked,
													   ckbSplitGroups.Checked, true, ckbSubtract.Checked, ckbAddInternals.Checked, RateHEX);

					foreach (Field field in newLFields)
					{
						exportOK = hexag_shp.ExportSHP(field);
					}

					hexag_shp = null;
					break;

				case Brands.Name.ISOXML:
					MergeOrCleanISOFolder(_mappedFolder);
					LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.ISOXML);
					Teltano.ISOXML.ISOXML_EXPORT isoXml = new Teltano.ISOXML.ISOXML_EXPORT(this.secret, GarraTix.Models.ADAPT._pathAdaptPlugins, _mappedFolder, "/AGROCAD");
					exportOK = isoXml.ExportISOXML(newLFields, false);
					if (!exportOK)
					{
						_error = isoXml._exception;
					}
					isoXml = null;
					break;

				case Brands.Name.WELBEBEX:
					Teltano.WELBEBEX.WELBEBEX_EXPORT welbebex = new Teltano.WELBEBEX.WELBEBEX_EXPORT(this.secret, _mappedFolder);
					foreach (Field field in newLFields)
					{
						exportOK = welbebex.ExportWELBEBEX(field);
						if (!exportOK)
						{
							_error = welbebex._exception;
						}
					}
					welbebex = null;
					break;

				case Brands.Name.RALLARIA:
					exportOK = ExportJD(newLFields, _mappedFolder);
					break;

				case Brands.Name.PLA:
					double? RatePLA = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							RatePLA = Convert.ToDouble(nudRate.Value);
						}
					}
					GarraTix.Models.SHP_EXPORT pla_shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, ckbSplitFolder.Checked,
													   ckbSplitGroups.Checked, true, ckbSubtract.Checked, ckbAddInternals.Checked, RatePLA);

					foreach (Field field in newLFields)
					{
						exportOK = pla_shp.ExportSHP(field);
					}

					pla_shp = null;
					break;

				case Brands.Name.PRECISION_PLANTING:
					double? Rate_PP = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							Rate_PP = Convert.ToDouble(nudRate.Value);
						}
					}

					LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.Precision_Planting);
					Teltano.PrecisionPlanting.PP_EXPORT pp = new Teltano.PrecisionPlanting.PP_EXPORT(this.secret, _mappedFolder, Rate_PP);
					foreach (Field field in newLFields)
					{
						exportOK = pp.ExportPP(field);
					}
					pp.cfgFile();
					if (!exportOK)
					{
						_error = pp._exception;
					}
					pp = null;
					break;

				case Brands.Name.RAVEN:
					double? RateRaven = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							RateRaven = Convert.ToDouble(nudRate.Value);
						}
					}
					// This brand always gets one folder and no group split, whatever the check
					// boxes say.
					GarraTix.Models.SHP_EXPORT raven_shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, false,
													   false, true, ckbSubtract.Checked, ckbAddInternals.Checked, RateRaven);

					foreach (Field field in newLFields)
					{
						exportOK = raven_shp.ExportSHP(field);
					}
					break;

				case Brands.Name.SHP:
					double? RateShp = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							RateShp = Convert.ToDouble(nudRate.Value);
						}
					}

					// Fields are written one by one. In generic mode the featureset list is
					// written in a single call, and only when it is not empty.
					if (LFS_GEN == null)
					{
						GarraTix.Models.SHP_EXPORT shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, ckbSplitFolder.Checked,
													   ckbSplitGroups.Checked, true, ckbSubtract.Checked, ckbAddInternals.Checked, RateShp);

						foreach (Field field in newLFields)
						{
							exportOK = shp.ExportSHP(field);
						}

						shp = null;
					}
					else if (LFS_GEN?.Count > 0)
					{
						GarraTix.Models.SHP_EXPORT shpgen = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, false,
													   false, true, ckbSubtract.Checked, ckbAddInternals.Checked, RateShp);

						exportOK = shpgen.ExportSHP(LFS_GEN);

					}
					break;

				case Brands.Name.PRIVEREX:
					double? RatePRIVEREX = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							RatePRIVEREX = Convert.ToDouble(nudRate.Value);
						}
					}
					Teltano.PRIVEREX.PRIVEREX_EXPORT priverex = new Teltano.PRIVEREX.PRIVEREX_EXPORT(this.secret, _mappedFolder);
					foreach (Field field in newLFields)
					{
						if (!ckbSubtract.Checked)
						{
							exportOK = priverex.ExportPRIVEREX(field, ckbSplitGroups.Checked);
						}
						else
						{
							// With subtraction, the native writer gets the field without its
							// boundaries, which are put back right after. A copy holding only the
							// boundaries and names goes to the shapefile writer. Example: 2
							// boundaries and 1 headland give the headland to the native file and
							// both boundaries to the shapefile.
							List<Boundary> LBoundaryPriverex = new List<Boundary>();
							foreach (var boundary in field.Boundaries)
							{
								LBoundaryPriverex.Add(boundary);
							}
							Field newPriverexField = new Field { Boundaries = LBoundaryPriverex, ClientName = field.ClientName, FarmName = field.FarmName, FieldName = field.FieldName };
							field.Boundaries.Clear();
							exportOK = priverex.ExportPRIVEREX(field, ckbSplitGroups.Checked);
							field.Boundaries.AddRange(LBoundaryPriverex);

							GarraTix.Models.SHP_EXPORT priverex_shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, ckbSplitFolder.Checked,
													   ckbSplitGroups.Checked, true, ckbSubtract.Checked, ckbAddInternals.Checked, RatePRIVEREX);
							exportOK = priverex_shp.ExportSHP(newPriverexField);
						}

					}
					priverex = null;
					break;

				case Brands.Name.SELVATRO:
					double? RateTOP = null;
					if (ckbRate.Enabled)
					{
						if (ckbRate.Checked)
						{
							RateTOP = Convert.ToDouble(nudRate.Value);
						}
					}
					GarraTix.Models.SHP_EXPORT top_shp = new GarraTix.Models.SHP_EXPORT(_mappedFolder, EPSG_WGS84, EPSG_DEST, _selectedBrand, ckbSplitFolder.Checked,
													   ckbSplitGroups.Checked, true, ckbSubtract.Checked, ckbAddInternals.Checked, RateTOP);

					foreach (Field field in newLFields)
					{
						exportOK = top_shp.ExportSHP(field);
					}
					top_shp = null;
					// A successful write stores the folder in a static field of the extra dialog
					// and in the current user's registry, so that dialog can start there.
					if (exportOK)
					{
						Teltano.Selvatro.TAP.IMPORT_EXPORT._lastFolder = _mappedFolder;
						SaveLastUsedFolder(_mappedFolder);
					}

					MergeOrCleanISOFolder(_mappedFolder);
					LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.ISOXML);
					Teltano.ISOXML.ISOXML_EXPORT top_iso = new Teltano.ISOXML.ISOXML_EXPORT(this.secret, GarraTix.Models.ADAPT._pathAdaptPlugins, _mappedFolder, "/AGROCAD");
					exportOK = top_iso.ExportISOXML(newLFields, false);
					if (!exportOK)
					{
						_error = top_iso._exception;
					}
					top_iso = null;
					break;

				case Brands.Name.BRIMETO:
					Teltano.BRIMETO.BRIMETO_EXPORT brimeto = new Teltano.BRIMETO.BRIMETO_EXPORT(this.secret, _mappedFolder);
					exportOK = brimeto.Export_Brimeto(newLFields, Teltano.BRIMETO.BRIMETO_EXPORT.BrimetoFormat
						.Teltano, ckbSegmenta.Checked, ckbAddFarmName.Checked, ckbNewFieldPerAdaptiveGroup.Checked, ckbJobNames.Checked);
					if (!exportOK)
					{
						_error = brimeto._exception;
					}
					brimeto = null;
					break;

				case Brands.Name.BRIMETO_AG:
					try
					{
						// Client, farm and field lists are refreshed first. Boundaries and
						// guidance lines come next, read once per refresh, and then the upload
						// runs. The drive letter is released whatever happens.
						GetBrimetoAgCFT();
						GetBrimetoAgContents(newLFields);
						lbStatus.Text = I18n.TXT("@Uploading") + ", " + I18n.TXT("@PleaseWait") + "...";
						exportOK = _brimetoAg.EXPORT(newLFields, false);
						if (!exportOK)
						{
							_error = _brimetoAg.exception;
						}

					}
					catch (Exception ex)
					{
						_error = ex;
					}
					finally
					{
						try
						{
							Teltano.IO.Subst.UnmapDrive(letra);
						}
						catch
						{
						}
					}
					break;

				default:
					break;
			}
			this.Cursor = Cursors.Default;
			return exportOK;
		}

		/// <summary>
		/// Turns the pre-ordered checked nodes into new Field objects, one per root reached. A root
		/// starts a field named from its tag. A checked child whose root was not checked still
		/// yields a field, named from its parent. A Field is added only when its ClientName is
		/// neither empty nor "NoName". Example: [RootA, A.Boundaries, B.Flags] gives field A with
		/// boundaries, then field B with flags only.
		/// </summary>
		private List<Field> Nodes2FieldExport(List<TreeNode> LNodes)
		{
			List<Field> LField = new List<Field>();
			Field newField = new Field();
			TreeNode currentRoot = null;
			foreach (TreeNode node in LNodes)
			{
				int level = node.Level;
				switch (level)
				{
					case 0:
						if (newField.ClientName != "" & newField.ClientName != "NoName")
						{
							LField.Add(newField);
						}
						List<string> tag_nodo = (List<string>)node.Tag;
						newField = new Field { ClientName = tag_nodo[0], FarmName = tag_nodo[1], FieldName = tag_nodo[2] };
						currentRoot = node;
						break;
					case 1:
						newField = NextFieldForRoot(node.Parent, ref currentRoot, newField, LField);
						if (node.Tag != null)
						{
							string txt = node.Text;
							// The list type is chosen by the label at the start of the node text,
							// so these labels must match PopulateTree.
							if (txt.StartsWith(I18n.TXT("@BOUNDARIES")) | txt.StartsWith(I18n.TXT("@OBSTACLES")))
							{
								newField.Boundaries.AddRange((List<Boundary>)node.Tag);
							}
							else if (txt.StartsWith(I18n.TXT("@EXTHEADLANDS")) | txt.StartsWith(I18n.TXT("@INTHEADLANDS")))
							{
								newField.Headlands.AddRange((List<Headland>)node.Tag);
							}
							else if (txt.StartsWith(I18n.TXT("@ABCURVES")))
							{
								newField.ABCurves.AddRange((List<ABCurve>)node.Tag);
							}
							else if (txt.StartsWith(I18n.TXT("@ABLINES")))
							{
								newField.ABLines.AddRange((List<ABLine>)node.Tag);
							}
							else if (txt.StartsWith(I18n.TXT("@FLAGS")))
							{
								newField.Flags.AddRange((List<Flag>)node.Tag);
							}
							if (newField.ClientName == "" | newField.ClientName == "NoName") //Verificação necessária porque se a seleção for feita de cima para baixo considera os filhos corretamente
							{
								List<string> tag_nodoPai = (List<string>)node.Parent.Tag;
								newField.ClientName = tag_nodoPai[0];
								newField.FarmName = tag_nodoPai[1];
								newField.FieldName = tag_nodoPai[2];
							}
						}
						break;
					case 2:
						newField = NextFieldForRoot(node.Parent.Parent, ref currentRoot, newField, LField);
						// Sibling name nodes of one group carry the same list, so Except keeps a
						// curve from being added twice.
						newField.Adaptives.AddRange(((List<AdaptiveCurve>)node.Tag).Except(newField.Adaptives).ToList());
						if (newField.ClientName == "" | newField.ClientName == "NoName") //Verificação necessária porque se a seleção for feita de cima para baixo considera os filhos corretamente
						{
							List<string> tag_nodoPai = (List<string>)node.Parent.Parent.Tag;
							newField.ClientName = tag_nodoPai[0];
							newField.FarmName = tag_nodoPai[1];
							newField.FieldName = tag_nodoPai[2];
						}
						break;
					default:
						break;
				}
			}
			if (newField.ClientName != "" & newField.ClientName != "NoName")
			{
				LField.Add(newField);
			}
			return LField;
		}

		/// <summary>
		/// Returns the current field while nodes stay under the same root. On a new root it stores
		/// the finished field, if it is named, and starts one from the root's tag.
		/// </summary>
		private Field NextFieldForRoot(TreeNode root, ref TreeNode currentRoot, Field newField, List<Field> LField)
		{
			if (root == currentRoot)
			{
				return newField;
			}
			currentRoot = root;
			if (newField.ClientName != "" & newField.ClientName != "NoName")
			{
				LField.Add(newField);
			}
			List<string> tag = (List<string>)root.Tag;
			return new Field { ClientName = tag[0], FarmName = tag[1], FieldName = tag[2] };
		}

		/// <summary>
		/// Collapsing first narrows the form back to its base width. The drive letter is then
		/// released and the field list cleared.
		/// </summary>
		private void EXPORT_FormClosing(object sender, FormClosingEventArgs e)
		{
			ExpandCollapsePanel(false);
			try
			{
				Teltano.IO.Subst.UnmapDrive(letra);
			}
			catch
			{
			}
			LFields.Clear();
			GC.Collect();
		}

		/// <summary>
		/// A cancelled picker (no value) restores the previous folder and status. A pick resets
		/// _mergeISO, lets TreatDisplayFolders strip a known device subfolder or ask about merging,
		/// stores the result as both _lastFolder and _selectedFolder, maps a drive if the path is
		/// long, and enables OK.
		/// </summary>
		private void btnFolder_Click(object sender, EventArgs e)
		{
			txtFolder.Text = "";
			string statusBkp = lbStatus.Text;
			btnFolder.Enabled = false;

			#region NOVO
			Teltano.IO.FolderPicker dlg = new Teltano.IO.FolderPicker();
			dlg.Title = lbStatus.Text;
			dlg.InputPath = GarraTix.Utils.CheckLastUsedFolder(_lastFolder);
			if (!dlg.ShowDialog(IntPtr.Zero, false).HasValue)
			{
				btnFolder.Enabled = true;
				this.txtFolder.Text = this._selectedFolder;
				lbStatus.Text = statusBkp;
				return;
			}
			btnFolder.Enabled = true;
			this._selectedFolder = dlg.ResultPath;
			_mergeISO = true;
			_lastFolder = this.txtFolder.Text = TreatDisplayFolders(_selectedFolder);

			this._selectedFolder = this.txtFolder.Text;

			MapDriveIfNeeded(_selectedFolder);
			btnOK.Enabled = true;
		}

		/// <summary>
		/// Paths longer than 100 characters are shortened by mapping their parent folder to a free
		/// drive letter. Example: a 140-character path ending in \Export becomes X:\Export, where X
		/// is the letter returned by GetAvailable. Shorter paths are used as they are.
		/// </summary>
		private void MapDriveIfNeeded(string folder)
		{
			if (folder.Length > 100)
			{
				//long path - map folder new drive
				try
				{
					Teltano.IO.Subst.UnmapDrive(letra);
				}
				catch
				{
				}
				string newFolder = _mappedFolder;
				string onlyFolder = "";
				DirectoryInfo di = new DirectoryInfo(folder);
				newFolder = di.Parent.FullName;
				onlyFolder = di.Name;
				letra = Teltano.IO.Subst.GetAvailable();
				Teltano.IO.Subst.MapDrive(letra, newFolder);
				_mappedFolder = letra + ":\\" + onlyFolder;
			}
			else
			{
				_mappedFolder = folder;
			}
		}

		/// <summary>
		/// Returns the folder the exporters should receive. A known device subfolder is replaced by
		/// its parent. For the two display-card subfolders, their profile subfolders also fill the
		/// profile combo. Example: D:\Card\GS3_2630 returns D:\Card. TASKDATA and cn1 folders ask
		/// whether to merge, and the answer is stored in _mergeISO.
		/// </summary>
		private string TreatDisplayFolders(string folder)
		{
			string retFolder = folder;
			if (folder.EndsWith("\\GS3_2630"))
			{
				cbxPerfil_Populate(folder);
				retFolder = folder.Substring(0, folder.LastIndexOf("\\GS3_2630"));
			}
			else if (folder.EndsWith("\\GS2_1800"))
			{
				cbxPerfil_Populate(folder);
				retFolder = folder.Substring(0, folder.LastIndexOf("\\GS2_1800"));
			}
			else if (folder.EndsWith("\\RCD"))
			{
				cbxPerfil_Populate("");
				retFolder = folder.Substring(0, folder.LastIndexOf("\\RCD"));
			}
			else if (folder.EndsWith("\\TASKDATA", System.StringComparison.InvariantCultureIgnoreCase))
			{
				DialogResult res = MessageBox.Show(I18n.TXT("@MergeFolder"), this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
				if (res == DialogResult.No)
				{
					_mergeISO = false;
				}
				else
				{
					_mergeISO = true;
				}
				retFolder = folder.Substring(0, folder.LastIndexOf("\\TASKDATA"));
			}
			else if (folder.EndsWith("cn1", System.StringComparison.InvariantCultureIgnoreCase))
			{
				// For cn1, No writes to the parent and clears the existing task data. Yes keeps
				// the cn1 folder and merges into it.
				DialogResult res = MessageBox.Show(I18n.TXT("@CNH_Gravacao_MergeFolder"), I18n.TXT("@CNH_APPNAME"), MessageBoxButtons.YesNo, MessageBoxIcon.Question);
				if (res == DialogResult.No)
				{
					DirectoryInfo di = new DirectoryInfo(folder);
					retFolder = di.Parent.FullName;
					_mergeISO = false;
				}
				else
				{
					_mergeISO = true;
				}
			}
			else if (folder.EndsWith("OMNI", System.StringComparison.InvariantCultureIgnoreCase))
			{
				retFolder = folder.Substring(0, folder.LastIndexOf("\\OMNI"));
			}
			else if (folder.EndsWith("SendTo2020", System.StringComparison.InvariantCultureIgnoreCase))
			{
				retFolder = folder.Substring(0, folder.LastIndexOf("\\SendTo2020"));
			}
			else if (folder.EndsWith("GFF", System.StringComparison.InvariantCultureIgnoreCase))
			{
				retFolder = folder.Substring(0, folder.LastIndexOf("\\GFF"));
			}
			else if (folder.EndsWith("AgData", System.StringComparison.InvariantCultureIgnoreCase))
			{
				retFolder = folder.Substring(0, folder.LastIndexOf("\\AgData"));
			}
			else if (folder.EndsWith("AgGPS", System.StringComparison.InvariantCultureIgnoreCase))
			{
				retFolder = folder.Substring(0, folder.LastIndexOf("\\AgGPS"));
			}
			return retFolder;
		}



		#endregion

		/// <summary>
		/// When the user declined merging, deletes the files directly inside TASKDATA. Subfolders
		/// are left alone. Runs before each ISOXML export.
		/// </summary>
		private void MergeOrCleanISOFolder(string mappedFolder)
		{
			if (!_mergeISO && Directory.Exists(Path.Combine(mappedFolder, "TASKDATA")))
			{
				var files = Directory.GetFiles(Path.Combine(mappedFolder, "TASKDATA"));
				foreach (var f in files)
				{
					File.Delete(f);
				}
			}
		}

		/// <summary>
		/// Blocks the UI thread on each async call. The API client is static and shared, and the
		/// organization list is fetched only once. On success the combo is filled and OK enabled.
		/// An empty list is raised as an error and shown in a message box.
		/// </summary>
		private void ConnectBrimetoAg()
		{
			try
			{
				Cursor.Current = Cursors.WaitCursor;
				lbStatus.Text = I18n.TXT("@TAP_CONECTANDO");
				ExpandCollapsePanel(true);
				if (_brimetoAg == null)
				{
					_brimetoAg = new GarraTix.Models.BRIMETO_AG(EPSG_PROJ);
				}
				_impInstance = _brimetoAg;
				if (GarraTix.Models.BRIMETO_AG._apiClient == null)
				{
					_brimetoAg.ConnectBrimetoAg().ConfigureAwait(false).GetAwaiter().GetResult();
				}
				if (GarraTix.Models.BRIMETO_AG._apiClient == null)
				{
					return;
				}
				if (_brimetoAg._LOrgs == null || _brimetoAg._LOrgs.Count == 0)
				{
					_brimetoAg.GetOrgs().ConfigureAwait(false).GetAwaiter().GetResult();
				}

				if (_brimetoAg._LOrgs.Count > 0)
				{
					lbStatus.Text = I18n.TXT("@OPC_CONECTADO");
					PopulateBrimetoAgOrgs(_brimetoAg._LOrgs);
					this.btnOK.Enabled = true;
				}
				else
				{
					lbStatus.Text = I18n.TXT("@OPC_ORGANIZACAO_ERRO");
					throw new Exception(I18n.TXT("@OPC_ORGANIZACAO_ERRO"));
				}
			}
			catch (Exception ex)
			{
				Cursor.Current = Cursors.Default;
				MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			Cursor.Current = Cursors.Default;
		}

		/// <summary>
		/// Items are added in list order. cbxOrgs_SelectedIndexChanged depends on this, since it
		/// uses the combo index into _LOrgs.
		/// </summary>
		private void PopulateBrimetoAgOrgs(List<Organization> LOrgs)
		{
			if (LOrgs?.Count == 0)
			{
				return;
			}
			cbxOrgs.Items.Clear();
			foreach (var item in LOrgs)
			{
				cbxOrgs.Items.Add(item.Name);
			}
			cbxOrgs.SelectedIndex = 0;
		}

		/// <summary>
		/// Reads clients, farms and fields of the selected organization in that order, updating the
		/// status between calls. Errors are shown but not rethrown, so DoExport still goes on to
		/// the upload.
		/// </summary>
		private void GetBrimetoAgCFT()
		{
			try
			{
				Cursor.Current = Cursors.WaitCursor;
				// With nothing selected the index is -1, the list indexer throws, and the outer
				// catch shows the message.
				int orgIndex = this.cbxOrgs.SelectedIndex;
				string orgId = _brimetoAg._LOrgs[orgIndex].Id;
				try
				{
					lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + this.cbxOrgs.SelectedItem + " - " + I18n.TXT("@Adapt_CLIENTE") + "...";
					_brimetoAg.GetResource<Clients>(orgId).ConfigureAwait(false).GetAwaiter().GetResult();
					lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + this.cbxOrgs.SelectedItem + " - " + I18n.TXT("@Adapt_FAZENDA") + "...";
					_brimetoAg.GetResource<Farms>(orgId).ConfigureAwait(false).GetAwaiter().GetResult();
					lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + this.cbxOrgs.SelectedItem + " - " + I18n.TXT("@Adapt_TALHAO") + "...";
					_brimetoAg.GetResource<Teltano.BRIMETO.AgAPI.Models.Fields>(orgId).ConfigureAwait(false).GetAwaiter().GetResult();
				}
				catch (Exception ex)
				{
					lbStatus.Text = ex.Message;
					MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				// Resetting the flag makes GetBrimetoAgContents read boundaries and guidance lines
				// again after the lists are refreshed.
				this._haveReadContents = false;
			}
			catch (Exception ex)
			{
				lbStatus.Text = ex.Message;
				MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			finally
			{
				lbStatus.Text = "";
				Cursor.Current = Cursors.Default;
			}
		}

		/// <summary>
		/// Reads boundaries and guidance lines for the selected organization at most once per
		/// refresh. The cache flag is set when any of the three lists came back non-null. An index
		/// of -1 here throws out to DoExport's catch.
		/// </summary>
		private void GetBrimetoAgContents(List<Field> newLFields)
		{
			if (this._haveReadContents)
			{
				return;
			}
			Cursor.Current = Cursors.WaitCursor;
			int orgIndex = this.cbxOrgs.SelectedIndex;
			string orgId = _brimetoAg._LOrgs[orgIndex].Id;
			try
			{
				lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + this.cbxOrgs.SelectedItem?.ToString() + " - " + "Boundaries" + "...";
				_brimetoAg.GetResource<Boundaries>(orgId).ConfigureAwait(false).GetAwaiter().GetResult();
				lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + this.cbxOrgs.SelectedItem?.ToString() + " - " + "GuidanceLines" + "...";
				_brimetoAg.GetResource<GuidanceLines>(orgId).ConfigureAwait(false).GetAwaiter().GetResult();

			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			if (_brimetoAg._LBoundaries != null || _brimetoAg._LGuidances != null || _brimetoAg._LLandmarks != null)
			{
				this._haveReadContents = true;
			}
			Cursor.Current = Cursors.Default;
			lbStatus.Text = "";
		}

		/// <summary>
		/// Stores the folder under the current user's registry hive; an empty value is not written.
		/// </summary>
		private void SaveLastUsedFolder(string lastFolder)
		{
			if (String.IsNullOrEmpty(lastFolder))
			{
				return;
			}
			using (RegistryKey myTapKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Teltano\TAP"))
			{
				myTapKey.SetValue("LastFolder", lastFolder, RegistryValueKind.String);
			}
		}

		/// <summary>
		/// Loads the ADAPT plugins for one format. Each exporter that takes _pathAdaptPlugins needs
		/// this call before it is constructed.
		/// </summary>
		private void LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat _tipoGS)
		{
			GarraTix.Models.ADAPT adapt = new GarraTix.Models.ADAPT("", EPSG_PROJ)
			{
				_tipoGS = _tipoGS
			};
			adapt.CarregaPlugins();
		}

		/// <summary>
		/// Writes every ticked display format into the same folder, in a fixed order. exportOK
		/// reflects the last format run, and _error the last failure. An empty profile takes the
		/// setup name. Example: profile "" and setup "S1" both become "S1".
		/// </summary>
		private bool ExportJD(List<Field> newLFields, string tempFolder)
		{
			bool exportOK = false;
			string qPerfil = cbxJD_Perfil.Text;
			if (string.IsNullOrEmpty(qPerfil))
			{
				qPerfil = cbxJD_Perfil.Text = cbxJD_Setup.Text;
			}

			if (ckbJD_Gen4_GS3.Checked)
			{
				LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.GS3_2630);
				string path_setup = pathSetup(Teltano.JD.JD_EXPORT.JDFormat.GEN4_GS3, qPerfil);
				Teltano.JD.JD_EXPORT jd_Gen4_GS3 = new Teltano.JD.JD_EXPORT(this.secret, GarraTix.Models.ADAPT._pathAdaptPlugins, tempFolder, path_setup);
				exportOK = jd_Gen4_GS3.ExportJD(newLFields, Teltano.JD.JD_EXPORT.JDFormat.GEN4_GS3, cbxJD_Perfil.Text, Teltano.JD.JD_EXPORT.Units.METRIC, ckbSegmenta.Checked, ckbJD_Perfil.Checked);
				if (!exportOK)
				{
					_error = jd_Gen4_GS3._exception;
				}
				jd_Gen4_GS3 = null;
			}
			if (ckbJD_2600.Checked)
			{
				LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.GS2_2600);
				string path_setup = pathSetup(Teltano.JD.JD_EXPORT.JDFormat.GS2_2600, qPerfil);
				Teltano.JD.JD_EXPORT jd_GS2_2600 = new Teltano.JD.JD_EXPORT(this.secret, GarraTix.Models.ADAPT._pathAdaptPlugins, tempFolder, path_setup);
				exportOK = jd_GS2_2600.ExportJD(newLFields, Teltano.JD.JD_EXPORT.JDFormat.GS2_2600, cbxJD_Perfil.Text, Teltano.JD.JD_EXPORT.Units.METRIC, ckbSegmenta.Checked, ckbJD_Perfil.Checked);
				if (!exportOK)
				{
					_error = jd_GS2_2600._exception;
				}
				jd_GS2_2600 = null;
			}
			if (ckbJD_1800.Checked)
			{
				LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.GS2_1800);
				string path_setup = pathSetup(Teltano.JD.JD_EXPORT.JDFormat.GS2_1800, qPerfil);
				Teltano.JD.JD_EXPORT jd_GS2_1800 = new Teltano.JD.JD_EXPORT(this.secret, GarraTix.Models.ADAPT._pathAdaptPlugins, tempFolder, path_setup);
				exportOK = jd_GS2_1800.ExportJD(newLFields, Teltano.JD.JD_EXPORT.JDFormat.GS2_1800, cbxJD_Perfil.Text, Teltano.JD.JD_EXPORT.Units.METRIC, ckbSegmenta.Checked, ckbJD_Perfil.Checked);
				if (!exportOK)
				{
					_error = jd_GS2_1800._exception;
				}
				jd_GS2_1800 = null;
			}
			if (ckbJD_CC.Checked)
			{
				LoadAdaptPluginToMemory(GarraTix.Models.ADAPT.PluginFormat.GS2_CommandCenter);
				string path_setup = pathSetup(Teltano.JD.JD_EXPORT.JDFormat.GS2_COMMAND_CENTER, qPerfil);
				Teltano.JD.JD_EXPORT jd_CC = new Teltano.JD.JD_EXPORT(this.secret, GarraTix.Models.ADAPT._pathAdaptPlugins, tempFolder, path_setup);
				exportOK = jd_CC.ExportJD(newLFields, Teltano.JD.JD_EXPORT.JDFormat.GS2_COMMAND_CENTER, cbxJD_Perfil.Text, Teltano.JD.JD_EXPORT.Units.METRIC, ckbSegmenta.Checked, ckbJD_Perfil.Checked);
				if (!exportOK)
				{
					_error = jd_CC._exception;
				}
				jd_CC = null;
			}
			return exportOK;
		}

		/// <summary>
		/// Returns the default setup folder unless the target card already has a profile folder.
		/// For the first format that folder is &lt;folder&gt;\GS3_2630\&lt;profile&gt;; for the
		/// second it is &lt;folder&gt;\RCD. The other two formats leave path_profile empty,
		/// Directory.Exists returns false, and the chosen setup's setup.fds is always copied into
		/// the default tree.
		/// </summary>
		private string pathSetup(Teltano.JD.JD_EXPORT.JDFormat format, string profileName)
		{
			string path_setup = _pathJDDefaultSetup; //Default CFT
			string path_profile = string.Empty;

			switch (format)
			{
				case Teltano.JD.JD_EXPORT.JDFormat.GEN4_GS3:
					path_profile = Path.Combine(_mappedFolder, "GS3_2630", profileName);
					break;
				case Teltano.JD.JD_EXPORT.JDFormat.GS2_2600:
					path_profile = Path.Combine(_mappedFolder, "RCD");
					break;
				case Teltano.JD.JD_EXPORT.JDFormat.GS2_1800:
					break;
				case Teltano.JD.JD_EXPORT.JDFormat.GS2_COMMAND_CENTER:
					break;
				default:
					break;
			}

			if (!Directory.Exists(path_profile))
			{
				CopySetupFileToDefaultFolder(Path.Combine(_pathJDSetups, cbxJD_Setup.Text, "setup.fds"));
			}
			else
			{
				if (format == Teltano.JD.JD_EXPORT.JDFormat.GEN4_GS3)
				{
					path_setup = Path.Combine(_mappedFolder, "GS3_2630");
				}
				else if (format == Teltano.JD.JD_EXPORT.JDFormat.GS2_2600)
				{
					path_setup = Path.Combine(_mappedFolder, "RCD");
				}
			}
			return path_setup;
		}

		/// <summary>
		/// Lists only setup subfolders that contain setup.fds. Selecting index 0 raises
		/// cbxJD_Setup_SelectedIndexChanged, which copies that name into the profile text. Farm
		/// names are added as profile choices without duplicates.
		/// </summary>
		private void Populate_cbxJD_Setup()
		{
			DirectoryInfo di = new DirectoryInfo(_pathJDSetups.Replace('\\', Path.DirectorySeparatorChar));
			foreach (var subDir in di.GetDirectories())
			{
				if (File.Exists(Path.Combine(subDir.FullName, "setup.fds")))
				{
					cbxJD_Setup.Items.Add(subDir.Name);
				}
			}
			if (cbxJD_Setup.Items.Count > 0)
			{
				cbxJD_Setup.SelectedIndex = 0;
			}
			foreach (Field field in LFields)
			{
				if (!cbxJD_Perfil.Items.Contains(field.FarmName))
				{
					cbxJD_Perfil.Items.Add(field.FarmName);
				}
			}
		}

		/// <summary>
		/// Adds each subfolder of the card path as a profile and selects the first. An empty path
		/// skips that step. The current setup name is always kept in the list.
		/// </summary>
		private void cbxPerfil_Populate(string cardPath)
		{
			if (!string.IsNullOrEmpty(cardPath))
			{
				string firstValue = string.Empty;
				string[] dirProfiles = Directory.GetDirectories(cardPath);
				for (int i = 0; i < dirProfiles.Length; i++)
				{
					DirectoryInfo tinankerDir = new DirectoryInfo(dirProfiles[i]);
					cbxJD_Perfil.Items.Add(tinankerDir.Name);
					if (i == 0)
					{
						firstValue = tinankerDir.Name;
					}
				}
				cbxJD_Perfil.SelectedItem = firstValue;
			}
			if (!cbxJD_Perfil.Items.Contains(cbxJD_Setup.SelectedItem))
			{
				cbxJD_Perfil.Items.Add(cbxJD_Setup.SelectedItem);
			}
		}

		private void cbxJD_Setup_SelectedIndexChanged(object sender, EventArgs e)
		{
			cbxJD_Perfil.Text = cbxJD_Setup.SelectedItem.ToString();
		}

		/// <summary>
		/// Creates the default setup folder if needed and overwrites its setup.fds. File.Copy does
		/// not create the fixed subfolders below it, so those must already exist.
		/// </summary>
		private void CopySetupFileToDefaultFolder(string setupFile)
		{

			if (!Directory.Exists(_pathJDDefaultSetup.Replace('\\', Path.DirectorySeparatorChar)))
			{
				Directory.CreateDirectory(_pathJDDefaultSetup.Replace('\\', Path.DirectorySeparatorChar));
			}
			if (Directory.Exists(_pathJDDefaultSetup.Replace('\\', Path.DirectorySeparatorChar)))
			{
				string destFile = Path.Combine(_pathJDDefaultSetup, "AgroCAD\\RCD\\VALVIDEX", "setup.fds");
				File.Copy(setupFile, destFile, true);
			}
		}

		/// <summary>
		/// The rate box and its label follow the check box.
		/// </summary>
		private void ckbRate_CheckedChanged(object sender, EventArgs e)
		{
			bool ckb = ckbRate.Checked;
			nudRate.Enabled = ckb;
			lbRate.Enabled = ckb;
		}

		/// <summary>
		/// Subtraction unlocks the add-internals option and the rate group. The info button stays
		/// disabled outside its own brand.
		/// </summary>
		private void ckbSubtract_CheckedChanged(object sender, EventArgs e)
		{
			ckbAddInternals.Enabled = ckbSubtract.Checked;
			gbRateSHP.Enabled = ckbSubtract.Checked;
			btnPP_Info.Enabled = false;
		}

		private void btnPP_Info_Click(object sender, EventArgs e)
		{
			MessageBox.Show(I18n.TXT("@PP_EXP_VISUAL_Info"), this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
		}

		/// <summary>
		/// Warns once the form is visible. Fields mode tells "no input at all" from "all input
		/// filtered out" by comparing with qtLFieldsOri; generic mode warns only on an empty
		/// featureset list.
		/// </summary>
		private void EXPORT_Shown(object sender, EventArgs e)
		{
			if (LFS_GEN == null)
			{
				if (LFields.Count == 0 && qtLFieldsOri == 0)
				{
					MessageBox.Show(I18n.TXT("@GEI_EXP_NoClassification2"), I18n.TXT("@GEI_EXP_NoClassification1"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
				}
				else if (LFields.Count == 0 && qtLFieldsOri > 0)
				{
					MessageBox.Show(I18n.TXT("@GEI_EXP_OutOfBoundaries2"), I18n.TXT("@GEI_EXP_OutOfBoundaries1"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
				}
			}
			else if (LFS_GEN?.Count == 0)
			{
				MessageBox.Show(I18n.TXT("@GEI_EXP_OutOfBoundaries2"), I18n.TXT("@GEI_EXP_OutOfBoundaries1"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		/// <summary>
		/// Checks each level-1 node whose text starts with the label or with "(" plus the label. It
		/// only adds checks, never removes them. Each check cascades through tree_AfterCheck.
		/// </summary>
		private void SelectNodesbyType(string selected)
		{
			foreach (TreeNode node in tree.Nodes)
			{
				foreach (TreeNode nodeItem in node.Nodes)
				{
					if (nodeItem.Text.StartsWith(selected) | nodeItem.Text.StartsWith("(" + selected))
					{
						this.tree.Invoke(new Action(() => { nodeItem.Checked = true; }));
					}
				}
			}
		}

		private void cbSelect_SelectedIndexChanged(object sender, EventArgs e)
		{
			if (this.cbSelect.SelectedIndex != -1)
			{
				SelectNodesbyType(this.cbSelect.SelectedItem.ToString());
				// Resetting to -1 lets the same type be picked again. The nested event this raises
				// is ignored by the -1 test.
				this.cbSelect.SelectedIndex = -1;
			}
		}

		private void ckbSelectAll_CheckedChanged(object sender, EventArgs e)
		{
			if (this.ckbSelectAll.Checked)
				CheckAllNodes(tree.Nodes);
			else
				UncheckAllNodes(tree.Nodes);
		}

		private void ckbMulti_CheckedChanged(object sender, EventArgs e)
		{
			// Check boxes on the brand tree turn on multi-export. With no brand selected, the
			// folder button follows the multi setting, so a folder can be picked first.
			treeBrands.CheckBoxes = ckbMulti.Checked;
			if (treeBrands.SelectedNode == null)
			{
				btnFolder.Enabled = ckbMulti.Checked;
			}
		}

		private void cbxProductType_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Indexes follow the order in which DefaultFormOptions added the three items; any
			// other index keeps the current type.
			switch (cbxProductType.SelectedIndex)
			{
				case 0:
					_productType = Teltano.CNH.CNH_EXPORT.ProductType.SEED;
					break;
				case 1:
					_productType = Teltano.CNH.CNH_EXPORT.ProductType.SPRAY;
					break;
				case 2:
					_productType = Teltano.CNH.CNH_EXPORT.ProductType.SPREAD;
					break;
				default:
					break;
			}
		}
	}
}

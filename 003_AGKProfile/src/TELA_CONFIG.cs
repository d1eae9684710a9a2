/*
 * Edits per-user settings, plus layer names and colours, that are kept as default values of
 * registry subkeys under the current user, along with a toolbar flag and the state of the updater
 * file. The constructor sets the base key, then fills listView1 (grouped settings) and listView2
 * (layers) from the registry, falling back to the defaults in LOpcoes and LLayers. Clicking a cell
 * floats TxtEdit or ComboEdit over it, and SelectedLSI records that cell. HideTextEditor or
 * HideComboEditor copies the edited text back into SelectedLSI when the editor is hidden.
 * SalvaConfig, run by OK and Export, matches rows back to options by description and writes them;
 * Cancel exits without saving.
 */
using AGK_Profile;
using AGK_Translation_Loader;
using Ookii.Dialogs.WinForms;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Microsoft.Win32;

namespace AGK_Profile
{
    public partial class TELA_CONFIG : Form
    {
        #region Conf da ProgressBar compartilhada
        /// <summary>
        /// Shared handle to a progress bar. The constructor replaces this initial instance with
        /// progressBar1, so code that uses TELA_CONFIG.progresso after the form exists drives the
        /// visible bar.
        /// </summary>
        internal static ProgressBar progresso = new ProgressBar();
        #endregion

        #region Class OPCAO

        /// <summary>
        /// One editable row. VARIAVEL names the registry subkey, DESCRICAO is the shown text and
        /// also the key SalvaConfig uses to find the row again, and VALOR is the default used when
        /// the registry has no subkey. The four-string constructor fills GRUPO for the settings
        /// list; the Color constructor fills COR for the layers list.
        /// </summary>
        public class OPCAO
        {
            public string GRUPO { get; set; }
            public string DESCRICAO { get; set; }
            public string VALOR { get; set; }
            public Color COR { get; set; }
            public string VARIAVEL { get; set; }

            public OPCAO(string variavel, string grupo, string descricao, string valor)
            {
                VARIAVEL = variavel;
                GRUPO = grupo;
                DESCRICAO = descricao;
                VALOR = valor;
            }

            public OPCAO(string variavel, string descricao, string valor, Color cor)
            {
                VARIAVEL = variavel;
                DESCRICAO = descricao;
                VALOR = valor;
                COR = cor;
            }
        }

        #endregion

        #region Configuração de Variáveis Internas da Aplicação

        /// <summary>
        /// Translated choices loaded into ComboEdit. Both arrays are rebuilt on every
        /// PreencheLViewConfiguracoes call, and listView1_MouseUp picks one by matching the clicked
        /// cell's text.
        /// </summary>
        private string[] OpcoesSulcacao;
        private string[] OpcoesCheckBox;

        private string _AGKTP = "AGKTPVISIBLE";  // variável utilizada para saber se a barra de ferramentas principal de acesso rápido estará visível

        /// <summary>
        /// Settings defaults. Boolean settings use the AGK#TRUE/AGK#FALSE tokens, which
        /// ConverteOpcao turns into translated labels for display. An empty GRUPO places a row in a
        /// group with an empty header. Descriptions are translated once, when the field initialiser
        /// runs, and later lookups compare against these exact strings.
        /// </summary>
        private List<OPCAO> LOpcoes = new List<OPCAO>()
        {
            new OPCAO("TXTMODO",                                    "",                                                                    AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_TXTMODO"),                                AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_MODO_SULCACAO_AUTOMATICO")),
            new OPCAO("CAN_EIXOS",                                  AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_CANA"),                                AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_CAN_EIXOS"),                              "3.00"),
            new OPCAO("PULAORI",                                    AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_CANA"),                                AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_PULAORI"),                                "10"),
            new OPCAO("LARGTERRACOS",                               AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_CANA"),                                AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_LARGTERRACOS"),                           "4.50"),
            new OPCAO("OFS_CARREADOR",                              AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_CARREADORES"),                         AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_OFS_CARREADOR"),                          "4.00"),
            new OPCAO("CARR_EM_NIVEL",                              AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_CARREADORES"),                         AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_CARR_EM_NIVEL"),                          "AGK#FALSE"),
            new OPCAO("D_PRECARREADOR",                             AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_CARREADORES"),                         AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_D_PRECARREADOR"),                         "3.00"),
            new OPCAO("FILTRA_TERRACOS",                            "",                                                                    AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_FILTRA_TERRACOS"),                       "AGK#FALSE"),
            new OPCAO("TAMCEL",                                     "",                                                                    AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_TAMCEL"),                                "30.00"),
            new OPCAO("LGPLANTA",                                   "",                                                                    AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_LGPLANTA"),                               "0.60"),
            new OPCAO("PFXNROT",                                    AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_NROT"),                                AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_PFXNROT"),                                ""),
            new OPCAO("AGK_ARREDONDA_AREAS_TALHOES",                AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_NROT"),                                AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_AGK_ARREDONDA_AREAS_TALHOES"),           "AGK#FALSE"),
            new OPCAO("MAX_LINHAS_TABELA_TALHOES",                  AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_NROT"),                                AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_MAX_LINHAS_TABELA_TALHOES"),              "15"),
            new OPCAO("ESPSETADIR",                                 AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_SETAS"),                               AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_ESPSETADIR"),                            "50.00"),
            new OPCAO("ESPSETASEN",                                 AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_SETAS"),                               AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_ESPSETASEN"),                            "75.00"),
            new OPCAO("TMMANOB",                                    AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_MANOBRAS"),                            AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_TMMANOB"),                               "80.00"),
            new OPCAO("ANGMIN",                                     AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_GRUPO_MANOBRAS"),                            AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_ANGMIN"),                                "100.00"),
            new OPCAO("PASTAIMP",                                   "Shapefiles",                                                          AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_DESC_PASTAIMP"),                               "AgroCAD\\Data")
        };

        /// <summary>
        /// Layer defaults: VALOR is the layer name and COR the default colour. The colour is stored
        /// under a separate subkey whose name comes from VariavelCor.
        /// </summary>
        private List<OPCAO> LLayers = new List<OPCAO>()
        {
            new OPCAO("NOM_LAY_TALHOES",                            AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_TALHOES"),                           "TALHÕES",                               Color.FromArgb(0,   255,0  )),
            new OPCAO("NOM_LAY_NUMTAL",                             AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_NUMTAL"),                            "NUMERAÇÕES DOS TALHÕES",                Color.FromArgb(255, 255, 255)),
            new OPCAO("NOM_LAY_TERRACOS",                           AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_TERRACOS"),                          "TERRAÇOS",                              Color.FromArgb(255, 0  , 255)),
            new OPCAO("NOM_LAY_PLANTIO",                            AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_PLANTIO"),                           "SULCOS MESTRES",                        Color.FromArgb(255, 255, 0  )),
            new OPCAO("NOM_LAY_MATACAO",                            AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_MATACAO"),                           "SULCOS MATAÇÃO",                        Color.FromArgb(255, 127, 0  )),
            new OPCAO("NOM_LAY_COLHEITA",                           AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_COLHEITA"),                          "LINHAS DE CANA",                        Color.FromArgb(65 , 65 , 65 )),
            new OPCAO("NOM_LAY_RASTROS",                            AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_RASTROS"),                           "RASTROS",                               Color.FromArgb(51 , 51 , 51 )),
            new OPCAO("NOM_LAY_MANOBRAS",                           AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_MANOBRAS"),                          "MANOBRAS OTIMIZADAS",                   Color.FromArgb(0  , 255, 255)),
            new OPCAO("NOM_LAY_CARREADORES",                        AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_CARREADORES"),                       "CARREADORES",                           Color.FromArgb(255, 255, 255)),
            new OPCAO("NOM_LAY_ORIENTACAO",                         AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_ORIENTACAO"),                        "ORIENTAÇÃO NO CAMPO",                   Color.FromArgb(0  , 255, 255)),
            new OPCAO("NOM_LAY_IMAGEM",                             AGK_Translation_Loader.I18n.TXT("@Cfg_TELA_STR_LAYDESC_IMAGEM"),                            "IMAGENS",                               Color.FromArgb(255, 255, 255))
        };

        /// <summary>
        /// Scratch objects reused by the fill methods; they hold only the most recently built
        /// group, row and cell.
        /// </summary>
        private ListViewGroup grupo;
        private ListViewItem item;
        private ListViewItem.ListViewSubItem subItem;

        /// <summary>
        /// Last folder chosen in ShapeFolder, with backslashes turned into slashes.
        /// </summary>
        private string _shapeFolder = string.Empty;
        /// <summary>
        /// Registry base path under the current user, built in the constructor from Program._user;
        /// every read and write goes through it.
        /// </summary>
        private string _chaveUser = string.Empty;

        /// <summary>
        /// False limits TxtEdit key presses to digits, '.' and control keys; true allows any
        /// character except those rejected in TxtEdit_KeyPress.
        /// </summary>
        private bool TxtEditAll;
        /// <summary>
        /// Cell that the visible editor writes into when it is hidden. Null means no edit is
        /// pending, so HideTextEditor and HideComboEditor then only hide.
        /// </summary>
        private ListViewItem.ListViewSubItem SelectedLSI;

        #endregion

        #region Inicialização do Formulário

        /// <summary>
        /// Order matters here. _chaveUser must be set before the fill methods, because they read
        /// and write the registry through it, and SetHeight runs after the rows exist.
        /// AutomaticUpdates(2) comes last and only sets ckbUpdates from the updater file.
        /// </summary>
        public TELA_CONFIG()
        {
            InitializeComponent();
            // From here on, TELA_CONFIG.progresso refers to the bar on this form.
            progresso = progressBar1;

            Text = I18n.TXT("@Cfg_TELA_VISUAL_TITULO");
            gb1.Text = I18n.TXT("@Cfg_TELA_VISUAL_gb1");
            gb2.Text = I18n.TXT("@Cfg_TELA_VISUAL_gb2");
            btnCancel.Text = I18n.TXT("@Cfg_TELA_VISUAL_btnCancel");
            btnImportar.Text = I18n.TXT("@Cfg_TELA_VISUAL_btnImportar");
            btnExportar.Text = I18n.TXT("@Cfg_TELA_VISUAL_btnExportar");
            ckbTP.Text = I18n.TXT("@Cfg_TELA_VISUAL_ckbTP");
            ckbUpdates.Text = I18n.TXT("@Cfg_TELA_VISUAL_ckbUpdates");

            _chaveUser = "Teltano\\AgroCAD\\" + Program._user;

            listView1.HeaderStyle = ColumnHeaderStyle.None;
            Resize_ListView();

            listView2.HeaderStyle = ColumnHeaderStyle.None;
            listView2.Columns[0].Width = 180;
            listView2.Columns[1].Width = 206;
            listView2.Columns[2].Width = 30;
            listView2.FullRowSelect = true;
            listView2.GridLines = true;

            PreencheToolPalette();
            PreencheLViewConfiguracoes();
            PreencheLViewLayers();

            //Configura tela para exibir as linhas de grid mais espaçadas
            SetHeight(listView2, 25);

            // Setting ckbUpdates.Checked raises CheckedChanged only when the value changes. Going
            // to true here runs AutomaticUpdates(1), which moves nothing because Updater.exe
            // exists; false matches the unchecked default, so no event fires.
            AutomaticUpdates(2);
        }

        /// <summary>
        /// Column 1 keeps 95 pixels and column 0 takes the rest less 25; with the designer width of
        /// 436 that gives 436 - 95 - 25 = 316.
        /// </summary>
        private void Resize_ListView()
        {
            listView1.Columns[1].Width = 95;
            listView1.Columns[0].Width = listView1.Width - listView1.Columns[1].Width - 25;  // 25 é o espaço usado no form pelo scroll
        }

        /// <summary>
        /// Writes valor as the unnamed default value of subkey _chaveUser\key, creating the subkey
        /// if it is missing. The write is skipped when the stored text already equals valor. An
        /// absent value counts as the empty string, so writing "" to a new subkey stores nothing.
        /// </summary>
        private void GravaRegKey(string key, string valor)
        {
            RegistryKey keyTemp;

            keyTemp = Registry.CurrentUser.OpenSubKey(_chaveUser + @"\" + key, true);
            if (keyTemp == null)
            {
                keyTemp = Registry.CurrentUser.CreateSubKey(_chaveUser + @"\" + key, true);
            }

            if ((keyTemp.GetValue(null)?.ToString() ?? "") != valor)
            {
                keyTemp.SetValue(null, valor);
            }
        }

        /// <summary>
        /// Returns null when the subkey does not exist and the empty string when it exists without
        /// a default value. Callers treat null as first use and fall back to defaults, so an empty
        /// stored value is shown as empty rather than replaced.
        /// </summary>
        private string LeRegKey(string key)
        {
            string valor = string.Empty;
            RegistryKey keyTemp;

            keyTemp = Registry.CurrentUser.OpenSubKey(_chaveUser + @"\" + key);
            if (keyTemp == null)
                return default;
            valor = keyTemp.GetValue(null)?.ToString() ?? "";
            return valor;
        }

        /// <summary>
        /// Reformats only text that contains a '.' and parses as an invariant-culture number;
        /// anything else, including whole numbers and labels, comes back unchanged. With qtCasas 4
        /// the format is "0.0000", so "3.5" becomes "3.5000", "0.123456" is rounded to "0.1235",
        /// and "10" stays "10".
        /// </summary>
        private string CasasDecimais(string valor, int qtCasas)
        {
            System.Globalization.CultureInfo culture = System.Globalization.CultureInfo.InvariantCulture;
            double n;
            if (valor.Contains(".") && double.TryParse(valor, System.Globalization.NumberStyles.Number, culture, out n))
            {
                string fmt = "0.";
                for (int i = 0; i < qtCasas; i++)
                {
                    fmt = fmt + ("0");
                }
                valor = n.ToString(fmt, culture);
            }
            return valor;
        }

        /// <summary>
        /// Sets ckbTP from the stored flag. A missing subkey means first use, so "1" is written and
        /// the box is checked. After that, only "1" checks it, and any other text, including empty,
        /// unchecks it.
        /// </summary>
        private void PreencheToolPalette()
        {
            string VALOR = this.LeRegKey(this._AGKTP);

            bool toolPaletteVisible = true;
            if (VALOR == null)
            {
                // Primeira vez
                VALOR = "1";
                GravaRegKey(_AGKTP, VALOR);
                toolPaletteVisible = true;
            }
            if (VALOR != null && VALOR == "1")
            {
                toolPaletteVisible = true;
            }
            else
            {
                toolPaletteVisible = false;
            }

            this.ckbTP.Checked = toolPaletteVisible;
        }

        /// <summary>
        /// Builds listView1 in groups. GroupBy keeps the order in which each GRUPO first appears in
        /// LOpcoes, so the empty-header group comes first. Rows with the same GRUPO are gathered
        /// even when they are not adjacent, so the later ungrouped rows join that first group.
        /// </summary>
        private void PreencheLViewConfiguracoes()
        {
            listView1.Items.Clear();

            OpcoesSulcacao = new[] { I18n.TXT("@Cfg_TELA_STR_MODO_SULCACAO_AUTOMATICO"),
                                     I18n.TXT("@Cfg_TELA_STR_MODO_SULCACAO_MANUAL"),
                                     I18n.TXT("@Cfg_TELA_STR_MODO_SULCACAO_DISTANCIA") };

            OpcoesCheckBox = new[] { I18n.TXT("@Cfg_TELA_STR_CB_TRUE"), I18n.TXT("@Cfg_TELA_STR_CB_FALSE") };

            foreach (IGrouping<string, OPCAO> itens in LOpcoes.GroupBy(x => x.GRUPO).ToList())
            {
                grupo = new ListViewGroup(itens.Key, itens.Key)
                {
                    // create a listview grouping. These groups are used to organize the items.
                    HeaderAlignment = HorizontalAlignment.Center // set the alignment of the text header
                };

                listView1.Groups.Add(grupo);

                foreach (OPCAO opcao in itens.ToList())
                {
                    // assign the listview item to a specific group index.
                    item = new ListViewItem(opcao.DESCRICAO, grupo);

                    // A missing subkey means first use. The default is shown through ConverteOpcao
                    // but stored raw, so tokens like AGK#FALSE and numbers like "3.00" reach the
                    // registry unchanged.
                    var registro = LeRegKey(opcao.VARIAVEL);
                    if (registro == null)
                    {
                        subItem = item.SubItems.Add(ConverteOpcao(opcao.VALOR));
                        GravaRegKey(opcao.VARIAVEL, opcao.VALOR);
                    }
                    else
                    {
                        // Stored values are trimmed to four decimals for display, e.g.
                        // "4.50000000" written by SalvaConfig shows as "4.5000"; after that,
                        // tokens become labels.
                        subItem = item.SubItems.Add(ConverteOpcao(CasasDecimais(registro.ToString(), 4)));
                    }

                    // Add the item to the correct group automatically
                    // NOTE: If you refer to the MSDN doco on ListView.GetItemAt()
                    // you will see that the group you specify in the ListViewItem
                    // constructor MUST have been created and added to the [ListView.Groups]
                    // member prior to adding the item to the listview and having to locate
                    // the item later on.
                    listView1.Items.Add(item);
                }
            }
        }

        /// <summary>
        /// Builds listView2 rows of three cells: the description, the layer name from the registry
        /// or the default, and an empty cell whose BackColor shows the layer colour.
        /// </summary>
        private void PreencheLViewLayers()
        {
            listView2.Items.Clear();

            foreach (OPCAO opcao in LLayers)
            {
                // Without this, every cell would take the row's style and the colour cell's
                // BackColor would not show.
                item = new ListViewItem(opcao.DESCRICAO)
                {
                    UseItemStyleForSubItems = false
                };
                var registro = LeRegKey(opcao.VARIAVEL);
                if (registro == null)
                    item.SubItems.Add(opcao.VALOR);
                else
                    item.SubItems.Add(registro.ToString());

                // The empty text marks this as the colour cell; OnActionClick opens the colour
                // dialog only for cells with empty text.
                subItem = item.SubItems.Add("");

                // The colour is read from its own subkey, e.g. NOM_LAY_TALHOES reads
                // COR_LAY_TALHOES.
                registro = LeRegKey(this.VariavelCor(opcao.VARIAVEL));
                if (registro == null)
                {
                    subItem.BackColor = opcao.COR;
                }
                else
                {
                    subItem.BackColor = StrToColor(registro.ToString());
                }
                listView2.Items.Add(item);
            }
        }

        /// <summary>
        /// Parses the "R,G,B" text written by SalvaConfig, e.g. "255,127,0". Empty text, or any
        /// count of parts other than three, gives white. A part that is not an integer makes
        /// Convert.ToInt32 throw, and a part outside 0-255 makes Color.FromArgb throw.
        /// </summary>
        private Color StrToColor(string valor)
        {
            if (string.IsNullOrEmpty(valor))
                return Color.White;
            string[] partes = valor.Split(',');

            if (partes.Length != 3)
                return Color.White;
            else
                return Color.FromArgb(Convert.ToInt32(partes[0]), Convert.ToInt32(partes[1]), Convert.ToInt32(partes[2]));
        }

        /// <summary>
        /// Drops the first four characters and prefixes COR_, so "NOM_LAY_MANOBRAS" becomes
        /// "COR_LAY_MANOBRAS". Names shorter than four characters make Substring throw.
        /// </summary>
        private string VariavelCor(string varNome)
        {
            return "COR_" + varNome.Substring(4);
        }

        /// <summary>
        /// In details view, rows are as tall as the small image list's images, so a 1-pixel-wide
        /// list of the given height sets the row height. listView2_MouseUp reads this height back
        /// to centre its editor.
        /// </summary>
        private void SetHeight(ListView listView, int height)
        {
            ImageList imgList = new ImageList
            {
                ImageSize = new Size(1, height)
            };
            listView.SmallImageList = imgList;
        }

        /// <summary>
        /// Converts in both directions. AGK#TRUE and AGK#FALSE become the translated labels for
        /// display, and those labels turn back into tokens for saving; all comparisons ignore case.
        /// Text starting with C:/TELTANO/, C:\TELTANO\ or AGROCAD, in any case, goes through
        /// TratamentoDir and comes back upper-case. Anything else is returned exactly as given.
        /// </summary>
        private string ConverteOpcao(string entrada)
        {
            string saida = entrada;
            string chk = entrada.ToUpperInvariant();
            switch (chk)
            {
                case "AGK#FALSE":
                    // This direction runs when the lists are filled.
                    saida = I18n.TXT("@Cfg_TELA_STR_CB_FALSE");
                    break;

                case "AGK#TRUE":
                    saida = I18n.TXT("@Cfg_TELA_STR_CB_TRUE");
                    break;

                default:
                    if (
                        chk == (I18n.TXT("@Cfg_TELA_STR_CB_FALSE").ToUpperInvariant()))
                    {
                        // This direction runs in SalvaConfig, so a row showing the translated
                        // false label is stored as the token.
                        saida = "AGK#FALSE";
                    }
                    else if
                         (chk == (I18n.TXT("@Cfg_TELA_STR_CB_TRUE").ToUpperInvariant()))
                    {
                        saida = "AGK#TRUE";
                    }
                    else
                    {
                        string newPath = chk;
                        if (newPath.StartsWith(@"C:/TELTANO/") | newPath.StartsWith(@"C:\TELTANO\") |
                            newPath.StartsWith("AGROCAD"))
                        {
                            saida = TratamentoDir(newPath);
                        }
                    }
                    break;
            }

            return saida;
        }

        /// <summary>
        /// A backslash is tested first, so a path containing both separators takes the backslash
        /// branch. The result is always upper-case. Slash examples: "C:/Teltano/AgroCAD/Data"
        /// becomes "AGROCAD/DATA", and "AGROCAD/DATA" becomes "C:/TELTANO/AGROCAD/DATA".
        /// </summary>
        private string TratamentoDir(string path)
        {
            path = path.ToUpperInvariant();
            string pathSaida = path;
            DirectoryInfo checkDir = new DirectoryInfo(path);
            if (path.Contains("\\"))
            {
                // Backslash paths mirror the slash branch: the prefix tested below is removed. A
                // path without a drive letter is joined to the slash prefix by Path.Combine, which
                // adds no separator after that prefix's trailing '/', so the result mixes both
                // separators.
                if (path.StartsWith(@"C:\TELTANO\"))
                {
                    // pega o caminho do diretório, removendo o texto inicial
                    pathSaida = checkDir.ToString().Replace(@"C:\TELTANO\", "");
                }
                else if (path.Substring(1, 1) != ":")
                {
                    // Reached only when the second character is not ':', meaning there is no drive
                    // letter. A path shorter than two characters makes Substring throw, and a path
                    // with a drive letter but a different root is returned unchanged apart from
                    // case.
                    pathSaida = Path.Combine(@"C:/TELTANO/", path);
                }
            }
            else if (path.Contains("/"))
            {
                if (path.StartsWith(@"C:/TELTANO/"))
                {
                    pathSaida = checkDir.ToString().Replace(@"C:/TELTANO/", "");
                }
                else if (path.Substring(1, 1) != ":")
                {
                    pathSaida = Path.Combine(@"C:/TELTANO/", path);
                }
            }
            // A path with neither separator comes back only upper-cased.
            return pathSaida;
        }

        #endregion

        #region Eventos de Formulário e Componentes

        /// <summary>
        /// Deselects every layer row so no highlight remains after an edit ends.
        /// </summary>
        private void LimpaSelecao()
        {
            foreach (ListViewItem li in listView2.Items)
            {
                li.Selected = false;
            }
        }

        /// <summary>
        /// Keeps listView1's value column at 95 pixels as the anchored list grows or shrinks.
        /// </summary>
        private void TELA_CONFIG_Resize(object sender, EventArgs e)
        {
            Resize_ListView();
        }

        /// <summary>
        /// atual is the cell text, relative to the fixed C:\ root; if that folder is missing, the
        /// dialog starts at Program._dirDados instead. On cancel it returns atual, which is by then
        /// _dirDados if the check replaced it, so the caller writes that into the cell. On OK it
        /// returns the chosen folder passed through TratamentoDir.
        /// </summary>
        private string ShapeFolder(string atual)
        {
            Ookii.Dialogs.WinForms.VistaFolderBrowserDialog caixa = new VistaFolderBrowserDialog
            {
                Description = I18n.TXT("@Cfg_TELA_VISUAL_PASTAIMP"),
                ShowNewFolderButton = true,
            };

            if (!Directory.Exists(Path.Combine(@"C:\Teltano", atual)))
                atual = Program._dirDados;

            string NewFolderPath = string.Empty;
            // If atual is rooted, Path.Combine returns it on its own and the root is not added.
            string path_folder = Path.Combine(@"C:\Teltano", atual + @"\");
            caixa.SelectedPath = path_folder;
            caixa.UseDescriptionForTitle = true;
            if (caixa.ShowDialog() == DialogResult.Cancel)
            {
                return atual;
            }

            // Backslashes become slashes so that TratamentoDir takes its slash branch and strips
            // the C:/TELTANO/ prefix for display.
            _shapeFolder = caixa.SelectedPath.Replace(@"\", "/");
            return TratamentoDir(_shapeFolder);
        }

        /// <summary>
        /// Works only on files in the Config folder under the fixed root. Case 0 renames
        /// Updater.exe to Updater_d.exe when it exists. Case 1 does nothing if Updater.exe exists;
        /// otherwise it renames the first file matching *Updater*.exe to Updater.exe. Case 2 only
        /// reads: ckbUpdates is checked exactly when Updater.exe exists.
        /// </summary>
        private void AutomaticUpdates(int tipo)
        {
            /* Tipo 0 - Modo Padrão
               Tipo 1 - Desativar Auto Update
               Tipo 2 - Verifica se está ativo Auto Update */

            string source = Path.GetFullPath(@"C:\Teltano\AgroCAD\Config".Replace('\\', Path.DirectorySeparatorChar));
            string updaterName = "Updater.exe";
            string updaterName_d = "Updater_d.exe";
            bool chk_d = false;

            switch (tipo)
            {
                case 0:
                    string updaterName_Gen0 = updaterName;
                    string updaterName_Gen0_d = updaterName_d;

                    if (File.Exists(Path.Combine(source, updaterName)))
                    {
                        chk_d = true;
                    }

                    if (chk_d)
                    {
                        // File.Move throws IOException if Updater_d.exe already exists, and
                        // nothing here catches it.
                        File.Move(Path.Combine(source, updaterName_Gen0), Path.Combine(source, updaterName_Gen0_d));
                    }

                    break;

                case 1:

                    string updaterName_Gen1 = updaterName;
                    string updaterName_Gen1_d = updaterName_d;


                    if (File.Exists(Path.Combine(source, updaterName)))
                    {
                        chk_d = false;
                    }
                    else
                    {

                        // Throws DirectoryNotFoundException if the Config folder does not exist.
                        var dirChk1 = Directory.GetFiles(source, "*Updater*.exe");

                        if (dirChk1.Length > 0)
                        {
                            // GetFiles returns full paths, and Path.Combine returns a rooted
                            // second argument unchanged, so the move uses the right source. The
                            // order of GetFiles results is not fixed, so with several matches any
                            // one may be chosen.
                            updaterName_Gen1 = dirChk1[0];
                            updaterName_Gen1_d = updaterName;
                            chk_d = true;
                        }
                    }

                    if (chk_d)
                    {
                        File.Move(Path.Combine(source, updaterName_Gen1), Path.Combine(source, updaterName_Gen1_d));
                    }

                    break;
                case 2:

                    if (File.Exists(Path.Combine(source, updaterName)))
                    {
                        this.ckbUpdates.Checked = true;
                    }
                    else
                    {
                        this.ckbUpdates.Checked = false;
                    }
                    break;

                default:
                    break;
            }
        }

        #endregion

        #region Eventos da Área de Edição de Parâmetros

        /// <summary>
        /// Opens an in-place editor over the clicked cell of listView1. MouseDown has already run
        /// HideTextEditor, so any previous edit is committed before SelectedLSI is replaced here.
        /// The folder row opens a folder dialog, the mode row and true/false rows open ComboEdit,
        /// and every other value opens TxtEdit.
        /// </summary>
        private void listView1_MouseUp(object sender, MouseEventArgs e)
        {
            TxtEditAll = false;

            var info = listView1.HitTest(e.X, e.Y);
            // A click outside any cell leaves SelectedLSI null, so the next hide writes nothing.
            SelectedLSI = info.SubItem;

            if (SelectedLSI == null)
                return;

            if (info.SubItem == info.Item.SubItems[0]) // descrição
            {
                TxtEdit.Visible = false;
                // Copying the cell's own text means the next HideTextEditor writes that same text
                // back, leaving the description unchanged.
                TxtEdit.Text = info.SubItem.Text;
                return;
            }

            if ((info.SubItem == info.Item.SubItems[1] & info.Item.Text == I18n.TXT("@Cfg_TELA_STR_DESC_PASTAIMP")))
            {
                string sourceFolder = info.SubItem.Text;
                string targetFolder = ShapeFolder(sourceFolder);

                if (targetFolder != sourceFolder)
                {
                    info.SubItem.Text = targetFolder;
                }

                // Same idea as for the description: the next HideTextEditor writes back the folder
                // text now in the cell.
                TxtEdit.Text = info.SubItem.Text;

                return;
            }

            // Condições especiais
            int borda = 0;

            // ListView's default border is Fixed3D, which gives 2 extra pixels, since the designer
            // does not set one.
            switch (listView1.BorderStyle)
            {
                case BorderStyle.FixedSingle:
                    borda = 1;
                    break;

                case BorderStyle.Fixed3D:
                    borda = 2;
                    break;
            }

            int sizeX = SelectedLSI.Bounds.Width - 3;
            int sizeY = SelectedLSI.Bounds.Height;


            // TxtEdit and ComboEdit are children of the form, so the cell's list-relative Bounds
            // are shifted by the list's offset in gb1 and gb1's offset on the form. With the
            // designer layout and the default border this is 2 + 7 + Bounds.Left + 16 + 3.
            int locationX = borda + listView1.Left + info.SubItem.Bounds.Left + gb1.Left + 3;
            int locationY = listView1.Top + info.SubItem.Bounds.Top + gb1.Top + 1;

            if (info.SubItem == info.Item.SubItems[0])
                sizeX = listView1.Columns[0].Width;

            // The mode row is found by its translated description, the same string stored in
            // LOpcoes.
            if ((info.SubItem == info.Item.SubItems[1] & info.Item.Text == I18n.TXT("@Cfg_TELA_STR_DESC_TXTMODO")))
            {
                ComboEdit.Items.Clear();
                ComboEdit.Items.AddRange(OpcoesSulcacao);
                // FindString returns -1 when no item starts with the text, which leaves nothing
                // selected.
                ComboEdit.SelectedIndex = ComboEdit.FindString(info.SubItem.Text);
                //Here we set the size and location of the ComboEditor.
                ComboEdit.Location = (new Point(locationX, locationY));
                ComboEdit.Size = (new Size(sizeX, sizeY));

                //Set the ComboEditor visible and in front, then select it.
                ComboEdit.Visible = true;
                ComboEdit.BringToFront();

                // Making ComboEdit visible above opened its drop-down through VisibleChanged;
                // closing it runs HideComboEditor, which copies ComboEdit.Text into SelectedLSI.
                ComboEdit.Text = info.SubItem.Text;
                return;
            }

            // Boolean rows are recognised by the translated label they show, not by the option, so
            // any value cell showing one of those labels gets this editor.
            if (info.SubItem == info.Item.SubItems[1] & (info.SubItem.Text == I18n.TXT("@Cfg_TELA_STR_CB_TRUE") | info.SubItem.Text == I18n.TXT("@Cfg_TELA_STR_CB_FALSE")))
            {
                ComboEdit.Items.Clear();
                ComboEdit.Items.AddRange(OpcoesCheckBox);
                ComboEdit.SelectedIndex = ComboEdit.FindString(info.SubItem.Text);
                //Here we set the size and location of the ComboEditor.
                ComboEdit.Location = (new Point(locationX, locationY));
                ComboEdit.Size = (new Size(sizeX, sizeY));

                //Set the ComboEditor visible and in front, then select it.
                ComboEdit.Visible = true;
                ComboEdit.BringToFront();

                ComboEdit.Text = info.SubItem.Text;
                return;
            }

            // verifica se é numero. Se for ele recebe apenas numeros, caso contrário recebe todos os caractéres validos para nome de arquivo
            if (double.TryParse(info.SubItem.Text, out double chkValor))
            {
                // TryParse uses the current culture. A value that parses, such as "3.0000", limits
                // typing to digits and '.'; text that does not parse, including empty text, allows
                // any valid file-name character.
                TxtEditAll = false;
            }
            else
            {
                TxtEditAll = true;
            }


            //Here we set the size and location of the textbox.
            TxtEdit.Location = (new Point(locationX, locationY));
            TxtEdit.Size = (new Size(sizeX, sizeY));

            //Set the TextEditor visible and in front, then select it.
            TxtEdit.Visible = true;
            TxtEdit.BringToFront();

            TxtEdit.Text = info.SubItem.Text;
            // Select gives TxtEdit the focus, so leaving it later raises TxtEdit_Leave, which
            // commits the edit.
            TxtEdit.Select();
            TxtEdit.SelectAll();

        }

        /// <summary>
        /// Commits any open TextBox edit before MouseUp picks the next cell.
        /// </summary>
        private void listView1_MouseDown(object sender, MouseEventArgs e)
        {
            HideTextEditor();
        }

        private void listView1_Scroll(object sender, EventArgs e)
        {
            HideTextEditor();
        }

        /// <summary>
        /// Losing focus commits the edit and clears the layer selection.
        /// </summary>
        private void TxtEdit_Leave(object sender, EventArgs e)
        {
            HideTextEditor();
            LimpaSelecao();
        }

        /// <summary>
        /// Enter commits the edit; Keys.Enter and Keys.Return have the same value.
        /// </summary>
        private void TxtEdit_KeyUp(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter | e.KeyCode == Keys.Return)
                HideTextEditor();
        }

        /// <summary>
        /// Copies TxtEdit's text into the cell being edited, then clears both the target and the
        /// box, so a second call writes nothing.
        /// </summary>
        private void HideTextEditor()
        {
            TxtEdit.Visible = false;

            if (SelectedLSI != null)
            {
                SelectedLSI.Text = TxtEdit.Text;
            }
            SelectedLSI = null;

            TxtEdit.Text = "";
        }

        private void TxtEdit_TextChanged(object sender, EventArgs e)
        {
            if (Regex.IsMatch(TxtEdit.Text, "  ^ [0-9]"))
            {
                TxtEdit.Text = "";
            }
        }

        /// <summary>
        /// Numeric mode lets control keys such as Backspace through, along with digits and '.'.
        /// Text mode blocks &lt; &gt; / \ : ; ? * | = ` @ and the double quote.
        /// </summary>
        private void TxtEdit_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!TxtEditAll)
            {
                // Verify that the pressed key isn't CTRL or any non-numeric digit
                if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '.')
                {
                    e.Handled = true;
                }
            }
            else
            {
                // Verify that the pressed key isn't a character invalid for file names
                string compare = e.KeyChar.ToString();
                // The character class matches any character not in that list, so a failed match
                // means the key is one of them.
                if (!Regex.IsMatch(compare, "[^<>/\\\\:;?*|=`@\"]"))
                {
                    e.Handled = true;
                }
            }
        }
        private void ComboEdit_Leave(object sender, EventArgs e)
        {
            this.HideComboEditor();
        }

        private void ComboEdit_SelectedIndexChanged(object sender, EventArgs e)
        {
        }

        private void ComboEdit_DropDownClosed(object sender, EventArgs e)
        {
            this.HideComboEditor();
        }

        /// <summary>
        /// Opens the list as soon as the combo is shown with items, so a single click on the cell
        /// shows the choices.
        /// </summary>
        private void ComboEdit_VisibleChanged(object sender, EventArgs e)
        {
            var ctrl = (ComboBox)sender;
            if (ctrl.Visible & ctrl.Items.Count > 0)
            {
                ctrl.DroppedDown = true;
            }
        }

        /// <summary>
        /// Commits ComboEdit.Text into the cell. Both DropDownClosed and Leave can call this; after
        /// the first call SelectedLSI is null, so the second only hides the combo.
        /// </summary>
        private void HideComboEditor()
        {
            ComboEdit.Visible = false;
            if (SelectedLSI != null)
            {
                SelectedLSI.Text = ComboEdit.Text;
            }

            SelectedLSI = null;
        }

        #endregion

        #region Eventos da Área de Edição de Layer

        /// <summary>
        /// MouseDown handler of listView2. TxtEditAll is set first, so the name editor opened by
        /// the following MouseUp accepts any file-name character. Only a cell with empty text,
        /// normally the colour cell, opens the colour dialog.
        /// </summary>
        private void OnActionClick(object sender, MouseEventArgs e)
        {
            TxtEditAll = true;
            ListViewItem li = listView2.GetItemAt(e.X, e.Y);

            if (li == null)
            {
                return;
            }

            ListViewItem.ListViewSubItem subli = li.GetSubItemAt(e.X, e.Y);
            if (subli == null)
            {
                return;
            }

            if (!string.IsNullOrEmpty(subli.Text))
            {
                return;
            }

            // A new dialog each time, preloaded with the cell's current colour both as the
            // selection and as the first custom colour.
            this.colorDialog1 = new ColorDialog
            {
                AllowFullOpen = true,
                FullOpen = true,
                CustomColors = (new[] { ColorTranslator.ToOle(subli.BackColor) }),
                Color = subli.BackColor
            };
            colorDialog1.ShowDialog();

            // On cancel, ColorDialog.Color keeps the initial value set above, so assigning it
            // leaves the cell's colour as it was.
            Color CorNova = colorDialog1.Color;
            subli.BackColor = CorNova;
            li.Selected = false;
        }
        /// <summary>
        /// Only the layer-name column is edited as text. Clicks on the description or colour column
        /// deselect the row, and a click on empty space clears every selection.
        /// </summary>
        private void listView2_MouseUp(object sender, MouseEventArgs e)
        {
            var info = listView2.HitTest(e.X, e.Y);
            SelectedLSI = info.SubItem;

            if (SelectedLSI == null)
            {
                LimpaSelecao();
                return;
            }

            if ((info.SubItem == info.Item.SubItems[0]) || (info.SubItem == info.Item.SubItems[2]))
            {
                info.Item.Selected = false;
                TxtEdit.Visible = false;
                // As in listView1_MouseUp, copying the cell's text makes the next HideTextEditor
                // write the same text back to that cell.
                TxtEdit.Text = info.SubItem.Text;

                return;
            }

            // Condições especiais
            int borda = 0;

            switch (listView2.BorderStyle)
            {
                case BorderStyle.FixedSingle:
                    borda = 1;
                    break;

                case BorderStyle.Fixed3D:
                    borda = 2;
                    break;
            }

            int image = 0;
            if (listView2.SmallImageList != null)
            {
                // Centres the editor in the taller rows: with the 25-pixel rows from SetHeight, it
                // moves (25 - 17) / 2 = 4 pixels down.
                image = (listView2.SmallImageList.ImageSize.Height - 17) / 2;
            }

            int sizeX = SelectedLSI.Bounds.Width - 3;
            int sizeY = SelectedLSI.Bounds.Height;


            // Form coordinates again: listView2 sits 9 pixels into gb2, and gb2 sits at 475 on the
            // form.
            int locationX = borda + listView2.Left + info.SubItem.Bounds.Left + gb2.Left + 3;
            int locationY = listView2.Top + info.SubItem.Bounds.Top + gb2.Top + 1 + image;

            if (info.SubItem == info.Item.SubItems[0])
                sizeX = listView2.Columns[0].Width;

            //Here we set the size and location of the textbox.
            TxtEdit.Location = (new Point(locationX, locationY));
            TxtEdit.Size = (new Size(sizeX, sizeY));

            //Set the TextEditor visible and in front, then select it.
            TxtEdit.Visible = true;
            TxtEdit.BringToFront();

            TxtEdit.Text = info.SubItem.Text;
            TxtEdit.Select();
            TxtEdit.SelectAll();
        }
        #endregion

        #region Eventos da área de botões

        /// <summary>
        /// Writes every row back to the registry, matching rows to LOpcoes and LLayers by their
        /// displayed description; a row whose description matches none is skipped.
        /// </summary>
        private void SalvaConfig()
        {
            if (ckbTP.Checked)
            {
                GravaRegKey(_AGKTP, "1");
            }
            else
            {
                GravaRegKey(_AGKTP, "0");
            }

            // Verifica parâmetros
            foreach (ListViewItem item in listView1.Items)
            {
                var desc = item.Text;
                var opcao = LOpcoes.Find(x => x.DESCRICAO == desc);
                if (opcao != null)
                {
                     // Labels go back to tokens and paths are converted, then numbers with a '.'
                     // get eight decimals, e.g. "4.5" is stored as "4.50000000". The mode label
                     // matches no token or path prefix, so it is stored as the translated text.
                     string valor = ConverteOpcao(item.SubItems[1].Text);
                    GravaRegKey(opcao.VARIAVEL, CasasDecimais(valor, 8));
                }
            }

            // Verifica Layers
            foreach (ListViewItem item in listView2.Items)
            {
                var desc = item.Text;
                var opcao = LLayers.Find(x => x.DESCRICAO == desc);
                if (opcao != null)
                {
                    string valor = item.SubItems[1].Text;
                    // Layer names are stored exactly as shown, with no conversion.
                    GravaRegKey(opcao.VARIAVEL, valor);

                    Color cor = item.SubItems[2].BackColor;
                    // Alpha is dropped; StrToColor reads this "R,G,B" form back, e.g. "255,127,0".
                    string strCor = cor.R.ToString() + "," + cor.G.ToString() + "," + cor.B.ToString();
                    string nomeVar = this.VariavelCor(opcao.VARIAVEL);
                    GravaRegKey(nomeVar, strCor);
                }
            }
        }

        /// <summary>
        /// Ends the whole application without calling SalvaConfig, so changes still only in the
        /// lists are not written.
        /// </summary>
        private void btnCancel_Click(object sender, EventArgs e)
        {
            System.Windows.Forms.Application.Exit();
        }

        /// <summary>
        /// Saves first, then ends the application.
        /// </summary>
        private void btnOk_Click(object sender, EventArgs e)
        {
            this.SalvaConfig();
            System.Windows.Forms.Application.Exit();
        }

        private void btnExportar_Click(object sender, EventArgs e)
        {
            // Saving first puts the values now on screen into the registry before the export runs.
            this.SalvaConfig();
            var CHK = Import_Export.ExportProfile();
            // A null result returns with no message; true and false choose the success or failure
            // box.
            if (CHK == null)
                return;

            if (CHK == true)
            {
                MessageBox.Show(I18n.TXT("@Cfg_EXPORTAR_SUCESSO"), I18n.TXT("@Cfg_EXPORTAR_TITULO"), MessageBoxButtons.OK, MessageBoxIcon.None,
                    MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly);
            }
            else
            {
                MessageBox.Show(I18n.TXT("@Cfg_EXPORTAR_FALHA"), I18n.TXT("@Cfg_EXPORTAR_TITULO"), MessageBoxButtons.OK, MessageBoxIcon.Stop,
                    MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly);
            }

        }

        private void btnImportar_Click(object sender, EventArgs e)
        {
            var CHK = Import_Export.ImportProfile();
            if (CHK == null)
                return;

            if (CHK == true)
            {
                // On success, both lists are rebuilt from the registry so they show the imported
                // values.
                PreencheLViewConfiguracoes();
                PreencheLViewLayers();

                this.Update();

                MessageBox.Show(I18n.TXT("@Cfg_IMPORTAR_SUCESSO"), I18n.TXT("@Cfg_IMPORTAR_TITULO"), MessageBoxButtons.OK, MessageBoxIcon.None,
                    MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly);
            }
            else
            {
                MessageBox.Show(I18n.TXT("@Cfg_IMPORTAR_FALHA"), I18n.TXT("@Cfg_IMPORTAR_TITULO"), MessageBoxButtons.OK, MessageBoxIcon.Stop,
                    MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly);
            }
        }

        /// <summary>
        /// Checked runs AutomaticUpdates(1) and unchecked runs AutomaticUpdates(0). This also fires
        /// when AutomaticUpdates(2), called from the constructor, changes Checked.
        /// </summary>
        private void ckbUpdates_CheckedChanged(object sender, EventArgs e)
        {
            var chk = (CheckBox)sender;
            if (chk.Checked)
                this.AutomaticUpdates(1);
            else
                this.AutomaticUpdates(0);
        }
        #endregion
    }
}

/*
 * Builds the import form's tree from data read by an ADAPT reader and extracts the checked VERION
 * items into feature sets. Each Populate method creates an ADAPT for the chosen folder, runs
 * ImportStream(0), and passes its _CardContents to PreencheNodes, which lays out client, farm and
 * field nodes. The reader is kept in _impInstance. When a field node still holds only the
 * _charTemp child, FieldNodeExpandAdapt asks that same reader for the field's contents and lists
 * them as children. ReadVERION imports the checked children of expanded top-level nodes, colours
 * each node by its result and can also save each one as a shapefile.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using AGK_Translation_Loader;
using GarraTix.Models;
using Teltano.GeoAPI;
using Teltano.Shapefile;

namespace GarraTix
{
    public partial class IMPORT : Form
    {
        private void PreencheNodes(List<ADAPT.IDS> cardContents)
        {
            // Records are grouped by the client and farm IDs, but nodes are looked up by display
            // name below. Two groups whose client or farm names match therefore share one node.
            var arquivos = cardContents.GroupBy(x => new { x.CLIENTE_ID, x.FAZENDA_ID }).ToList();

            foreach (var item in arquivos)
            {
                // Cliente
                TreeNode nodeClient;
                // Every record in a group has the same client and farm IDs, so the first record
                // supplies the names. A null name falls back to a localized generic label.
                string nodeName = item.ToList()[0].CLIENTE_NOME ?? I18n.TXT(@"@Adapt_CLIENTE");
                // Nodes are added with the name as both key and text, so Find by key with
                // searchAllChildren false reuses an existing node at this level only.
                var arrFound = tree.Nodes.Find(nodeName, false);
                if (arrFound.Length == 0)
                    nodeClient = tree.Nodes.Add(nodeName, nodeName);
                else
                    nodeClient = arrFound[0];

                // Fazenda
                TreeNode nodeFazenda;
                nodeName = item.ToList()[0].FAZENDA_NOME ?? I18n.TXT(@"@Adapt_FAZENDA");
                arrFound = nodeClient.Nodes.Find(nodeName, false);
                if (arrFound.Length == 0)
                    nodeFazenda = nodeClient.Nodes.Add(nodeName, nodeName);
                else
                    nodeFazenda = arrFound[0];
                nodeClient.Expand();

                // Talhao
                foreach (var itemTalhao in item.ToList())
                {
                    TreeNode nodeTalhao;
                    // Unlike clients and farms, a field name that already exists under the farm is
                    // not reused, because each record must keep its own Tag.
                    nodeName = itemTalhao.TALHAO_NOME ?? I18n.TXT(@"@Adapt_TALHAO");
                    arrFound = nodeFazenda.Nodes.Find(nodeName, false);
                    if (arrFound.Length == 0)
                        nodeTalhao = nodeFazenda.Nodes.Add(nodeName, nodeName);
                    else
                    {
                        var nodeNameAux = nodeName;
                        int i = 1;
                        // This finds the first free suffix. If "North" and "North 1" are taken,
                        // the loop tries "North 1" and then settles on "North 2".
                        while (nodeFazenda.Nodes.ContainsKey(nodeNameAux))
                            nodeNameAux = $"{nodeName} {i++}";
                        nodeTalhao = nodeFazenda.Nodes.Add(nodeNameAux, nodeNameAux);
                    }

                    nodeFazenda.Expand();
                    // The field node's Tag carries its IDS for FieldNodeExpandAdapt. When two
                    // fields in a farm share a name, the later one gets its own node with a
                    // numbered name.
                    nodeTalhao.Tag = itemTalhao;
                }
            }
        }
        private void FieldNodeExpandAdapt(TreeViewCancelEventArgs e)
        {
            try
            {
                Cursor = Cursors.WaitCursor;
                this.lbStatus.Text = I18n.TXT(@"@Adapt_lbStatus_Analisar") + @"...";
                statusStrip.Update();
                // Only field nodes (level 2: client, farm, field) have an IDS Tag to read. Any
                // other level returns here.
                if (e.Node.Level != 2)
                    return;

                // Checa se o Nó já foi expandido antes
                if (e.Node.Nodes[0].Text != _charTemp)
                    return;

                // This relies on a Populate method having stored an ADAPT in _impInstance. Any
                // other type throws, and the catch below reports it in the status label.
                ADAPT adm = (ADAPT)_impInstance;
                ADAPT.IDS objIdentifier = (ADAPT.IDS)e.Node.Tag;

                // The Tag object itself is passed in, and LIMITES, GUIDANCES, FLAGS and OPERACOES
                // are read from it afterwards.
                adm.ListFieldContents(objIdentifier);

                // Clearing removes the placeholder, so the check above returns early on any later
                // expansion.
                e.Node.Nodes.Clear();
                
                // A field gets at most one boundary entry. Its name comes from ADAPT.NomeAmigavel
                // and is suffixed only if a child with that key already exists.
                if (objIdentifier.LIMITES != null)
                {
                    string nodeName = ADAPT.NomeAmigavel(@"Boundary");
                    var nodeNameAux = nodeName;
                    int i = 1;
                    while (e.Node.Nodes.ContainsKey(nodeNameAux))
                        nodeNameAux = $"{nodeName} {i++}";
                    e.Node.Nodes.Add(nodeNameAux, nodeNameAux);
                }
                if (objIdentifier.GUIDANCES != null)
                {
                    // GuidanceLine
                    foreach (var item in objIdentifier.GUIDANCES)
                    {
                        string nodeName = $"({item.TIPO}) {item.NOME}";
                        var nodeNameAux = nodeName;
                        int i = 1;
                        while (e.Node.Nodes.ContainsKey(nodeNameAux))
                            nodeNameAux = $"{nodeName} {i++}";
                        e.Node.Nodes.Add(nodeNameAux, nodeNameAux);
                    }
                }
                if (objIdentifier.FLAGS != null)
                {
                    // Flag
                    foreach (var item in objIdentifier.FLAGS)
                    {
                        string nodeName = item.NOME_TELA;
                        var nodeNameAux = nodeName;
                        int i = 1;
                        while (e.Node.Nodes.ContainsKey(nodeNameAux))
                            nodeNameAux = $"{nodeName} {i++}";
                        e.Node.Nodes.Add(nodeNameAux, nodeNameAux);
                    }
                }
                if (objIdentifier.OPERACOES != null)
                {
                    // OperacaoCampo
                    foreach (var item in objIdentifier.OPERACOES)
                    {
                        string nodeName = string.Empty;
                        // A PONTOS value of -1 means no count is shown. Otherwise the count is
                        // formatted with the N0 format and current culture, so 12500 becomes "Op
                        // (12,500 pts)" in an English culture.
                        if (item.PONTOS != -1)
                        {
                            var pontos = $"{item.PONTOS:N0}";
                            nodeName = item.NOME_TELA + @"   (" + pontos + @" pts)";
                        }
                        else
                            nodeName = item.NOME_TELA;

                        var nodeNameAux = nodeName;
                        int i = 1;
                        while (e.Node.Nodes.ContainsKey(nodeNameAux))
                            nodeNameAux = $"{nodeName} {i++}";
                        e.Node.Nodes.Add(nodeNameAux, nodeNameAux);
                    }
                }
            }
            catch (Exception ex)
            {
                // On any failure the message stays in the status label instead of being cleared,
                // and the cursor is restored.
                this.lbStatus.Text = ex.Message;
                Cursor = Cursors.Default;
                return;
            }
            this.lbStatus.Text = "";
            Cursor = Cursors.Default;
        }
        private void PopulateCN1_ADAPT(string selectedFolder)
        {
            ADAPT adm = new ADAPT(selectedFolder, EPSG_PROJ);

            // The folder is checked before anything is loaded. An invalid folder only sets the
            // status text and leaves the tree unchanged.
            if (adm.IsCN1Folder(selectedFolder))
            {
                adm.CarregaPlugins();

                tree.Enabled = true;
                this.lbStatus.Text = I18n.TXT(@"@Adapt_lbStatus_Analisar") + @"...";
                statusStrip.Update();
                // The tree is filled only if this import produced card contents. Otherwise it
                // stays enabled but gets no new nodes.
                adm.ImportStream(0);

                if (adm._CardContents.Count > 0)
                {
                    PreencheNodes(adm._CardContents);
                    LimpaNodesVazios(tree);

                    AddTempNode();
                    // The reader is kept so that FieldNodeExpandAdapt can fetch field contents
                    // from it later.
                    _impInstance = adm;
                    tree.ExpandAll();
                    tree.Nodes[0].EnsureVisible();
                }
            }
            else
            {
                this.lbStatus.Text = I18n.TXT(@"@InvalidFolder");
                statusStrip.Update();
            }
        }
        private void PopulateISOXML(string selectedFolder)
        {
            ADAPT adm = new ADAPT(selectedFolder, EPSG_PROJ);

            // This follows the same steps as PopulateCN1_ADAPT, but checks the folder with
            // IsISOFolder.
            if (adm.IsISOFolder(selectedFolder))
            {
                adm.CarregaPlugins();

                tree.Enabled = true;
                this.lbStatus.Text = I18n.TXT(@"@Adapt_lbStatus_Analisar") + @"...";
                statusStrip.Update();
                adm.ImportStream(0);

                if (adm._CardContents.Count > 0)
                {
                    PreencheNodes(adm._CardContents);
                    LimpaNodesVazios(tree);

                    AddTempNode();
                    _impInstance = adm;
                    tree.ExpandAll();
                    tree.Nodes[0].EnsureVisible();
                }
            }
            else
            {
                this.lbStatus.Text = I18n.TXT(@"@InvalidFolder");
                statusStrip.Update();
            }
        }
        private void PopulatePP(string selectedFolder)
        {
            // Unlike the other Populate methods, no folder check is made. The plugin format is set
            // before CarregaPlugins loads the plugins.
            ADAPT adm = new ADAPT(selectedFolder, EPSG_PROJ);
            
            adm._tipoGS = ADAPT.PluginFormat.Precision_Planting;
            adm.CarregaPlugins();

            tree.Enabled = true;
            this.lbStatus.Text = I18n.TXT(@"@Adapt_lbStatus_Analisar") + @"...";
            statusStrip.Update();

            // The reader's own selectedFolder is saved here and restored after the loop. Inside
            // the loop it points at one temporary folder at a time.
            string pseudoFolder = adm.selectedFolder;
            // Files with the .2020 extension are found in the selected folder and all of its
            // subfolders.
            string[] extracts = Directory.GetFiles(selectedFolder, @"*.2020",
            SearchOption.AllDirectories);
            for (int i = 0; i < extracts.Length; i++)
            {
                // Each file gets a new GUID-named temporary folder holding only that file, so each
                // ImportStream(0) call reads exactly one of them.
                string tempFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
                Directory.CreateDirectory(tempFolder);
                var tempFile = Path.Combine(tempFolder, new FileInfo(extracts[i]).Name);
                File.Copy(extracts[i], tempFile);

                adm.selectedFolder = tempFolder;
                adm.ImportStream(0);

                try
                {
                    // Cleanup errors are ignored, so a file that cannot be deleted does not stop
                    // the remaining imports.
                    File.Delete(tempFile);
                    Directory.Delete(tempFolder);
                }
                catch
                {
                }
            }

            adm.selectedFolder = pseudoFolder;

            // _CardContents is checked only once, after every file has been imported.
            if (adm._CardContents.Count > 0)
            {
                PreencheNodes(adm._CardContents);
                LimpaNodesVazios(tree);

                AddTempNode();
                _impInstance = adm;
                tree.ExpandAll();
                tree.Nodes[0].EnsureVisible();
            }
        }
        private void ReadVERION(List<Featureset> LFS)
        {
            // Without a valid licence, the licence provider's exception is thrown before any node
            // is read.
            if (!GarraTix.Licensing.authorized)
            {
                throw Teltano.Licensing.LicenseProvider.exception;
            }

            // The form's current options are copied into VERION's static fields before any import
            // runs.
            VERION.ckbAtts = ckbAtts.Checked;
            VERION._percent = _percent;
            VERION._fator = _fator;
            var enumerator = tree.Nodes.GetEnumerator();
            while (enumerator.MoveNext())
            {
                // Only expanded top-level nodes are walked, and only their direct children.
                // Checked items under a collapsed node are skipped.
                if (enumerator.Current is TreeNode tn && tn.IsExpanded)
                {
                    foreach (var item in tn.Nodes)
                    {
                        if (item is TreeNode nodeItem)
                        {
                            if (nodeItem.Checked)
                            {
                                this.lbStatus.Text = I18n.TXT(@"@Adapt_lbStatus_Extrair") + @": " + nodeItem.Text + @"...";
                                statusStrip.Update();
                                // Node colour changes go through Invoke so that they run on the
                                // thread that owns the tree. Green marks the item being processed.
                                this.tree.Invoke((Action)delegate
                                {
                                    nodeItem.ForeColor = Color.Green;
                                    tree.Update();
                                });

                                (bool, Featureset, int) fs = VERION.ImportVerion(nodeItem.Name, EPSG_PROJ);
                                var fsAux = fs.Item2;
                                var projetadoAux = fs.Item3;
                                // The returned EPSG code replaces EPSG_PROJ, so the next item is
                                // imported with it. The tuple's bool is not used.
                                EPSG_PROJ = projetadoAux;

                                if (fsAux.Features.Count > 0)
                                {
                                    this.tree.Invoke((Action)delegate
                                    {
                                        // After a successful import the item is unchecked and
                                        // turned blue.
                                        nodeItem.Checked = false;
                                        nodeItem.ForeColor = Color.Blue;
                                        tree.Update();
                                    });
                                    LFS.Add(fsAux);

                                    if (ckbGenerateSHP.Checked || _convert2shp)
                                    {
                                        string path = Utils._DataFolder;
                                        // The shapefile name joins the item's parent folder name
                                        // and file name, so ".../Field7/log.vrn" becomes
                                        // "Field7_log.shp" in Utils._DataFolder.
                                        string name = new DirectoryInfo(nodeItem.Name).Parent.Name + @"_" + Path.GetFileNameWithoutExtension(nodeItem.Name);
                                        name = Teltano.IO.IO.RemoveInvalidFilenameChars(name);
                                        name = Path.Combine(path, name + @".shp");
                                        this.lbStatus.Text = I18n.TXT(@"@Adapt_GRAVANDO") + @":" + "\n" + new FileInfo(name).Name;
                                        statusStrip.Update();
                                        try
                                        {
                                            if (!Directory.Exists(path))
                                                Directory.CreateDirectory(path);

                                            // The shapefile is written with code 4326 regardless
                                            // of EPSG_PROJ.
                                            Writer.SaveAsSHP(fsAux, name, 4326);
                                            // _convertSucess becomes true after the first
                                            // shapefile written and is never reset here.
                                            if (!_convertSucess) _convertSucess = true;
                                        }
                                        catch (Exception e)
                                        {
                                            // A write failure is reported for this item only, and
                                            // the loop goes on to the next one.
                                            ShowWriteError(nodeItem, e);
                                        }
                                    }
                                }
                                else
                                {
                                    // An import with no features sets _anyEmpty and marks the item
                                    // red. The item stays checked.
                                    _anyEmpty = true;
                                    this.tree.Invoke((Action)delegate
                                    {
                                        nodeItem.ForeColor = Color.Red;
                                        tree.Update();
                                    });
                                    this.lbStatus.Text = I18n.TXT(@"@Adapt_lbStatus_Vazio");
                                    statusStrip.Update();
                                }
                            }
                        }

                    }
                }
            }

        }

        /// <summary>
        /// A shapefile that could not be written: its item turns red and the error is shown in the
        /// status line and a message box.
        /// </summary>
        private void ShowWriteError(TreeNode nodeItem, Exception e)
        {
            tree.Invoke((Action)(() => { nodeItem.ForeColor = Color.Red; tree.Update(); }));
            lbStatus.Text = e.Message;
            statusStrip.Update();
            // The message box is modal, so a caller looping over items waits here until the user
            // closes it.
            MessageBox.Show(e.Message);
        }

        #region Windows Form Designer generated code


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Designer components are released only when disposing is true, not from a finalizer.
            if (disposing && (components != null)) { components.Dispose(); }
            base.Dispose(disposing);
        }

        #endregion
    }
}

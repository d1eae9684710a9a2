/*
 * Builds and reads the IMPORT form's four-level tree of client, farm, field and item nodes for
 * three sources: BRIMETO_AG, CNH and ADAPT. A source object sits in _impInstance (PopulateCN1
 * stores it for CNH), and the matching Read method casts it back, so a read must follow a
 * population of the same source. Each Read walks every checked leaf, calls that source's
 * ExtraiDados, adds results with features to the caller's list and, when shapefile output is on,
 * writes one .shp per leaf into Utils._DataFolder. The leaf colours and the shared _anyEmpty and
 * _convertSucess flags report the outcome.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using GarraTix.Models;
using AGK_Translation_Loader;
using Teltano.GeoAPI;
using Teltano.IO;
using Teltano.Shapefile;
using Teltano.BRIMETO.AgAPI.Models;
using Teltano.Utils;
using static GarraTix.Models.ADAPT;
using static GarraTix.Models.CNH;

namespace GarraTix
{
    public partial class IMPORT : Form
    {
        #region ReadEvents

        /// <summary>
        /// Handles expansion of a BRIMETO_AG tree node. Only a level-2 node whose first child still
        /// has the _charTemp text is filled. Its children are cleared and rebuilt from the Field in
        /// its Tag by PopulateBrimetoAgFieldContents, so a later expansion passes the check only if
        /// that text shows up again. Any exception ends the method with its message left in the
        /// status label and the cursor restored. On success the label is cleared.
        /// </summary>
        private void FieldNodeExpandBrimetoAg(TreeViewCancelEventArgs e)
        {
            try
            {
                if (e.Node.Level != 2) return;
                if (e.Node.Nodes[0].Text != _charTemp) return;

                // Called with the landmarks checkbox state before the Tag cast and the clearing,
                // so a throw here leaves the node's children untouched.
                GetBrimetoAgContents(ckbLandmarks.Checked);

                Field dataField = (Field)e.Node.Tag;
                // Clearing removes the _charTemp child before the real contents are added.
                e.Node.Nodes.Clear();

                Cursor = Cursors.WaitCursor;
                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Analisar") + ": " + e.Node.FullPath + "...";

                PopulateBrimetoAgFieldContents(dataField, e.Node);
            }
            catch (Exception ex)
            {
                lbStatus.Text = ex.Message;
                Cursor = Cursors.Default;
                return;
            }

            lbStatus.Text = "";
            Cursor = Cursors.Default;
        }

        /// <summary>
        /// Extracts every checked leaf of the BRIMETO_AG tree, and _impInstance must hold a
        /// BRIMETO_AG or the cast throws. The leaf's Tag, its text and the texts of its three
        /// ancestors are passed to ExtraiDados. Green marks the leaf being read. Blue with the
        /// check removed marks a success, so a second run only retries leaves that are still
        /// checked. Red marks a failed or empty result and sets _anyEmpty.
        /// </summary>
        private void ReadBrimetoAgItems(List<Featureset> LFS)
        {
            BRIMETO_AG brimeTo_AG = (BRIMETO_AG)_impInstance;

            foreach (TreeNode cntNodeItem in tree.Nodes)
            {
                foreach (TreeNode cntNode in cntNodeItem.Nodes)
                {
                    foreach (TreeNode culNode in cntNode.Nodes)
                    {
                        foreach (TreeNode nodeItem in culNode.Nodes)
                        {
                            if (!nodeItem.Checked)
                                continue;

                            object dataField = nodeItem.Tag;

                            // statusStrip.Update repaints at once, so the text shows while the
                            // loop keeps the form busy.
                            lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Extrair") + ": " + nodeItem.Text + "...";
                            statusStrip.Update();
                            // Invoke runs the colour change on the tree's thread and waits for it
                            // to finish before extraction starts.
                            tree.Invoke(new Action(() =>
                            {
                                nodeItem.ForeColor = Color.Green;
                                tree.Update();
                            }));

                            var (success, GS) = brimeTo_AG.ExtraiDados(dataField, nodeItem.Text, cntNodeItem.Text, cntNode.Text, culNode.Text);
                            // A result counts only when success is true and it holds at least one
                            // feature; anything else takes the red branch.
                            if (success & GS.Features.Count > 0)
                            {
                                GS.Features.AddMissingFields();
                                tree.Invoke(new Action(() => { nodeItem.Checked = false; nodeItem.ForeColor = Color.Blue; tree.Update(); }));

                                LFS.Add(GS);

                                // A shapefile is written when the checkbox is ticked or
                                // _convert2shp is set; the result has already been added to LFS
                                // either way.
                                if (ckbGenerateSHP.Checked || _convert2shp)
                                {
                                    string dataFolder = Utils._DataFolder;
                                    // Example: leaf Plantio under client A, farm B and field C
                                    // gives Plantio_[A]-[B]-[C] before invalid filename characters
                                    // are removed, then Plantio_[A]-[B]-[C].shp.
                                    string title = nodeItem.Text + "_[" + cntNodeItem.Text + "]-[" + cntNode.Text + "]-[" + culNode.Text + "]";
                                    title = IO.RemoveInvalidFilenameChars(title);

                                    string shpPath = Path.Combine(dataFolder, title + ".shp");

                                    lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + ":\n" + new FileInfo(shpPath).Name;
                                    statusStrip.Update();

                                    try
                                    {
                                        if (!Directory.Exists(dataFolder))
                                            Directory.CreateDirectory(dataFolder);

                                        // Saved with EPSG 4326. A failed save marks the item red and
                                        // is shown; extraction goes on, and _convertSucess is set only
                                        // after at least one file is written.
                                        Writer.SaveAsSHP(GS, shpPath, 4326);
                                        if (!_convertSucess) _convertSucess = true;
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowWriteError(nodeItem, ex);
                                    }
                                }
                            }
                            else
                            {
                                _anyEmpty = true;
                                tree.Invoke(new Action(() => { nodeItem.ForeColor = Color.Red; tree.Update(); }));
                                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Vazio");
                                statusStrip.Update();
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Loads the CNH data found in selectedFolder, projected with EPSG_PROJ, and fills the tree
        /// from its two CN1_OBJ lists. InstanciaCartao must return true before AnalisaCartao runs;
        /// otherwise only the invalid-folder status is shown. _impInstance is replaced only when
        /// the tree has a root node, so the instance kept for ReadCN1 is one that produced nodes.
        /// The tree is not cleared here, so root nodes already present also count toward that
        /// check. When no nodes exist, the message goes to both the status label and a message box.
        /// </summary>
        private void PopulateCN1(string selectedFolder)
        {
            var CN1 = new CNH(selectedFolder, EPSG_PROJ);

            if (CN1.InstanciaCartao())
            {
                CN1.AnalisaCartao();

                PreencheNodes(CN1.LCFTG, CN1.LCFTT);

                if (tree.Nodes.Count > 0)
                {
                    _impInstance = CN1;

                    // ExpandAll followed by EnsureVisible on the first root scrolls the fully
                    // opened tree back to its top.
                    tree.ExpandAll();
                    tree.Nodes[0].EnsureVisible();
                }
                else
                {
                    string msg = I18n.TXT("@CONVERTER_MSG_CVT2");
                    lbStatus.Text = msg;
                    statusStrip.Update();
                    MessageBox.Show(msg);
                }
            }
            else
            {
                lbStatus.Text = I18n.TXT("@InvalidFolder");
                statusStrip.Update();
            }
        }

        /// <summary>
        /// Extracts every checked CNH leaf with the same colour, LFS and shapefile handling as
        /// ReadBrimetoAgItems. Each leaf's Tag must be a CN1_OBJ, as PreencheNodes sets it. The
        /// output name uses that object's client, farm and field names instead of the ancestor node
        /// texts.
        /// </summary>
        private void ReadCN1(List<Featureset> LFS)
        {
            CNH CN1 = (CNH)_impInstance;

            // These four options are assigned through the CNH type, so every CNH instance shares
            // them, and they must be set before the first ExtraiDados call.
            CNH.WORKSTATUS = ckbWorkStatus.Checked;
            CNH.ckbAtts = ckbAtts.Checked;
            CNH._percent = _percent;
            CNH._fator = _fator;

            foreach (TreeNode cntNodeItem in tree.Nodes)
            {
                foreach (TreeNode cntNode in cntNodeItem.Nodes)
                {
                    foreach (TreeNode culNode in cntNode.Nodes)
                    {
                        foreach (TreeNode nodeItem in culNode.Nodes)
                        {
                            if (!nodeItem.Checked)
                                continue;

                            var dataField = (CN1_OBJ)nodeItem.Tag;
                            lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Extrair") + ": " + dataField.TALHAO_NOME + " - " + nodeItem.Text + "...";
                            statusStrip.Update();
                            tree.Invoke(new Action(() =>
                            {
                                nodeItem.ForeColor = Color.Green;
                                tree.Update();
                            }));

                            // Only the leaf's CN1_OBJ and text are passed, because the CN1_OBJ
                            // itself carries the client, farm and field it belongs to.
                            var (success, GS) = CN1.ExtraiDados(dataField, nodeItem.Text);
                            if (success & GS.Features.Count > 0)
                            {
                                GS.Features.AddMissingFields();
                                tree.Invoke(new Action(() => { nodeItem.Checked = false; nodeItem.ForeColor = Color.Blue; tree.Update(); }));

                                LFS.Add(GS);

                                if (ckbGenerateSHP.Checked || _convert2shp)
                                {
                                    string dataFolder = Utils._DataFolder;
                                    string title = nodeItem.Text + "_[" + dataField.CLIENTE_NOME + "]-[" + dataField.FAZENDA_NOME + "]-[" + dataField.TALHAO_NOME + "]";
                                    title = IO.RemoveInvalidFilenameChars(title);

                                    string shpPath = Path.Combine(dataFolder, title + ".shp");

                                    lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + ":\n" + new FileInfo(shpPath).Name;
                                    statusStrip.Update();

                                    try
                                    {
                                        if (!Directory.Exists(dataFolder))
                                            Directory.CreateDirectory(dataFolder);

                                        Writer.SaveAsSHP(GS, shpPath, 4326);
                                        if (!_convertSucess) _convertSucess = true;
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowWriteError(nodeItem, ex);
                                    }
                                }
                            }
                            else
                            {
                                _anyEmpty = true;
                                tree.Invoke(new Action(() => { nodeItem.ForeColor = Color.Red; tree.Update(); }));
                                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Vazio");
                                statusStrip.Update();
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds client, farm, field and object nodes from two CN1_OBJ lists. The first list
        /// always adds new nodes. The second reuses a node found by key at each level and replaces
        /// a null name with a localized default, so its items merge under matching branches. Each
        /// object node keeps the first CN1_OBJ of its group in Tag, which is what ReadCN1 reads.
        /// </summary>
        private void PreencheNodes(List<CN1_OBJ> LCFTG, List<CN1_OBJ> LCFTT)
        {
            // Clients, and farms within each client, are sorted by name. Each node uses the name
            // as both key and text, and the second pass looks nodes up by that key.
            foreach (var csGrp in LCFTG.GroupBy(x => x.CLIENTE_NOME).OrderBy(x => x.Key).ToList())
            {

                var nodeC = tree.Nodes.Add(csGrp.Key, csGrp.Key);

                foreach (var caGrp in csGrp.GroupBy(x => x.FAZENDA_NOME).OrderBy(x => x.Key).ToList())
                {

                    var nodeCA = nodeC.Nodes.Add(caGrp.Key, caGrp.Key);

                    // Sorting before GroupBy keeps fields in name order, because GroupBy keeps
                    // keys in the order they first appear.
                    foreach (var clGrp in caGrp.OrderBy(x => x.TALHAO_NOME).ToList().GroupBy(x => x.TALHAO_NOME).ToList())
                    {

                        var nodeCL = nodeCA.Nodes.Add(clGrp.Key, clGrp.Key);

                        // Objects keep their source order, and several CN1_OBJ entries with the
                        // same OBJ_NOME collapse into one node.
                        foreach (var granja in clGrp.GroupBy(x => x.OBJ_NOME).ToList())
                        {
                            var tipoGranja = granja.FirstOrDefault().TIPO;

                            TreeNode nodeG;
                            // The TIPO of the group's first item decides the label. Boundary and
                            // obstacle objects show only their localized type in brackets. Every
                            // other type shows the type in brackets followed by the object name.
                            if (tipoGranja == I18n.TXT("@BOUNDARIES") | tipoGranja == I18n.TXT("@OBSTACLES"))
                                nodeG = nodeCL.Nodes.Add(granja.Key, $"({tipoGranja})");
                            else
                                nodeG = nodeCL.Nodes.Add(granja.Key, $"({tipoGranja}) " + granja.Key);

                            nodeG.Tag = granja.ToList()[0];
                        }
                    }
                }
            }




            foreach (var csGrp in LCFTT.GroupBy(x => x.CLIENTE_NOME).OrderBy(x => x.Key))
            {
                TreeNode nodeC;
                // A null client name groups under the localized default, which is also the key
                // used for Find and Add. The farm and field levels below do the same.
                string csKey = csGrp.Key ?? I18n.TXT("@Adapt_CLIENTE");
                TreeNode[] nodeEs;

                // Find searches direct children only, so an item merges into a first-pass branch
                // only when its client, farm and field names all match at their own levels.
                nodeEs = tree.Nodes.Find(csKey, false);
                if (nodeEs.Length == 0)
                    nodeC = tree.Nodes.Add(csKey, csKey);
                else
                    nodeC = nodeEs[0];

                foreach (var caGrp in csGrp.GroupBy(x => x.FAZENDA_NOME).OrderBy(x => x.Key))
                {
                    TreeNode nodeCA;
                    string caKey = caGrp.Key ?? I18n.TXT("@Adapt_FAZENDA");

                    nodeEs = nodeC.Nodes.Find(caKey, false);
                    if (nodeEs.Length == 0)
                        nodeCA = nodeC.Nodes.Add(caKey, caKey);
                    else
                        nodeCA = nodeEs[0];

                    foreach (var clGrp in caGrp.OrderBy(x => x.TALHAO_NOME).GroupBy(x => x.TALHAO_NOME))
                    {
                        TreeNode nodeCL;
                        string clKey = clGrp.Key ?? I18n.TXT("@Adapt_TALHAO");

                        nodeEs = nodeCA.Nodes.Find(clKey, false);
                        if (nodeEs.Length == 0)
                            nodeCL = nodeCA.Nodes.Add(clKey, clKey);
                        else
                            nodeCL = nodeEs[0];

                        // The farm node is expanded again for each field processed under it.
                        nodeCA.Expand();

                        // Objects here are added in descending name order, for example P2 before
                        // P1. Every label includes the name, with no special case for boundaries
                        // or obstacles.
                        foreach (var granja in clGrp.OrderByDescending(x => x.OBJ_NOME).GroupBy(x => x.OBJ_NOME))
                        {
                            var tipoGranja = granja.FirstOrDefault().TIPO;
                            TreeNode newNG = nodeCL.Nodes.Add(granja.Key, $"({tipoGranja}) " + granja.Key);
                            newNG.Tag = granja.ToList()[0];
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Extracts every checked ADAPT leaf with the same colour, LFS and shapefile handling as
        /// the other readers. Here the data key is the IDS in the field node's Tag, so the field
        /// node, not the leaf, must carry an IDS. The leaf text then selects what ExtraiDados reads
        /// for that field.
        /// </summary>
        private void ReadAdapt(List<Featureset> LFS)
        {
            ADAPT ADAPT = (ADAPT)_impInstance;

            // The four options are set before the loop, so every extraction in this run uses the
            // same values.
            ADAPT.WORKSTATUS = ckbWorkStatus.Checked;
            ADAPT.ckbAtts = ckbAtts.Checked;
            ADAPT._percent = _percent;
            ADAPT._fator = _fator;

            foreach (TreeNode cntNodeItem in tree.Nodes)
            {
                foreach (TreeNode cntNode in cntNodeItem.Nodes)
                {
                    foreach (TreeNode culNode in cntNode.Nodes)
                    {
                        foreach (TreeNode nodeItem in culNode.Nodes)
                        {
                            if (!nodeItem.Checked)
                                continue;

                            IDS ids = (IDS)culNode.Tag;
                            lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Extrair") + ": " + ids.TALHAO_NOME + " - " + nodeItem.Text + "...";
                            statusStrip.Update();
                            tree.Invoke(new Action(() =>
                            {
                                nodeItem.ForeColor = Color.Green;
                                tree.Update();
                            }));

                            var (success, GS) = ADAPT.ExtraiDados(ids, nodeItem.Text);
                            if (success & GS.Features.Count > 0)
                            {
                                GS.Features.AddMissingFields();
                                tree.Invoke(new Action(() => { nodeItem.Checked = false; nodeItem.ForeColor = Color.Blue; tree.Update(); }));

                                LFS.Add(GS);
                                // Shows valid points against the total, with group separators from
                                // the current culture. Example: 1200 imported with 50 invalid out
                                // of 1500 gives 1,150 de 1,500 followed by the success text. When
                                // a shapefile is written, the saving message replaces this text
                                // right after.
                                lbStatus.Text = $"{(ADAPT._qtPontosImportados - ADAPT._qtPtsInvalidos):N0} de {ADAPT._qtPontosTotal:N0} " + I18n.TXT("@Adapt_SUCESSO") + "!!";
                                statusStrip.Update();

                                if (ckbGenerateSHP.Checked || _convert2shp)
                                {
                                    string dataFolder = Utils._DataFolder;
                                    // Two checked leaves whose text and IDS names give the same
                                    // title after cleanup end up with the same output path.
                                    string title = nodeItem.Text + "_[" + ids.CLIENTE_NOME + "]-[" + ids.FAZENDA_NOME + "]-[" + ids.TALHAO_NOME + "]";
                                    title = IO.RemoveInvalidFilenameChars(title);

                                    string shpPath = Path.Combine(dataFolder, title + ".shp");
                                    lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + ":\n" + new FileInfo(shpPath).Name;
                                    statusStrip.Update();

                                    try
                                    {
                                        if (!Directory.Exists(dataFolder))
                                            Directory.CreateDirectory(dataFolder);

                                        Writer.SaveAsSHP(GS, shpPath, 4326);
                                        if (!_convertSucess) _convertSucess = true;
                                    }
                                    catch (Exception ex)
                                    {
                                        ShowWriteError(nodeItem, ex);
                                    }
                                }
                            }
                            else
                            {
                                _anyEmpty = true;
                                tree.Invoke(new Action(() => { nodeItem.ForeColor = Color.Red; tree.Update(); }));
                                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Vazio");
                                statusStrip.Update();
                            }
                        }
                    }
                }
            }
        }

        #endregion ReadEvent
    }
}

/*
 * Lets the user pick a folder, list its matching files in a check-box tree and choose which to
 * import, then reads the checked entries into featuresets and hands them back as the dialog
 * result. Choosing a folder maps long paths to a drive letter and fills the tree. Checking a node
 * cascades the check down to expanded descendants. The OK button picks a reader from the selected
 * brand and the loaded model instance. Shapefile reading shares flags with the OK handler: the
 * coordinate-system flags and `_anyEmpty` are reset there and decide whether the dialog returns
 * its featuresets.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;
using AGK_Translation_Loader;
using Teltano.Utils;

namespace GarraTix
{
    public partial class IMPORT : Form
    {
        private void ExpandCollapsePanel(bool Expand)
        {
            // The `Panel2Collapsed` guards make repeated calls with the same argument do nothing,
            // so the form is never resized twice in the same direction.
            if (Expand)
            {
                if (splitContainer1.Panel2Collapsed)
                {
                    // When expanding, the form is resized before the panel is shown; when
                    // collapsing, the panel is hidden first and the form shrinks after it.
                    this.ResizeForm(true);
                    splitContainer1.Panel2Collapsed = false;
                    this.btnExpand.Text = "<";
                }
            }
            else
            {
                if (!splitContainer1.Panel2Collapsed)
                {
                    splitContainer1.Panel2Collapsed = true;
                    this.ResizeForm(false);
                    this.btnExpand.Text = ">";
                }
            }
        }

        private void tree_NodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            // Detect whether the label was clicked and take appropriate action.
            if (tree.HitTest(e.X, e.Y).Location == TreeViewHitTestLocations.Label)
            {
                // A click on the label toggles the check box, so the whole label works as the hit
                // area. The cascade is then run as for a ByMouse action, so it applies as well.
                e.Node.Checked = !(e.Node.Checked);
                // Setting `Checked` from code raises `AfterCheck` with an Unknown action, which
                // `tree_AfterCheck` ignores, so the handler is called here by hand with ByMouse to
                // get the cascade.
                tree_AfterCheck(tree, new TreeViewEventArgs(e.Node, TreeViewAction.ByMouse));
            }
        }

        private void tree_AfterCheck(object sender, TreeViewEventArgs e)
        {
            // Only user clicks cascade. The `Checked` assignments made below raise `AfterCheck`
            // again with an Unknown action, so they are skipped here and the cascade does not
            // recurse.
            if (e.Action == TreeViewAction.ByMouse)
            {
                switch (e.Node.Level)
                {
                    // A root node cascades only if it is expanded. Its expanded children pass the
                    // state down two more levels, but only through expanded grandchildren.
                    case 0:
                        if (e.Node.IsExpanded)
                        {
                            foreach (var node in e.Node.Nodes)
                            {
                                if (((TreeNode)node).IsExpanded)
                                {
                                    ((TreeNode)node).Checked = e.Node.Checked;
                                    foreach (var item in ((TreeNode)node).Nodes)
                                    {
                                        if (((TreeNode)item).IsExpanded)
                                        {
                                            ((TreeNode)item).Checked = e.Node.Checked;
                                            foreach (var file in ((TreeNode)item).Nodes)
                                            {
                                                ((TreeNode)file).Checked = e.Node.Checked;
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // A collapsed child of a root is checked only when it looks
                                    // like a file entry by its extension, so collapsed folder
                                    // nodes keep their own state.
                                    if (((TreeNode)node).Text.EndsWith(".shp") || ((TreeNode)node).Text.EndsWith(".gjson"))
                                    {
                                        ((TreeNode)node).Checked = e.Node.Checked;
                                    }
                                }
                            }
                        }
                        break;
                    case 1:
                        // A level-1 node copies its state to its expanded children and to all of
                        // their children.
                        if (e.Node.IsExpanded)
                        {
                            foreach (var node in e.Node.Nodes)
                            {
                                if (((TreeNode)node).IsExpanded)
                                {
                                    ((TreeNode)node).Checked = e.Node.Checked;
                                    foreach (var file in ((TreeNode)node).Nodes)
                                    {
                                        ((TreeNode)file).Checked = e.Node.Checked;
                                    }
                                }
                            }
                        }
                        break;
                    case 2:
                        // A level-2 node copies its state to its direct children only. Deeper
                        // levels fall to the default case and do not cascade.
                        if (e.Node.IsExpanded)
                        {
                            foreach (var node in e.Node.Nodes)
                            {
                                ((TreeNode)node).Checked = e.Node.Checked;
                            }
                        }
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Removes level-1 nodes that have no children, then removes roots left without children.
        /// Nodes are collected into a list first because removing them while the `Nodes` collection
        /// is being enumerated would break the loop.
        /// </summary>
        private void LimpaNodesVazios(TreeView tree)
        {
            var nodesToRemove = new List<TreeNode>();

            foreach (TreeNode topNode in tree.Nodes)
            {
                foreach (TreeNode child in topNode.Nodes)
                {
                    if (child.Nodes.Count == 0)
                    {
                        nodesToRemove.Add(child);
                    }
                }
            }

            foreach (var node in nodesToRemove)
            {
                node.Remove();
            }

            // The second pass runs after the first removals, so a root whose only children were
            // just removed now counts as empty and is removed too.
            nodesToRemove = new List<TreeNode>();
            foreach (TreeNode child in tree.Nodes)
            {
                if (child.Nodes.Count == 0)
                {
                    nodesToRemove.Add(child);
                }
            }

            foreach (var node in nodesToRemove)
            {
                node.Remove();
            }
        }

        /// <summary>
        /// Adds `_charTemp` under every childless level-2 node, so each one has at least one child
        /// and the tree shows it as expandable.
        /// </summary>
        private void AddTempNode()
        {
            foreach (TreeNode topNode in tree.Nodes)
            {
                foreach (TreeNode child in topNode.Nodes)
                {
                    foreach (TreeNode item in child.Nodes)
                    {
                        if (item.Nodes.Count == 0)
                        {
                            item.Nodes.Add(_charTemp);
                        }
                    }
                }
            }
        }

        private void IMPORT_FormClosing(object sender, FormClosingEventArgs e)
        {
            // The panel is collapsed and the form resized back before closing. Any drive mapped by
            // `btnFolder_Click` is released, and a failure to unmap does not stop the close.
            ExpandCollapsePanel(false);
            try
            {
                Teltano.IO.Subst.UnmapDrive(this.letra);
            }
            catch (Exception)
            {
            }
            this._impInstance = null;
            GC.Collect();
        }

        private void btnFolder_Click(object sender, EventArgs e)
        {
            // The status text is saved so it can be put back if the user cancels the picker. The
            // picker also uses it as its title.
            var temp = lbStatus.Text;
            LiberaControles();
            btnFolder.Enabled = false;
            var dialog = new Teltano.IO.FolderPicker();
            dialog.Title = lbStatus.Text;
            // The picker opens at the last used folder, after it has been passed through
            // `Utils.CheckLastUsedFolder`.
            dialog.InputPath = Utils.CheckLastUsedFolder(_lastFolder);
            if (dialog.ShowDialog(IntPtr.Zero, false).HasValue)
            {
                btnFolder.Enabled = true;
                txtFolder.Text = _lastFolder = dialog.ResultPath;
                _selectedFolder = dialog.ResultPath;
                // Paths longer than 120 characters are shortened by mapping their parent folder to
                // a free drive letter. For example, a long path ending in `\Field` becomes
                // `X:\Field` when X is the letter returned. Any earlier mapping held in `letra` is
                // released first, so only one mapping is kept at a time.
                if (_selectedFolder.Length > 120)
                {
                    try
                    {
                        Teltano.IO.Subst.UnmapDrive(this.letra);
                    }
                    catch (Exception)
                    {
                    }
                    var parent = _mappedFolder;
                    var name = "";
                    var dirInfo = new DirectoryInfo(_selectedFolder);
                    parent = dirInfo.Parent.FullName;
                    name = dirInfo.Name;
                    letra = Teltano.IO.Subst.GetAvailable();
                    Teltano.IO.Subst.MapDrive(letra, parent);
                    _mappedFolder = letra + @":\" + name;
                }
                else
                {
                    _mappedFolder = _selectedFolder;
                }
                // Everything below works on `_mappedFolder`, so tree node keys and file paths use
                // the short form when a drive was mapped.
                PopulateContents(_mappedFolder);
            }
            else
            {
                btnFolder.Enabled = true;
                lbStatus.Text = temp;
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // A RETURN of 0 marks the dialog as cancelled for whoever reads `_importRet`.
            _importRet = new IMPORT_RET { RETURN = 0 };
        }

        protected override bool ProcessDialogKey(Keys keyData) // for the ESC button
        {
            // Only a plain Escape cancels. Escape with Shift, Ctrl or Alt held goes straight to
            // the base handling.
            if ((ModifierKeys == Keys.None) && (keyData == Keys.Escape))
            {
                _importRet = new IMPORT_RET { RETURN = 0 };
                DialogResult = DialogResult.Cancel;
                Close();
            }

            return base.ProcessDialogKey(keyData);
        }

        private void btnConvert_Click(object sender, EventArgs e)
        {
            // Runs the normal OK path in convert mode. `_convert2shp` stops `btnOK_Click` from
            // closing the dialog with a result. Both flags are cleared afterwards so a later OK
            // click behaves normally.
            this._convert2shp = true;
            this._convertSucess = false;
            btnOK_Click(sender, e);
            // The data folder is opened in the shell only when the conversion set `_convertSucess`
            // and the user answers Yes.
            if (this._convertSucess && MessageBox.Show(I18n.TXT("@Adapt_lbStatus_Convertidos"), I18n.TXT("@Adapt_SUCESSO"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
            {
                Process.Start(Utils._DataFolder);
            }

            this._convert2shp = false;
            this._convertSucess = false;

        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            // The coordinate-system and empty-file flags are reset on every run, because the
            // readers only ever set them and the checks at the end must reflect this run alone.
            _CS_ALLOWED = false;
            _CS_CHECKED = false;
            _anyEmpty = false;
            // The source EPSG code is the number before the first ';' in the selected coordinate
            // item. An item starting with "4326;" gives 4326, which is the value `ReadSHP` treats
            // specially.
            EPSG_ORI = Convert.ToInt32(cbCoords.SelectedItem.ToString().Split(';')[0]);
            var LFS = new List<Teltano.GeoAPI.Featureset>();
            Cursor = Cursors.WaitCursor;
            // Each brand picks a reader. Some brands also depend on which model is loaded in
            // `_impInstance`. Brands whose case only breaks read nothing, so `LFS` stays empty and
            // the dialog does not return OK.
            switch (_selectedBrand)
            {
                case Brands.Name.FLUX: break;
                case Brands.Name.WELVEDEX:
                    if (_impInstance == null)
                    {
                        ReadSHP(LFS);
                    }
                    else if (_impInstance is Models.ADAPT)
                    {
                        ReadAdapt(LFS);
                    }
                    break;
                case Brands.Name.AGRES:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.MILLENNIUM: break;
                case Brands.Name.JD: break;
                case Brands.Name.CNH:
                    if (_impInstance is Models.CNH)
                    {
                        ReadCN1(LFS);
                    }
                    else if (_impInstance is Models.ADAPT)
                    {
                        ReadAdapt(LFS);
                    }
                    break;
                case Brands.Name.DJI:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.VELBEVO:
                case Brands.Name.MASSEY:
                case Brands.Name.VALTRA:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.FJDYNAMICS:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.GEOAGRICOLA: break;
                case Brands.Name.HEXAGON:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.ISOXML:
                    ReadAdapt(LFS);
                    break;
                case Brands.Name.WELBEBEX:
                    ReadSHP(LFS, true);
                    break;
                case Brands.Name.RALLARIA:
                    if (_impInstance == null)
                    {
                        ReadGeoJson(LFS);
                    }
                    else if (_impInstance is Models.ADAPT)
                    {
                        ReadAdapt(LFS);
                    }
                    break;
                case Brands.Name.LEICA_GEOSYSTEMS: break;
                case Brands.Name.OBZERVER_MIRAI: break;
                case Brands.Name.PLA:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.PRECISION_PLANTING:
                    if (_impInstance == null)
                    {
                        ReadSHP(LFS);
                    }
                    else if (_impInstance is Models.ADAPT)
                    {
                        ReadAdapt(LFS);
                    }
                    break;
                case Brands.Name.RAVEN:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.SHP:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.SOLINFTEC:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.PRIVEREX:
                    ReadSHP(LFS, true);
                    break;
                case Brands.Name.SELVATRO:
                    ReadSHP(LFS);
                    break;
                case Brands.Name.BRIMETO:
                    if (_impInstance == null)
                    {
                        ReadSHP(LFS, true);
                    }
                    else if (_impInstance is Models.BRIMETO)
                    {
                        ReadAgData(LFS);
                    }
                    break;
                case Brands.Name.BRIMETO_AG:
                    ReadBrimetoAgItems(LFS);
                    break;
                case Brands.Name.VERION:
                    ReadVERION(LFS);
                    break;
                default:
                    break;
            }
            Cursor = Cursors.Default;
            lbStatus.Text = "";
                       
            // Point featuresets without elevations get their Z taken from an attribute. The column
            // used is the first attribute name of the first feature that matches any of "elev",
            // "alt" or "height", ignoring case.
            foreach (var item in LFS)
            {
                if (item.GeometryType == Teltano.GeoAPI.GeometryType.Point)
                {
                    List<string> atts = Teltano.GeoAPI.AttributeExtensions.GetAttributesNames(item.Features[0]);
                    var elevAttId = -1;
                    List<string> search = new List<string> { "elev", "alt", "height" };
                    for (var i = 0; i < atts.Count; i++)
                    {
                        if (atts[i].ContainsAny(search, StringComparison.InvariantCultureIgnoreCase))
                        {
                            elevAttId = i;
                            break;
                        }
                    }
                    if (elevAttId >= 0)
                    {
                        foreach (var f in item.Features)
                        {
                            var ogPt = (Teltano.GeoAPI.Point)f;
                            // Only a Z of zero or no Z is replaced, so existing elevations are
                            // kept. A value that cannot be cast to double is skipped for that
                            // point and the loop goes on.
                            if (ogPt.point.Z == 0 || ogPt.point.Z == null)
                            {
                                try
                                {
                                    ogPt.point.Z = (double)((Teltano.GeoAPI.Feature)ogPt).Attributes[elevAttId].Value;
                                }
                                catch
                                {
                                    continue;
                                }
                                
                            }
                        }
                    }
                }
            }
            if (_anyEmpty)
            {
                MessageBox.Show(I18n.TXT("@Adapt_lbStatus_Vazio"));
            }
            // The dialog closes with the featuresets only when a coordinate check passed, at least
            // one featureset was read and this is not a conversion run.
            if (_CS_CHECKED & LFS.Count > 0 & !_convert2shp)
            {
                DialogResult = DialogResult.OK;
                _importRet = new IMPORT_RET { Featuresets = LFS, RETURN = 1 };
            }
        }

        private void trackBar_ValueChanged(object sender, EventArgs e)
        {
            // Maps the slider to the share of features kept by `ReadSHP`. At value 0, `_percent`
            // is 100 and no thinning is done. At value 5, `_percent` is 50 and `_fator` is 2. At
            // value 8, `_percent` is 20 and `_fator` is 5.
            var val = trackBar.Value;
            _percent = ((10 - val) * 10);
            _fator = 100d / _percent;
        }

        /// <summary>
        /// Checks every level-3 node whose text starts with the chosen type or with the type inside
        /// an opening parenthesis. Because these are code assignments, `tree_AfterCheck` does not
        /// cascade them.
        /// </summary>
        private void SelectNodesbyType(string selected)
        {
            foreach (TreeNode grandpa in tree.Nodes)
            {
                foreach (TreeNode parent in grandpa.Nodes)
                {
                    foreach (TreeNode child in parent.Nodes)
                    {
                        foreach (TreeNode nodeItem in child.Nodes)
                        {
                            if (nodeItem.Text.StartsWith(selected) | nodeItem.Text.StartsWith("(" + selected))
                            {
                                // `Invoke` runs the assignment on the tree's UI thread and waits
                                // for it to finish before the loop goes on.
                                tree.Invoke(new Action(delegate ()
                                {
                                    nodeItem.Checked = true;
                                }));
                            }
                        }
                    }
                }
            }
        }

        private void cbSelect_SelectedIndexChanged(object sender, EventArgs e)
        {
            // The selection is reset to -1 so the same type can be chosen again. The reset raises
            // this event again, and the -1 guard makes that second call do nothing.
            if (cbSelect.SelectedIndex != -1)
            {
                SelectNodesbyType(cbSelect.SelectedItem.ToString());
                cbSelect.SelectedIndex = -1;
            }
            
        }

        private void btnExpandFields_Click(object sender, EventArgs e)
        {
            var ok = true;
            // For one brand, expanding every node first needs the user's confirmation. All other
            // brands expand at once.
            if (_selectedBrand == Brands.Name.RALLARIA)
            {
                ok = false;
                if (MessageBox.Show(I18n.TXT("@Adapt_btnExpandFieldsMsg"), I18n.TXT("@Adapt_APPNAME"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                {
                    ok = true;
                }
            }
            else
            {
                ok = true;
            }
            if (ok)
            {
                // `BeginUpdate` and `EndUpdate` hold back repainting while every node is expanded,
                // and the tree is then scrolled back to its first root.
                this.tree.BeginUpdate();
                tree.ExpandAll();
                this.tree.EndUpdate();
                tree.Nodes[0].EnsureVisible();
            }
            
        }

        private void ckbPerfil_CheckedChanged(object sender, EventArgs e)
        {
            cbPerfil.Enabled = ckbPerfil.Checked;
        }

        private void cbPerfil_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Changing the profile rebuilds the tree from the folder in use, which may be the
            // mapped short path.
            PopulateContents(_mappedFolder);
        }

        private void btnAuthOrgs_Click(object sender, EventArgs e)
        {
            if (_selectedBrand == Brands.Name.BRIMETO_AG)
            {
                Models.BRIMETO_AG.AuthorizeOrgs();
            }
            
        }

        private void cbxOrgs_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Choosing the organisation that is already loaded asks whether to reload it.
            // Answering No leaves everything as it was.
            if (_currentOrgSelected == cbxOrgs.SelectedIndex)
            {
                if (MessageBox.Show(cbxOrgs.SelectedItem?.ToString() + " - " + I18n.TXT("@GEI_ReloadOrg"), this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                {
                    return;
                }
            }
            if (this._selectedBrand == Brands.Name.BRIMETO_AG)
            {
                // The combo index is used directly as the index into `_LOrgs`, so the combo items
                // must be in the same order as that list.
                _currentOrgSelected = cbxOrgs.SelectedIndex;
                this._brimetoAg.orgId = this._brimetoAg._LOrgs[_currentOrgSelected].Id;
                GetBrimetoAgCFT();
            }
        }

        private void PopulateFilesOnTreeView(string selectedFolder, string filter, string type = "SHAPEFILES")
        {
            // The subfolder check box decides whether the search goes into subfolders.
            var FilesList = Teltano.IO.IO.BrowseFiles(selectedFolder, ckbSubfolders.Checked, filter);
            if (FilesList.Count > 0)
            {
                // The root node uses `type` as both its key and its text. Each file becomes a
                // child whose key and Tag hold the full path, and whose text has the selected
                // folder removed. For example, `X:\Field\sub\a.shp` under `X:\Field` is shown as
                // `\sub\a.shp`.
                var titleNode = tree.Nodes.Add(type, type);
                foreach (var item in FilesList)
                {
                    string cutPath = item.Replace(selectedFolder, "");
                    titleNode.Nodes.Add(item, cutPath).Tag = item;
                }
                if (tree.Nodes.Count > 0)
                {
                    tree.Enabled = true;
                    tree.ExpandAll();
                    tree.Nodes[0].EnsureVisible();
                }
            }
            else
            {
                this.lbStatus.Text = I18n.TXT("@GEI_IMP_NoFile");
            }
        }

        private void ReadSHP(List<Teltano.GeoAPI.Featureset> LFS, bool fix = false)
        {
            // Without a license authorization the read stops by throwing the provider's exception,
            // before any node is touched.
            if (!Licensing.authorized)
            {
                throw Teltano.Licensing.LicenseProvider.exception;
            }
            // Only checked level-1 entries under expanded roots are read. The node key is the full
            // file path set by `PopulateFilesOnTreeView`. The node color shows progress: green
            // while reading, blue when read, red when empty.
            foreach (TreeNode node in tree.Nodes)
            {
                if (node.IsExpanded)
                {
                    foreach (TreeNode nodeItem in node.Nodes)
                    {
                        if (nodeItem.Checked)
                        {
                            lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Extrair") + ": " + nodeItem.Text + "...";
                            statusStrip.Update();
                            tree.Invoke(new Action(delegate ()
                            {
                                nodeItem.ForeColor = Color.Green;
                                tree.Update();
                            }));
                            var isFirstCoordOK = false;
                            // For EPSG 4326 the first coordinate of the file is checked, with its
                            // two values passed in reverse order. `CS_CHECK` returns whether it is
                            // acceptable and the projection code to use from then on. Any other
                            // source code is accepted at once and sets all three flags.
                            if (EPSG_ORI == 4326)
                            {
                                var coords = Teltano.Shapefile.Reader.ReadSHPFirstCoordinate(nodeItem.Name);
                                if (coords.Count == 2)
                                {
                                    var teste = CS_CHECK(coords[1], coords[0], EPSG_PROJ);
                                    isFirstCoordOK = teste.Item1;
                                    EPSG_PROJ = teste.Item2;
                                }
                            }
                            else
                            {
                                isFirstCoordOK = _CS_ALLOWED = _CS_CHECKED = true;
                            }

                            // When the coordinate system is not allowed, the whole read stops at
                            // this file. Featuresets already added to `LFS` stay in it.
                            if (!_CS_ALLOWED)
                            {
                                return;
                            }
                            Teltano.GeoAPI.Featureset fs = null;
                            // `fix` chooses the reader that applies automatic fixes. The attribute
                            // and inner-ring check boxes are passed to both readers.
                            if (fix)
                            {
                                fs = Teltano.Shapefile.Reader.ReadSHP(nodeItem.Name, ckbAtts.Checked, ckbCvtInnerRingsRate.Checked, EPSG_ORI, EPSG_PROJ);
                            }
                            else
                            {
                                fs = Teltano.Shapefile.Reader.ReadSHPNoAutoFix(nodeItem.Name, ckbAtts.Checked, ckbCvtInnerRingsRate.Checked, EPSG_ORI, EPSG_PROJ);
                            }
                            

                            if (isFirstCoordOK && fs.Features.Count > 0)
                            {
                                // Thinning keeps feature number f (counting from 1) when f modulo
                                // `_fator` is above 0 and at most 1. With `_fator` 2 this keeps
                                // features 1, 3, 5 and so on. With `_fator` 5 it keeps features 1,
                                // 6, 11 and so on.
                                if (_percent != 100)
                                {
                                    var nfs = new Teltano.GeoAPI.Featureset(fs.GeometryType) { CoordinateType = fs.CoordinateType, EPSG = fs.EPSG };
                                    for (int f = 1; f <= fs.Features.Count; f++)
                                    {
                                        double resto = f % _fator;
                                        if (resto != 0 && resto <= 1)
                                        {
                                            nfs.Features.Add(fs.Features[f - 1]);
                                        }
                                    }
                                    fs = nfs;
                                }

                                // Some brands then add extra attributes to the featureset, read
                                // with the same file path.
                                if (_selectedBrand == Brands.Name.BRIMETO)
                                {
                                    fs = Models.BRIMETO.AddCFTAtts(fs, nodeItem.Name);
                                }
                                else if (_selectedBrand == Brands.Name.VELBEVO || _selectedBrand == Brands.Name.VALTRA || _selectedBrand == Brands.Name.MASSEY)
                                {
                                    fs = Models.VELBEVO.AddCFTAtts(fs, nodeItem.Name);
                                }
                                tree.Invoke(new Action(delegate ()
                                {
                                    // A successfully read entry is unchecked, so running again
                                    // does not read it twice.
                                    nodeItem.Checked = false;
                                    nodeItem.ForeColor = Color.Blue;
                                    tree.Update();
                                }));
                                LFS.Add(fs);
                            }
                            else
                            {
                                // An empty read sets `_anyEmpty`, and `btnOK_Click` reports it
                                // once after all readers have finished.
                                _anyEmpty = true;
                                tree.Invoke(new Action(delegate ()
                                {
                                    nodeItem.ForeColor = Color.Red;
                                    tree.Update();
                                }));
                                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Vazio");
                                statusStrip.Update();
                            }
                        }
                    }
                }
            }

        }

    }
}

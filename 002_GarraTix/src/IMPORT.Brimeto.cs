/*
 * Builds a WinForms tree of clients, farms and fields from a farm-data catalog, then reads the
 * checked items back out as featuresets. PopulateBrimeto adds the three-level hierarchy, and
 * AddFieldContents adds one child per importable item under each field, with the source object
 * stored in the node's Tag. ReadAgData walks the same four levels and passes each checked item's
 * Tag to ExtraiDados on the shared BRIMETO instance. It collects the results and can save each one
 * as a shapefile. ConnectBrimetoAg, PopulateBrimetoAgOrgs and GetBrimetoAgCFT form the online
 * path: connect, list organizations in a combo box, then fetch clients, farms and fields for the
 * chosen organization.
 */
using GarraTix.Models;
using AGK_Translation_Loader;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Teltano.GeoAPI;
using Teltano.IO;
using Teltano.Shapefile;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.Extensions;
using Brimeto.Ag.FarmModel.Guidance;
using Brimeto.Ag.FarmModel.Spatial;
using Polygon = Brimeto.Ag.FarmModel.Spatial.Polygon;

namespace GarraTix {
    public partial class IMPORT : System.Windows.Forms.Form {
        /// <summary>
        /// Adds client, farm and field nodes in name order and fills each field node through
        /// AddFieldContents. Fields whose Farm is null go under a placeholder branch at the end, so
        /// every field in the catalog gets a node.
        /// </summary>
        private void PopulateBrimeto(Summary _catalog) {
            int i = -1;
            System.Windows.Forms.TreeNode nodeClient = null, nodeFazenda = null, nodeTALHAO = null;
            System.Windows.Forms.TreeNode[] _nodeTal = null;
            var _LFields = _catalog.Fields.Where(x => x.Farm == null).OrderBy(x => x.Name).ToList();
            var _LClients = _catalog.Clients.OrderBy(x => x.Name).ToList();
            for (int p = 0; p < _LClients.Count; p++) {
                i++;
                Client grower = _LClients.ElementAt(p);
                _nodeTal = tree.Nodes.Find(grower.Name, false);
                // A node that is found is reused rather than duplicated, so a second run over the
                // same catalog merges children into the existing branches.
                if (_nodeTal.Length == 0) {
                    nodeClient = tree.Nodes.Add(grower.Name.ToLowerInvariant(), grower.Name);
                } else {
                    nodeClient = _nodeTal[0];
                }
                var _LFarms = _catalog.Farms.Where(x => x.Client.Key == grower.Key).OrderBy(x => x.Name).ToList();
                for (int o = 0; o < _LFarms.Count; o++) {
                    i++;
                    Farm farm = _LFarms[o];
                    // Farm and field lookups use the lowercased name as the key, so names that
                    // differ only in case end up under one node.
                    _nodeTal = nodeClient.Nodes.Find(farm.Name.ToLowerInvariant(), false);
                    if (_nodeTal.Length == 0) {
                        nodeFazenda = nodeClient.Nodes.Add(farm.Name.ToLowerInvariant(), farm.Name);
                    } else {
                        nodeFazenda = _nodeTal[0];
                    }
                    // This holds the fields with no farm and is refilled on every farm pass. It is
                    // also filled before the client loop, and it is listed once,
                    // after all clients.
                    _LFields = _catalog.Fields.Where(x => x.Farm == null).OrderBy(x => x.Name).ToList();
                    // Only fields whose farm key equals this farm's key; farmless fields are left
                    // for the placeholder branch below.
                    var _LTALHOES = _catalog.Fields.Where(x => x.Farm != null && x.Farm.Key == farm.Key).OrderBy(x => x.Name).ToList();
                    for (int e = 0; e < _LTALHOES.Count; e++) {
                        i++;
                        Field field = _LTALHOES[e];
                        _nodeTal = nodeFazenda.Nodes.Find(field.Name.ToLowerInvariant(), false);
                        if (_nodeTal.Length == 0) {
                            nodeTALHAO = nodeFazenda.Nodes.Add(field.Name.ToLowerInvariant(), field.Name);
                        } else {
                            nodeTALHAO = _nodeTal[0];
                        }
                        AddFieldContents(field, nodeTALHAO);
                    }
                }
            }
            // The placeholder client and farm are both labelled with the translated not-defined
            // text. They are added without a Find, so each run that has farmless fields adds a new
            // placeholder pair.
            if (_LFields.Count > 0) {
                var _notDefinedText = I18n.TXT("@NotDefinedName");
                nodeClient = tree.Nodes.Add(_notDefinedText, _notDefinedText);
                nodeFazenda = nodeClient.Nodes.Add(_notDefinedText, _notDefinedText);
                foreach (Field field in _LFields) {
                    i++;
                    _nodeTal = nodeFazenda.Nodes.Find(field.Name.ToLowerInvariant(), false);
                    if (_nodeTal.Length == 0) {
                        nodeTALHAO = nodeFazenda.Nodes.Add(field.Name.ToLowerInvariant(), field.Name);
                    } else {
                        nodeTALHAO = _nodeTal[0];
                    }
                    AddFieldContents(field, nodeTALHAO);
                }
            }
        }
        /// <summary>
        /// Adds the child nodes that ReadAgData later extracts: a boundary, curves, AB lines,
        /// adaptive lines, obstacles, flags and tasks, each with a Tag that ExtraiDados receives.
        /// The node key is always the lowercased display text.
        /// </summary>
        private void AddFieldContents(Field field, System.Windows.Forms.TreeNode nodeTal) {
            if (field.Boundary != null) {
                // The boundary is wrapped together with its update time, and that wrapper, not the
                // raw boundary, becomes the Tag.
                var _DADO_TALHAO = new BRIMETO.BOUNDARY(field.Boundary, field.BoundaryUpdatedUTC);
                var _translatedName = "(" + BRIMETO.NomeAmigavel("Boundary") + ")";
                if (field.BoundaryUpdatedUTC.HasValue) {
                    _translatedName += " [" + field.BoundaryUpdatedUTC.Value.ToLocalTime().ToString() + "]";
                }
                nodeTal.Nodes.Add(_translatedName.ToLowerInvariant(), _translatedName).Tag = _DADO_TALHAO;
            }
            if (field.GuidanceGroups.Count > 0) {
                var _LC = new List<Pattern>();
                var _LA = new List<Pattern>();
                foreach (var _LDL in field.GuidanceGroups) {
                    foreach (var item in _LDL.Patterns.ToList()) {
                        // Patterns are sorted by their runtime type name, and a pattern of any
                        // other type is not listed.
                        if (item.GetType().Name == "Curve") {
                            _LC.Add(item);
                        } else if (item.GetType().Name == "ABLine") {
                            _LA.Add(item);
                        }
                    }
                }
                // Curves are added before AB lines, and each group is sorted by pattern name, with
                // one node per pattern.
                if (_LC.Count > 0) {
                    foreach (var item in _LC.OrderBy(x => x.Name).ToList()) {
                        var _translatedName = "(" + BRIMETO.NomeAmigavel("Curve") + ") " + item.Name;
                        if (item.UpdatedUTC.HasValue) {
                            _translatedName += " [" + item.UpdatedUTC.Value.ToLocalTime().ToString() + "]";
                        }
                        nodeTal.Nodes.Add(_translatedName.ToLowerInvariant(), _translatedName).Tag = item;
                    }
                }
                if (_LA.Count > 0) {
                    foreach (var item in _LA.OrderBy(x => x.Name).ToList()) {
                        var _translatedName = "(" + BRIMETO.NomeAmigavel("ABLine") + ") " + item.Name;
                        if (item.UpdatedUTC.HasValue) {
                            _translatedName += " [" + item.UpdatedUTC.Value.ToLocalTime().ToString() + "]";
                        }
                        nodeTal.Nodes.Add(_translatedName.ToLowerInvariant(), _translatedName).Tag = item;
                    }
                }
            }
            var _landmarks = field.GetLandmarks(true, false).ToList();
            var _LADAPTIVE = new List<Landmark>();
            var _LOBSTACLE = new List<Landmark>();
            var _LFLAG = new List<Landmark>();
            // Landmarks go into three buckets: adaptive lines, obstacles and flags. A Default
            // landmark is placed by its geometry type, a SinglePoint landmark is a flag, and every
            // other type is an obstacle.
            if (_landmarks.Count > 0) {
                foreach (var lmk in _landmarks) {
                    if (lmk.Type == LandmarkType.Default) {
                        //If the input is a line, does not point out any area, therefore is an Adaptive Guidance Pattern - which is the default guidance
                        if (lmk.Geometry.GetType().ToString() == "Brimeto.Ag.FarmModel.Spatial.Line") {
                            _LADAPTIVE.Add(lmk);
                        } else if (lmk.Geometry.GetType().ToString() == "Brimeto.Ag.FarmModel.Spatial.Point") {
                            _LFLAG.Add(lmk);
                        } else if (lmk.Geometry.GetType().ToString() == "Brimeto.Ag.FarmModel.Spatial.Polygon" | lmk.Geometry.GetType().ToString() == "Brimeto.Ag.FarmModel.Spatial.MultiPolygon") {
                            _LOBSTACLE.Add(lmk);
                        }
                    } else if (lmk.Type == LandmarkType.SinglePoint) {
                        _LFLAG.Add(lmk);
                    } else {
                        if (lmk.Type == LandmarkType.AreaObstacle | lmk.Type == LandmarkType.RectangleObstacle | lmk.Type == LandmarkType.CircleObstacle) {
                            // The first vertex of the obstacle's first ring is compared exactly
                            // with the first vertex of each boundary polygon's first ring. For
                            // example, an obstacle starting at the same latitude and longitude as
                            // the boundary ring is taken to be the boundary itself and skipped.
                            var _pt1 = ((Polygon)lmk.Geometry)[0][0];
                            var _sameAsBoundary = false;
                            if (field.Boundary != null)
                            foreach (Polygon f1 in field.Boundary) {
                                var _line = f1[0];
                                var _pt2 = _line[0];
                                if (_pt1.Latitude == _pt2.Latitude && _pt1.Longitude == _pt2.Longitude) {
                                    _sameAsBoundary = true;
                                    break;
                                }
                            }
                            if (_sameAsBoundary) {
                                continue;
                            }
                        }
                        // Reached for every non-Default, non-SinglePoint type, including obstacle
                        // types whose first vertex did not match the boundary.
                        _LOBSTACLE.Add(lmk);
                    }
                }
                if (_LADAPTIVE.Count > 0) {
                    // Adaptive landmarks sharing a name become one node whose Tag is the whole
                    // group. The shown date comes from the first landmark in that group.
                    foreach (var _LDL in _LADAPTIVE.OrderBy(x => x.Name).GroupBy(y => y.Name).ToList()) {
                        var _translatedName = "(" + BRIMETO.NomeAmigavel("Adaptive") + ") " + _LDL.Key;
                        var _lmk = _LDL.ToList()[0];
                        if (_lmk.UpdatedUTC.HasValue) {
                            _translatedName += " [" + _lmk.UpdatedUTC.Value.ToLocalTime().ToString() + "]";
                        }
                        nodeTal.Nodes.Add(_translatedName.ToLowerInvariant(), _translatedName).Tag = _LDL.ToList();
                    }
                }
                // All obstacles share a single node whose Tag is the full list. Its date comes
                // only from the first obstacle, and the same holds for flags below.
                if (_LOBSTACLE.Count > 0) {
                    var _translatedName = BRIMETO.NomeAmigavel("Obstacle");
                    var _lmk = _LOBSTACLE[0];
                    if (_lmk.UpdatedUTC.HasValue) {
                        _translatedName += " [" + _lmk.UpdatedUTC.Value.ToLocalTime().ToString() + "]";
                    }
                    nodeTal.Nodes.Add(_translatedName.ToLowerInvariant(), _translatedName).Tag = _LOBSTACLE;
                }
                if (_LFLAG.Count > 0) {
                    var _translatedName = BRIMETO.NomeAmigavel("Flag");
                    var _lmk = _LFLAG[0];
                    if (_lmk.UpdatedUTC.HasValue) {
                        _translatedName += " [" + _lmk.UpdatedUTC.Value.ToLocalTime().ToString() + "]";
                    }
                    nodeTal.Nodes.Add(_translatedName.ToLowerInvariant(), _translatedName).Tag = _LFLAG;
                }
            }
            // Tasks for this field are listed newest EndedUTC first. A task with no sessions gets
            // no node, and only the first session's products are used.
            foreach (var task in ((BRIMETO)_impInstance).summaryR.Tasks.Where(t => t.Field.Key == field.Key).OrderByDescending(x => x.EndedUTC)) {
                if (task.Sessions != null && task.Sessions.Count != 0) {
                    var _task = new BRIMETO.TASK(task);
                    var _session = task.Sessions[0];
                    // The translated task type becomes both the label prefix and the node key, so
                    // tasks of one type share a key.
                    var _translatedName = BRIMETO.NomeAmigavel(task.Type.ToString());
                    var _newName = "(" + _translatedName + ")";
                    _task.OPERACAO_TIPO = "(" + _translatedName + ")";
                    if (!string.IsNullOrEmpty(task.Name)) {
                        _newName += " " + task.Name;
                        _task.OPERACAO_NOME = task.Name;
                    }
                    if (task.Crop != null) {
                        _newName += " - " + task.Crop.Name;
                        _task.PRODUTO = task.Crop.Name;
                    }
                    // The product names are joined with " + ", and the final three characters are
                    // cut off. For example, crop C with products A and B gives the label "(type)
                    // name - C - A + B" and PRODUTO "C - A + B". If every product is null, no " +
                    // " is appended and the label keeps the " - ".
                    if (_session.Products != null && _session.Products.Count > 0) {
                        _newName += " - ";
                        if (_task.PRODUTO != null && _session.Products.Any(pu => pu.Product != null)) {
                            _task.PRODUTO += " - ";
                        }
                        foreach (var pu in _session.Products) {
                            if (pu.Product != null) {
                                _newName += pu.Product.Name + " + ";
                                _task.PRODUTO += pu.Product.Name + " + ";
                            }
                        }
                        // When the label ends with " + ", the last loop pass also appended to
                        // PRODUTO, so PRODUTO is at least three characters long and can be trimmed
                        // the same way.
                        if (_newName.EndsWith(" + ")) {
                            _newName = _newName.Substring(0, _newName.Length - 3);
                            _task.PRODUTO = _task.PRODUTO.Substring(0, _task.PRODUTO.Length - 3);
                        }
                    }
                    if (task.UpdatedUTC.HasValue) {
                        _newName += " [" + task.UpdatedUTC.Value.ToLocalTime().ToString() + "]";
                    }
                    nodeTal.Nodes.Add(_translatedName.ToLowerInvariant(), _newName).Tag = _task;
                }
            }
        }

        /// <summary>
        /// Extracts every checked fourth-level node into LFS. Client, farm and field nodes are only
        /// walked, never extracted, so the tree must have the shape PopulateBrimeto built.
        /// </summary>
        void ReadAgData(List<Featureset> LFS) {
            BRIMETO _impInstance = (BRIMETO)this._impInstance;
            // These statics on BRIMETO are shared settings read during extraction, so they must be
            // set before the first ExtraiDados call.
            BRIMETO.ckbAtts = ckbAtts.Checked;
            BRIMETO._percent = _percent;
            BRIMETO._fator = _fator;
            foreach (System.Windows.Forms.TreeNode nodeClient in tree.Nodes) {
                foreach (System.Windows.Forms.TreeNode nodeFazenda in nodeClient.Nodes) {
                    foreach (System.Windows.Forms.TreeNode nodeTalhao in nodeFazenda.Nodes) {
                        foreach (System.Windows.Forms.TreeNode nodeItem in nodeTalhao.Nodes) {
                            if (nodeItem.Checked) {
                                var tag = nodeItem.Tag;
                                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Extrair") + ": " + nodeItem.Text + "...";
                                statusStrip.Update();
                                // Green marks the item being extracted. It turns blue and
                                // unchecked on success, so a second run skips it, and red when
                                // nothing is read.
                                tree.Invoke(new Action(() => {
                                    nodeItem.ForeColor = System.Drawing.Color.Green;
                                    tree.Update();
                                }));
                                (bool IS_READ_OK, Featureset result) = _impInstance.ExtraiDados(tag, nodeItem.Text, nodeClient.Text, nodeFazenda.Text, nodeTalhao.Text);
                                // A read that succeeds but returns no features counts as empty,
                                // the same as a failed read.
                                if (IS_READ_OK & result.Features.Count > 0) {
                                    result.Features.AddMissingFields();
                                    tree.Invoke(new Action(() => {
                                        nodeItem.Checked = false;
                                        nodeItem.ForeColor = System.Drawing.Color.Blue;
                                        tree.Update();
                                    }));
                                    LFS.Add(result);
                                    if (ckbGenerateSHP.Checked || _convert2shp) {
                                        var _outDir = Utils._DataFolder;
                                        // For example, item "Flag" under client C1, farm F1 and
                                        // field T1 gives "Flag_[C1]-[F1]-[T1]". Characters that
                                        // are invalid in a file name are removed before ".shp" is
                                        // added in the data folder.
                                        var _outName = nodeItem.Text + "_[" + nodeClient.Text + "]-[" + nodeFazenda.Text + "]-[" + nodeTalhao.Text + "]";
                                        _outName = IO.RemoveInvalidFilenameChars(_outName);
                                        _outName = Path.Combine(_outDir, _outName + ".shp");
                                        lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + ":\n" + new FileInfo(_outName).Name;
                                        statusStrip.Update();
                                        try {
                                            if (!Directory.Exists(_outDir)) { Directory.CreateDirectory(_outDir); }
                                            // 4326 is the EPSG code for WGS 84 longitude and
                                            // latitude. A save error marks the item red and is
                                            // shown, and _convertSucess records only that at least
                                            // one file was written.
                                            Writer.SaveAsSHP(result, _outName, 4326);
                                            if (!_convertSucess) { _convertSucess = true; }
                                        } catch (Exception e) {
                                            ShowWriteError(nodeItem, e);
                                        }
                                    }
                                } else {
                                    // _anyEmpty records that at least one checked item produced
                                    // nothing; it is only ever set to true here.
                                    _anyEmpty = true;
                                    tree.Invoke(new Action(() => {
                                        nodeItem.ForeColor = System.Drawing.Color.Red;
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

        /// <summary>
        /// Connects once and fills the organization combo. A later call reuses the existing
        /// BRIMETO_AG object, the static API client and the cached organization list.
        /// </summary>
        private void ConnectBrimetoAg() {
            try {
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                lbStatus.Text = I18n.TXT("@TAP_CONECTANDO");
                ExpandCollapsePanel(true);
                // The connector is created only once, with the form's EPSG_PROJ value, and also
                // becomes the active import instance.
                if (this._brimetoAg == null) {
                    _brimetoAg = new BRIMETO_AG(EPSG_PROJ);
                }
                _impInstance = this._brimetoAg;
                // Authenticate user
                if (BRIMETO_AG._apiClient == null) {
                    // The async connect is awaited synchronously, so the UI thread blocks until
                    // authentication finishes.
                    _brimetoAg.ConnectBrimetoAg().ConfigureAwait(false).GetAwaiter().GetResult();
                }
                // If authentication left no API client, the method stops without a message.
                if (BRIMETO_AG._apiClient == null) { return; }
                if (this._brimetoAg._LOrgs == null || this._brimetoAg._LOrgs.Count == 0) {
                    _brimetoAg.GetOrgs().ConfigureAwait(false).GetAwaiter().GetResult();
                }
                // An empty organization list is turned into an exception so that the catch below
                // shows the error text in a message box.
                if (this._brimetoAg._LOrgs.Count > 0) {
                    lbStatus.Text = I18n.TXT("@OPC_CONECTADO");
                    PopulateBrimetoAgOrgs(this._brimetoAg._LOrgs);
                } else {
                    lbStatus.Text = I18n.TXT("@OPC_ORGANIZACAO_ERRO");
                    throw new Exception(I18n.TXT("@OPC_ORGANIZACAO_ERRO"));
                }
            } catch (Exception e) {
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                System.Windows.Forms.MessageBox.Show(e.Message, this.Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            }
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
        }
        /// <summary>
        /// Combo-box indexes follow the order of _LOrgs, which GetBrimetoAgCFT relies on when it
        /// reads _LOrgs[SelectedIndex].
        /// </summary>
        private void PopulateBrimetoAgOrgs(List<Teltano.BRIMETO.AgAPI.Models.Organization> LOrgs) {
            // An empty list returns early and leaves the current combo contents as they are.
            if (LOrgs?.Count == 0) { return; }
            cbxOrgs.Items.Clear();
            foreach (var item in LOrgs) { cbxOrgs.Items.Add(item.Name); }
            cbxOrgs.SelectedIndex = 0;
        }
        /// <summary>
        /// Loads clients, farms and fields for the selected organization, in that order, then
        /// rebuilds the tree through PopulateBrimetoAgCFTs.
        /// </summary>
        private void GetBrimetoAgCFT() {
            try {
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                var _idxOrg = cbxOrgs.SelectedIndex;
                // The combo index is used directly as the _LOrgs index, which only works because
                // PopulateBrimetoAgOrgs added the items in list order.
                var _org = this._brimetoAg._LOrgs[_idxOrg];
                var _info = _org.Id;
                // A failure in one fetch skips the fetches after it, but the error is shown here
                // and the tree is still rebuilt from whatever was loaded.
                try {
                    lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + cbxOrgs.SelectedItem?.ToString() + " - " + I18n.TXT("@Adapt_CLIENTE") + "...";
                    _brimetoAg.GetResource<Teltano.BRIMETO.AgAPI.Models.Clients>(_info, null).ConfigureAwait(false).GetAwaiter().GetResult();
                    lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + cbxOrgs.SelectedItem?.ToString() + " - " + I18n.TXT("@Adapt_FAZENDA") + "...";
                    _brimetoAg.GetResource<Teltano.BRIMETO.AgAPI.Models.Farms>(_info, null).ConfigureAwait(false).GetAwaiter().GetResult();
                    lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + cbxOrgs.SelectedItem?.ToString() + " - " + I18n.TXT("@Adapt_TALHAO") + "...";
                    _brimetoAg.GetResource<Teltano.BRIMETO.AgAPI.Models.Fields>(_info, null).ConfigureAwait(false).GetAwaiter().GetResult();
                } catch (Exception e) {
                    lbStatus.Text = e.Message;
                    System.Windows.Forms.MessageBox.Show(e.Message, this.Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
                }
                // Cleared before repopulating, because the tree now reflects newly fetched data.
                _haveReadContents = false;
                PopulateBrimetoAgCFTs();
            } catch (Exception e) {
                lbStatus.Text = e.Message;
                System.Windows.Forms.MessageBox.Show(e.Message, this.Text, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
            } finally {
                // The status text is cleared on every exit, so an error message set in a catch
                // stays visible only until this point.
                lbStatus.Text = "";
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            }
        }
    }
}

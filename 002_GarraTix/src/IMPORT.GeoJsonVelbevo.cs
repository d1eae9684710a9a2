/*
 * Turns checked entries in the form's tree into Featuresets for the import step and fills that
 * tree from Velbevo zips or a Brimeto folder. The tree is the shared state: each child node's Name
 * holds a file path, and its colour tracks progress (green while reading, blue when imported and
 * unchecked, red when empty). The Populate methods build the tree first, and the read methods then
 * walk it. The GeoJSON path takes one sample coordinate to settle the target EPSG, reprojects
 * every featureset, adds brand attributes and can also write a shapefile.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Windows.Forms;
using GarraTix.Models;
using Teltano;
using Teltano.WELVEDEX;
using Teltano.FieldData;
using Teltano.GeoAPI;
using Teltano.GeoJson;
using Teltano.ISOXML;
using Teltano.IO;
using Teltano.Licensing;
using Teltano.Shapefile;
using Teltano.JD;
using Teltano.WELBEBEX;
using Teltano.PrecisionPlanting;
using Teltano.PRIVEREX;
using Teltano.BRIMETO;
using AGK_Translation_Loader;

namespace GarraTix
{
    public partial class IMPORT : Form
    {
        #region Funções de Importações

        /// <summary>
        /// Only expanded root nodes are visited, and only their checked children are read; each
        /// result is appended to the caller's LFS, so featuresets from earlier files stay there
        /// even if a later file stops the loop.
        /// </summary>
        void ReadGeoJson(List<Featureset> LFS)
        {
            // The licence is checked before any file is opened, so an unlicensed run throws
            // without touching the tree.
            if (!Licensing.authorized) {
                throw Teltano.Licensing.LicenseProvider.exception;
            }

            foreach (TreeNode node in tree.Nodes)
            {
                if (node.IsExpanded)
                {
                    foreach (TreeNode nodeItem in node.Nodes)
                    {
                        if (nodeItem.Checked)
                        {
                            lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Extrair") + ": " + nodeItem.Text + "...";
                            // Update forces the status strip to repaint, so the message shows
                            // while this long loop still holds the thread.
                            statusStrip.Update();

                            tree.Invoke((Action)(() =>
                            {
                                nodeItem.ForeColor = Color.Green;
                                tree.Update();
                            }));

                            var nomeArq = nodeItem.Name;
                            var str = File.ReadAllText(nomeArq);
                            // The file name without extension is passed to the converter; the
                            // result is tested for its type below before it is cast.
                            var feats = new GEOJSON_IMPORT(secret, null, GEOJSON_IMPORT.OutputFormat.Teltano_Featureset, Path.GetFileNameWithoutExtension(nomeArq)).GeoJson_Converter(str);

                            // The first featureset must exist and hold at least one feature,
                            // because its first feature supplies the sample coordinate; anything
                            // else is treated as an empty file and marked red.
                            if (feats is List<Featureset> && ((List<Featureset>)feats).Count > 0 && ((List<Featureset>)feats)[0].Features.Count > 0)
                            {
                                var lFs = (List<Featureset>)feats;
                                var lpoints = new List<double>();
                                // The sample is the first vertex: the point itself, the first line
                                // point, the first outer-ring vertex, or that of the first polygon
                                // in a multipolygon. Any other geometry type leaves lpoints empty.
                                switch (lFs[0].GeometryType)
                                {
                                    case GeometryType.Point:
                                        var p = (Teltano.GeoAPI.Point)lFs[0].GetFeature(0);
                                        lpoints = new List<double>() { p.point.X, p.point.Y };
                                        break;
                                    case GeometryType.Line:
                                        var l = ((Teltano.GeoAPI.Line)lFs[0].GetFeature(0)).Points[0];
                                        lpoints = new List<double>() { l.X, l.Y };
                                        break;
                                    case GeometryType.Polygon:
                                        var pol = ((Teltano.GeoAPI.Polygon)lFs[0].GetFeature(0)).OuterRing[0];
                                        lpoints = new List<double>() { pol.X, pol.Y };
                                        break;
                                    case GeometryType.MultiPolygon:
                                        var mpol = ((Teltano.GeoAPI.MultiPolygon)lFs[0].GetFeature(0)).Polygons[0].OuterRing[0];
                                        lpoints = new List<double>() { mpol.X, mpol.Y };
                                        break;
                                }
                                
                                bool csChecked = false;
                                // Only a 4326 source is checked. CS_CHECK gets Y before X and may
                                // return a new EPSG_PROJ. With an empty lpoints, csChecked stays
                                // false, so the file is reprojected but nothing from it is added.
                                if (EPSG_ORI == 4326)
                                {

                                    if (lpoints.Count == 2)
                                    {
                                        (csChecked, EPSG_PROJ) = CS_CHECK(lpoints[1], lpoints[0], EPSG_PROJ);
                                    }
                                }
                                else
                                {
                                    // A source that is not 4326 skips the check and sets both
                                    // flags, so the gate below lets it through.
                                    csChecked = true;
                                    _CS_ALLOWED = true;
                                    _CS_CHECKED = true;
                                }
                                
                                // _CS_ALLOWED is not set in the 4326 branch here, so it holds
                                // whatever earlier code left. A false value returns from the whole
                                // import, leaving the remaining checked nodes unread.
                                if (!_CS_ALLOWED)
                                {
                                    return;
                                }

                                foreach (var lfeats in lFs)
                                {
                                    // Each featureset is reprojected on its own from EPSG_ORI to
                                    // EPSG_PROJ; the EPSG, coordinate type and geometry type are
                                    // then copied onto the result.
                                    var lfsNew = CS_Convertion.Reproject(lfeats, EPSG_ORI, EPSG_PROJ);
                                    lfsNew.EPSG = EPSG_PROJ;
                                    lfsNew.CoordinateType = lfeats.CoordinateType;
                                    lfsNew.GeometryType = lfeats.GeometryType;
                                    // A featureset is kept only when the coordinate check passed
                                    // and reprojection left it with features.
                                    if (csChecked == true && lfsNew.Features.Count > 0)
                                    {
                                        var filename = nodeItem.Name;
                                        // Velbevo, Valtra and Massey share the Velbevo attribute
                                        // model.
                                        if (_selectedBrand == Brands.Name.BRIMETO)
                                        {
                                            //Adiciona Atributos da Operacao
                                            lfsNew = Models.BRIMETO.AddCFTAtts(lfsNew, filename);
                                        }
                                        else if (_selectedBrand == Brands.Name.VELBEVO || _selectedBrand == Brands.Name.VALTRA || _selectedBrand == Brands.Name.MASSEY)
                                        {
                                            //Adiciona Atributos da Operacao
                                            lfsNew = Models.VELBEVO.AddCFTAtts(lfsNew, filename);
                                        }

                                        // Unchecking the node means a second run of this loop
                                        // skips a file that is already imported.
                                        tree.Invoke((Action)(() =>
                                        {
                                            nodeItem.Checked = false;
                                            nodeItem.ForeColor = Color.Blue;
                                            tree.Update();
                                        }));

                                        LFS.Add(lfsNew);

                                        //Checar se necessita salvarmos em shp
                                        if (ckbGenerateSHP.Checked || _convert2shp)
                                        {
                                            string dirName = Utils._DataFolder;
                                            string shapefile = nodeItem.Text;
                                            shapefile = IO.RemoveInvalidFilenameChars(shapefile);
                                            // The shapefile is named after the node's display text
                                            // with invalid characters removed, placed in the data
                                            // folder, which is created if it is missing.
                                            shapefile = Path.Combine(dirName, shapefile + ".shp");

                                            lbStatus.Text = I18n.TXT("@Adapt_GRAVANDO") + ":\n" + new FileInfo(shapefile).Name;
                                            statusStrip.Update();
                                            // A failed write marks the item red and is shown; the
                                            // imported featureset stays in LFS and the loop goes on.
                                            try
                                            {
                                                if (!Directory.Exists(dirName))
                                                {
                                                    Directory.CreateDirectory(dirName);
                                                }

                                                Writer.SaveAsSHP(lfsNew, shapefile, 4326);

                                                // _convertSucess only moves from false to true,
                                                // recording that at least one shapefile was written
                                                // in this run.
                                                if (!_convertSucess)
                                                {
                                                    _convertSucess = true;
                                                }
                                            }
                                            catch (Exception e)
                                            {
                                                ShowWriteError(nodeItem, e);
                                            }
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // _anyEmpty records that at least one checked file gave no
                                // features; it is never reset here.
                                _anyEmpty = true;
                                tree.Invoke((Action)(() =>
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

        /// <summary>
        /// Lists files matching the filter (with subfolders if ticked), unzips each into the temp
        /// Velbevo folder and adds a SHAPEFILES root with one child per .shp found.
        /// </summary>
        void PopulateVelbevoZip(string selectedFolder, string filter)
        {
            List<string> lf = IO.BrowseFiles(selectedFolder, ckbSubfolders.Checked, filter);

            string mbrand = "Velbevo";

            var folderName = Path.Combine(Path.GetTempPath(), mbrand);
            // The temp Velbevo folder is emptied first so files from an earlier run are not listed
            // again.
            IO.DeleteFolderRecursively2(folderName);
            var res = new List<string>();
            foreach (var f in lf)
            {
                // A zip that fails to unzip adds nothing and is skipped silently, because
                // ReadVelbevoZip catches every exception.
                res.AddRange(ReadVelbevoZip(f, mbrand));
            }

            if (res.Count > 0)
            {
                // The root is added next to any nodes already in the tree; its key and text are
                // both SHAPEFILES.
                TreeNode Root = tree.Nodes.Add("SHAPEFILES", "SHAPEFILES");

                foreach (var r in res)
                {
                    // Node key is the full path; the text drops the temp folder part, e.g.
                    // "<temp>\Velbevo\f1\a.shp" shows as "\f1\a.shp".
                    var name = r.Replace(folderName, "");
                    // The full path is stored as the node key, and the read overload uses that key
                    // as the file to open.
                    Root.Nodes.Add(r, name);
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
                // The message is set directly rather than through I18n, and no repaint is forced,
                // so it shows on the next paint.
                lbStatus.Text = "Nenhum arquivo encontrado na pasta";
                return;
            }
        }

        /// <summary>
        /// Unzips one archive into the given folder and lists only the .shp files at its top level,
        /// not in subfolders. Any exception yields an empty list.
        /// </summary>
        internal List<string> ReadVelbevoZip(string zipFile, string specificFolder)
        {
            var lf = new List<string>();
            try
            {
                var folder_unzip = ZIP.Unzip(zipFile, true, specificFolder);
                lf = IO.BrowseFiles(folder_unzip, false, "*.shp");
            }
            catch
            {

            }

            return lf;
        }

        /// <summary>
        /// Same node walk and colours as the GeoJSON import; each node key is a .shp path read and
        /// reprojected by the Velbevo model.
        /// </summary>
        void ReadVelbevoZip(List<Featureset> LFS)
        {
            foreach (TreeNode node in tree.Nodes) //Percorrendo nós raízes
            {
                if (node.IsExpanded) //Verificando se o nó está expandido
                {
                    foreach (TreeNode nodeItem in node.Nodes) //Percorrendo nós filhos do nó raíz selecionado
                    {
                        if (nodeItem.Checked) //Verificando se o nó filho está selecionado
                        {
                            //Dados do ZIP (VELBEVO)
                            string filename = nodeItem.Name;

                            List<Featureset> FS = new List<Featureset>();
                            // The empty list created above is replaced by the model's result; the
                            // model does the reading and the reprojection from EPSG_ORI to
                            // EPSG_PROJ.
                            FS = Models.VELBEVO.ReadVelbevoZip(filename, EPSG_ORI, EPSG_PROJ);

                            // One .shp can yield several featuresets; all are added to LFS
                            // together, or the node is marked red when there are none.
                            if (FS.Count > 0)
                            {
                                tree.Invoke((Action)(() =>
                                {
                                    nodeItem.Checked = false;
                                    nodeItem.ForeColor = Color.Blue;
                                    tree.Update();
                                }));

                                LFS.AddRange(FS);
                            }
                            else
                            {
                                tree.Invoke((Action)(() =>
                                {
                                    nodeItem.ForeColor = Color.Red;
                                    tree.Update();
                                }));

                                // Unlike the GeoJSON path, an empty result here shows the status
                                // message but does not set _anyEmpty.
                                lbStatus.Text = I18n.TXT("@Adapt_lbStatus_Vazio");
                                statusStrip.Update();
                            }

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Opens the folder as a Brimeto display card and keeps the instance in _impInstance for
        /// the import step.
        /// </summary>
        void PopulateAgData(string selectedFolder)
        {
            //instanciando objeto
            var trm = new Models.BRIMETO(selectedFolder, EPSG_PROJ);

            //guardando referencia
            _impInstance = trm;

            // _impInstance is kept even when the card cannot be created; only a successful
            // InstanciaCartao fills the tree from summaryR.
            if (trm.InstanciaCartao())
            {
                this.PopulateBrimeto(trm.summaryR);

                // LimpaNodesVazios runs on the tree before the count check, so the tree is enabled
                // only if nodes remain after it.
                LimpaNodesVazios(tree);

                if (tree.Nodes.Count > 0)
                {
                    tree.Enabled = true;
                    tree.ExpandAll();
                    tree.Nodes[0].EnsureVisible();
                }
            }
            else
            {
                // A folder that fails the card check leaves the tree as it was and shows the
                // translated invalid-folder message.
                lbStatus.Text = I18n.TXT("@InvalidFolder");
                statusStrip.Update();
            }
        }
        #endregion
    }
}

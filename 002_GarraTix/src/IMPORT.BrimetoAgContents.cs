/*
 * Loads one organization's resources through the _brimetoAg client and builds a client, farm and
 * field tree from the lists it already holds. GetBrimetoAgContents fetches resources for the
 * organization selected in cbxOrgs and reports progress in lbStatus. Once _haveReadContents is
 * set, later calls do nothing. PopulateBrimetoAgCFTs fills the tree from the _LClients, _LFarms
 * and _LFields lists. Each field node keeps its field object as its Tag.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using AGK_Translation_Loader;
using GarraTix.Models;
using Teltano.BRIMETO.AgAPI.Models;

namespace GarraTix
{
    public partial class IMPORT : Form
    {
        private void GetBrimetoAgContents(Boolean landMarks = false)
        {
            // Fetching happens only while the flag is unset; the flag is set further down, after
            // the requests.
            if (!_haveReadContents)
            {
                Cursor.Current = Cursors.WaitCursor;
                var org_idx = cbxOrgs.SelectedIndex;
                var id = _brimetoAg._LOrgs[org_idx].Id;
                try
                {
                    lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + cbxOrgs.SelectedItem?.ToString() + " - Boundaries...";
                    // Each request blocks the UI thread until it completes, and the requests run
                    // one after another. An exception jumps straight to the catch, so none of the
                    // later resources are requested.
                    _brimetoAg.GetResource<Boundaries>(id, null).ConfigureAwait(false).GetAwaiter().GetResult();
                    lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + cbxOrgs.SelectedItem?.ToString() + " - GuidanceLines...";
                    _brimetoAg.GetResource<GuidanceLines>(id, null).ConfigureAwait(false).GetAwaiter().GetResult();
                    if (landMarks)
                    {
                        lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + cbxOrgs.SelectedItem?.ToString() + " - Landmarks...";
                        _brimetoAg.GetResource<Landmarks>(id, null).ConfigureAwait(false).GetAwaiter().GetResult();
                    }
                    lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + cbxOrgs.SelectedItem?.ToString() + " - CropZones...";
                    _brimetoAg.GetResource<CropZones>(id, null).ConfigureAwait(false).GetAwaiter().GetResult();
                    lbStatus.Text = I18n.TXT("@ObtendoDados") + ": " + cbxOrgs.SelectedItem?.ToString() + " - Tasks...";
                    _brimetoAg.GetResource<FieldOperations>(id, null).ConfigureAwait(false).GetAwaiter().GetResult();
                }
                catch (Exception ex)
                {
                    // The error is shown but not rethrown, so the flag check below still runs on
                    // whatever loaded before the failure.
                    MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
                // A single non-null list is enough to set the flag. After a partial load, later
                // calls will not fetch the remaining resources.
                if (_brimetoAg._LBoundaries != null || _brimetoAg._LGuidances != null || _brimetoAg._LLandmarks != null || _brimetoAg._LCropZones != null || _brimetoAg._LFieldOperations != null)
                {
                    _haveReadContents = true;
                }
                Cursor.Current = Cursors.Default;
                lbStatus.Text = "";
            }
        }

        private void PopulateBrimetoAgCFTs()
        {
            tree.Nodes.Clear();
            // Clients with an empty FarmIds array get no node, and neither do their farms.
            foreach (var client in _brimetoAg._LClients.Where(c => c.FarmIds.Length > 0))
            {
                TreeNode tNoClient = tree.Nodes.Add(client.Name);
                foreach (var farm in _brimetoAg._LFarms.Where(f => client.FarmIds.Contains(f.Id)).OrderBy(f => f.Name).ToList())
                {
                    TreeNode tNoFarm = tNoClient.Nodes.Add(farm.Name);
                    foreach (var field in _brimetoAg._LFields.Where(f => farm.FieldIds.Contains(f.Id)).OrderBy(f => f.Name).ToList())
                    {
                        TreeNode tNoField = tNoFarm.Nodes.Add(field.Name);
                        // Only field nodes get a Tag.
                        tNoField.Tag = field;
                    }
                }
            }
            // Expansion, clean-up and scrolling run only when at least one client node was added.
            if (tree.Nodes.Count > 0)
            {
                tree.ExpandAll();
                LimpaNodesVazios(tree);
                AddTempNode();
                tree.Nodes[0].EnsureVisible();
            }
        }
    }
}

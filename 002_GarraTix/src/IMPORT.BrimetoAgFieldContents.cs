/*
 * Fills a field's tree node with child nodes for the field's boundaries, landmarks, guidance lines
 * and field operations, all read from lists already cached on _brimetoAg. Landmarks are each
 * fetched again from the service, at most twenty requests at a time, with the calling thread
 * blocked until all finish. The results are sorted by geometry type into obstacle, adaptive-path
 * and flag nodes. Children are added in a fixed order: boundaries, obstacles, adaptive paths,
 * flags, guidance lines, then operations. Each node's Tag holds the model object or list it stands
 * for.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO.Compression;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Linq;

namespace GarraTix
{
    public partial class IMPORT : System.Windows.Forms.Form
    {
        /// <summary>
        /// Any cached list that is null gives a null result through the ?. operators, and ?.Count
        /// &gt; 0 is then false, so that category is skipped rather than throwing.
        /// </summary>
        private void PopulateBrimetoAgFieldContents(Teltano.BRIMETO.AgAPI.Models.Field field, TreeNode nodeTal)
        {
            List<Teltano.BRIMETO.AgAPI.Models.Boundary> LBoundaries = _brimetoAg._LBoundaries?.Where(x => x.IsRetired == false && x.FieldId == field.Id).ToList();
            if (LBoundaries?.Count > 0)
            {
                string key = "(" + Models.BRIMETO.NomeAmigavel("Boundary") + ")";
                // All non-retired boundaries of the field share one node whose Tag is the whole
                // list.
                nodeTal.Nodes.Add(key.ToLowerInvariant(), key).Tag = LBoundaries;
            }

            // Sorted by name, and within the same name the most recently modified comes first.
            List<Teltano.BRIMETO.AgAPI.Models.Landmark> LLandmarks = _brimetoAg._LLandmarks?.Where(x => x.IsRetired == false && x.FieldId == field.Id).OrderBy(y => y.Name).ThenByDescending(y => y.ModifiedAt).ToList();
            if (LLandmarks?.Count > 0)
            {
                List<Teltano.BRIMETO.AgAPI.Models.Landmark> AdaptivePath = new List<Teltano.BRIMETO.AgAPI.Models.Landmark>();
                List<Teltano.BRIMETO.AgAPI.Models.Landmark> Obstacle = new List<Teltano.BRIMETO.AgAPI.Models.Landmark>();
                List<Teltano.BRIMETO.AgAPI.Models.Landmark> Flag = new List<Teltano.BRIMETO.AgAPI.Models.Landmark>();
                int maxConcurrency = 20; // Set the maximum number of concurrent tasks
                SemaphoreSlim semaphore = new SemaphoreSlim(maxConcurrency);
                List<Task<object>> tasks = new List<Task<object>>();
                foreach (Teltano.BRIMETO.AgAPI.Models.Landmark item in LLandmarks)
                {
                    // This blocks the caller until a slot is free. Each slot is released by the
                    // continuation when its request completes, whether it succeeds or fails.
                    semaphore.WaitAsync().ConfigureAwait(false).GetAwaiter().GetResult();
                    // This uses the organisation at the combo box's selected index, so an
                    // organisation must be selected.
                    Task<object> landmarkTask = _brimetoAg.GetResource<Teltano.BRIMETO.AgAPI.Models.Landmark>(_brimetoAg._LOrgs[cbxOrgs.SelectedIndex].Id, item.Id);
                    landmarkTask.ContinueWith(_ => semaphore.Release());
                    tasks.Add(landmarkTask);
                }
                // If any request failed, this rethrows and no landmark nodes are added.
                Task.WhenAll(tasks).ConfigureAwait(false).GetAwaiter().GetResult();
                foreach (Task<object> task in tasks)
                {
                    // Results are read in the same order as LLandmarks, so each category keeps the
                    // name and date order. Geometry types other than the four checked are dropped.
                    dynamic result = task.Result;
                    if (result.Geometry.Type == "LineString")
                    {
                        AdaptivePath.Add(result);
                    }
                    else if (result.Geometry.Type == "Point")
                    {
                        Flag.Add(result);
                    }
                    else if (result.Geometry.Type == "Polygon" || result.Geometry.Type == "MultiPolygon")
                    {
                        Obstacle.Add(result);
                    }
                }
                if (Obstacle.Count > 0)
                {
                    string key = "(" + Models.BRIMETO.NomeAmigavel("Obstacle") + ")";
                    nodeTal.Nodes.Add(key.ToLowerInvariant(), key).Tag = Obstacle;
                }
                if (AdaptivePath.Count > 0)
                {
                    // There is one node per distinct name. For example, three "Path A" landmarks
                    // become a single node tagged with all three.
                    foreach (IGrouping<string, Teltano.BRIMETO.AgAPI.Models.Landmark> p in AdaptivePath.OrderBy(x => x.Name).GroupBy(x => x.Name).ToList())
                    {
                        string key = "(" + Models.BRIMETO.NomeAmigavel("Adaptive") + ") " + p.Key;
                        nodeTal.Nodes.Add(key.ToLowerInvariant(), key).Tag = p.ToList();
                    }
                }
                if (Flag.Count > 0)
                {
                    string key = "(" + Models.BRIMETO.NomeAmigavel("Flag") + ")";
                    nodeTal.Nodes.Add(key.ToLowerInvariant(), key).Tag = Flag;
                }
            }

            List<Teltano.BRIMETO.AgAPI.Models.GuidanceLine> LGuidances = _brimetoAg._LGuidances?.Where(x => x.IsRetired == false && x.FieldId == field.Id).OrderBy(y => y.Name).ThenByDescending(y => y.ModifiedAt).ToList();
            if (LGuidances?.Count > 0)
            {
                foreach (Teltano.BRIMETO.AgAPI.Models.GuidanceLine item in LGuidances)
                {
                    string text = "(AB) " + item.Name;
                    string nodeKey = text;
                    int index = 1;
                    // This keeps keys unique among the siblings: a second "(AB) North" becomes
                    // "(AB) North 1", and a third becomes "(AB) North 2".
                    while (nodeTal.Nodes.ContainsKey(nodeKey))
                    {
                        nodeKey = text + " " + index++;
                    }
                    nodeTal.Nodes.Add(nodeKey, nodeKey).Tag = item;
                }
            }

            // Crop zones are not filtered on IsRetired, unlike the other lists.
            List<Teltano.BRIMETO.AgAPI.Models.CropZone> LCropZones = _brimetoAg._LCropZones?.Where(x => x.FieldId == field.Id).ToList();
            if (LCropZones?.Count > 0)
            {
                LCropZones.ToString();
                // These are the operations belonging to any of the field's crop zones, oldest
                // modification first, with ties ordered by name descending.
                List<Teltano.BRIMETO.AgAPI.Models.FieldOperation> LOperacoes = _brimetoAg._LFieldOperations?.Where(x => LCropZones.Any(y => y.Id == x.CropZoneId)).OrderBy(y => y.ModifiedAt).ThenByDescending(y => y.Name).ToList();
                if (LOperacoes?.Count > 0)
                {
                    foreach (Teltano.BRIMETO.AgAPI.Models.FieldOperation item in LOperacoes)
                    {
                        // The label ends with the modification time converted to local time.
                        string text = "(" + Models.BRIMETO.NomeAmigavel(item.OperationType) + ") " + item.Name + " (" + item.ModifiedAt.ToLocalTime().ToString() + ")";
                        nodeTal.Nodes.Add(text.ToLowerInvariant(), text).Tag = item;
                    }
                }
            }
        }
    }
}

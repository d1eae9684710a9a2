/*
 * Converts a Teltano field into an ADAPT ApplicationDataModel and writes it out through the plugin
 * created in LoadPlugin. The field's content includes client, farm and field names, boundaries,
 * headlands, AB lines, AB curves and grouped adaptive curves. The constructor runs a license
 * check. ExportPP2020 refuses to run without it; otherwise it finds or creates the grower, farm
 * and field chain in the catalog, lets the Add* helpers attach boundary and guidance objects to
 * that field, and then calls the plugin's Export. The model, catalog and the name lists
 * LCurvesNames, LFlagsNames and boundaryList live on the instance, so later calls on the same
 * object add to the same catalog and can see names used earlier.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PrecisionPlanting.ADAPT._2020;
using Teltano.FieldData;
using Point = Teltano.FieldData.Point;
using Teltano.GeoAPI;
using AgGateway.ADAPT.PluginManager;

using Teltano.Licensing;

// ReSharper disable once CheckNamespace
namespace PP_UI
{
    internal class PP_EXPORT
    {
        string _pluginsPath;
        string _outputPath;
        /// <summary>
        /// Created on the first ExportPP2020 call and reused by every later call; _catalog refers
        /// to its Catalog, and all helpers write into these two objects.
        /// </summary>
        AgGateway.ADAPT.ApplicationDataModel.ADM.ApplicationDataModel _dataModel;
        AgGateway.ADAPT.ApplicationDataModel.ADM.Catalog _catalog;
        PluginFactory _pluginFactory;
		AgGateway.ADAPT.ApplicationDataModel.ADM.IPlugin _adaptPlugin;
        /// <summary>
        /// Set on each export call; when true, curve point lists go through
        /// Espacamento_Minimo(15.0) before conversion, otherwise the points are used as given.
        /// </summary>
        bool _ipts;
        /// <summary>
        /// Fixed once by the license check in the constructor; ExportPP2020 returns false
        /// immediately while it is false.
        /// </summary>
        public bool authorized
        {
            get;
            private set;
        }
        /// <summary>
        /// Count of distinct adaptive Group keys in the current export; AddAdaptiveCurve appends a
        /// group suffix to a repeated name only when this is greater than 1.
        /// </summary>
        int adaptiveGroups;
        /// <summary>
        /// Names already given to guidance groups; the AB line and AB curve helpers test it to
        /// build unique names, and ExportPP2020 replaces it with an empty list before adaptive
        /// curves are added.
        /// </summary>
        List<string> LCurvesNames = new List<string>();
        /// <summary>
        /// Flag names used so far, compared without regard to letter case by AddFlags; nothing
        /// clears it, so names stay reserved for the lifetime of the instance.
        /// </summary>
        List<string> LFlagsNames = new List<string>();
        /// <summary>
        /// Pairs of a tag (EXT_BND, EXT_HEAD or INT_HEAD) and a display name, appended by
        /// CreateFieldBoundary for each external boundary and headland polygon it writes.
        /// </summary>
        List<List<string>> boundaryList = new List<List<string>>();
        /// <summary>
        /// Product switch read by CreateFieldBoundary: the value "/LP" makes it build numbered
        /// names from the external boundary's name instead of using each item's own name.
        /// </summary>
        string _product = string.Empty;

        /// <summary>
        /// The provider is initialized with the secret before the feature check so ValidateFeature
        /// runs against it; the outcome decides whether this instance can ever export.
        /// </summary>
        public PP_EXPORT(string secret, string pluginsPath, string outputPath, string product = "/AGROCAD")
        {
            LicenseProvider.Initialize(secret, "");
            authorized = LicenseProvider.ValidateFeature("PP-EXP");
            _pluginsPath = pluginsPath;
            _outputPath = outputPath;
            _product = product;
        }
        /// <summary>
        /// Receives LicenseProvider.exception when an export is refused for lack of authorization;
        /// other failures return false without touching it.
        /// </summary>
        public System.Exception _exception = null;

        /// <summary>
        /// Returns true only when the plugin's Export completes without throwing. Returns false
        /// when unauthorized, when client, farm or field name is null or empty, or when Export
        /// throws. An exception from LoadPlugin is not caught here and reaches the caller.
        /// Boundaries are added before AB lines, AB curves and adaptive groups, which fixes the
        /// order in which names are claimed in LCurvesNames.
        /// </summary>
        public bool ExportPP2020(Field cField, bool ipts = true)
        {
            if (!authorized)
            {
                _exception = LicenseProvider.exception;
                return false;
            }

            _ipts = ipts;
			// A new plugin object is built on every call, while the data model below is reused.
			LoadPlugin();

            // Because the model survives between calls, a second export on the same instance
            // writes the fields added earlier again, together with the new one.
            if ((_dataModel == null))
            {
                _dataModel = new AgGateway.ADAPT.ApplicationDataModel.ADM.ApplicationDataModel();
                _catalog = _dataModel.Catalog = new AgGateway.ADAPT.ApplicationDataModel.ADM.Catalog();
            }
			_catalog.Description = "TELTANO";

			string clientName = cField.ClientName;
			string farmName = cField.FarmName;
			string fieldName = cField.FieldName;

			// The single | evaluates all three checks; any missing name stops the export before a
			// grower, farm or field is added to the catalog.
			if (string.IsNullOrEmpty(clientName) | string.IsNullOrEmpty(farmName) | string.IsNullOrEmpty(fieldName))
				return false;       

            // Returns the existing catalog field when the three names already match, so exporting
            // the same field twice attaches new objects to the same ADAPT field.
            var adaptField = CFFSetup(clientName, farmName, fieldName);

            // ReSharper disable once InconsistentNaming
            var LExtBnd = new List<Boundary>();
            // ReSharper disable once InconsistentNaming
            var LIntBnd = new List<Boundary>();
            // ReSharper disable once InconsistentNaming
            var LExtHead = new List<Headland>();
            // ReSharper disable once InconsistentNaming
            var LIntHead = new List<Headland>();
            bool hasAdaptive = false;
            bool hasLine = false;
            bool hasCurve = false;
            bool hasBoundary = false;

            // A null list makes ?.Count null, and the lifted comparison with 0 is then false, so a
            // missing collection counts as empty in each of these checks.
            if (cField.Adaptives?.Count > 0)
            {
                hasAdaptive = true;
            }
            if (cField.ABLines?.Count > 0)
            {
                hasLine = true;
            }
            if (cField.ABCurves?.Count > 0)
            {
                hasCurve = true;
            }
            if (cField.Boundaries?.Count > 0)
            {
                // Internal boundaries and all headlands are collected only when at least one
                // external boundary exists; with none, no boundary data is exported at all.
                LExtBnd = cField.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.EXTERNAL).ToList();
                if (LExtBnd.Count > 0)
                {
                    hasBoundary = true;
                    // Headlands are split by the same EXTERNAL/INTERNAL type used for boundaries,
                    // and a null Headlands list becomes an empty list so later counts and loops
                    // work.
                    LExtHead = cField.Headlands?.Where(x => x.Type == Boundary.BoundaryType.EXTERNAL).ToList() ?? new List<Headland>();
                    int ExtHeadCount = LExtHead.Count;
                    LIntBnd = cField.Boundaries?.Where(x => x.Type == Boundary.BoundaryType.INTERNAL).ToList();
                    if (LIntBnd.Count > 0)
                    {
                        LIntHead = cField.Headlands?.Where(x => x.Type == Boundary.BoundaryType.INTERNAL).ToList() ?? new List<Headland>();
                        int IntHeadCount = LIntHead.Count;
                    }
                }
            }
            if (hasBoundary)
            {
                // AddBoundary removes any earlier boundary of this field before adding the new
                // one, so a repeated export replaces rather than stacks boundaries.
                AddBoundary(adaptField, _catalog, LExtBnd, LIntBnd, LExtHead, LIntHead);
            }
            if (hasLine)
            {
                // Each AB line gets its own guidance group; names are made unique against
                // LCurvesNames in the order the lines appear.
                foreach (var line in cField.ABLines)
                {
                    AddAbLine(adaptField, _catalog, line);
                }
            }
            if (hasCurve)
            {
                foreach (var line in cField.ABCurves)
                {
                    AddAbCurve(adaptField, _catalog, line);
                }
            }

            if (hasAdaptive)
            {
                // Adaptive group names are therefore checked only against each other, not against
                // the AB line and curve names claimed above in this call.
                LCurvesNames = new List<string>();
                // Ordering by key decides which group keeps the plain name: groups "00" and "01"
                // that share the most common name "Guide" produce "Guide" and then "Guide 01".
                List<IGrouping<string, AdaptiveCurve>> adap = cField.Adaptives.GroupBy(x => x.Group).OrderBy(x => x.Key).ToList();
                // Must be set before the loop because AddAdaptiveCurve reads it to decide on group
                // suffixes.
                adaptiveGroups = adap.Count;
				foreach (var adaptiveGroup in adap)
				{
					AddAdaptiveCurve(adaptField, _catalog, adaptiveGroup.ToList());
				}
			}
			try
			{
				// Writes the whole accumulated model to _outputPath; any exception is turned into
				// a false result.
				_adaptPlugin.Export(_dataModel, _outputPath, null);
			}
			catch (Exception)
			{
				return false;
			}

			return true;
        }

        /// <summary>
        /// Creates the plugin and initializes it with a null argument; any exception raised by
        /// either step propagates to the caller of ExportPP2020.
        /// </summary>
        private void LoadPlugin()
        {
            try
            {
                _adaptPlugin = new Plugin();
                _adaptPlugin.Initialize(null);
            }
            catch (Exception e)
            {
                throw e;
            }
        }

        #region private functions
        /// <summary>
        /// Find-or-create for the grower, farm and field chain. The grower is matched by Name
        /// across the catalog, the farm by Description among farms whose GrowerId is the grower's
        /// ReferenceId, and the field by Description among that farm's fields. New farms and fields
        /// get one Unspecified TimeScope stamped with the current time at both ends. Example:
        /// exporting "F1" twice for the same client and farm returns the same Field object the
        /// second time.
        /// </summary>
        private AgGateway.ADAPT.ApplicationDataModel.Logistics.Field CFFSetup(string clientName, string farmName, string fieldName)
        {
            AgGateway.ADAPT.ApplicationDataModel.Logistics.Grower newClient = null;
            AgGateway.ADAPT.ApplicationDataModel.Logistics.Farm newFarm = null;
            AgGateway.ADAPT.ApplicationDataModel.Logistics.Field field = null;

            AgGateway.ADAPT.ApplicationDataModel.Logistics.Grower client = _catalog.Growers.Find(x => x.Name == clientName);

            if (client == null)
            {
                newClient = new AgGateway.ADAPT.ApplicationDataModel.Logistics.Grower();
                newClient.Name = clientName;
                _catalog.Growers.Add(newClient);
            }
            else
            {
                newClient = client;
            }

            AgGateway.ADAPT.ApplicationDataModel.Logistics.Farm farm = null;

            // The farm search is scoped to this grower, so two growers can each own a farm with
            // the same description without being merged.
            List<AgGateway.ADAPT.ApplicationDataModel.Logistics.Farm> lfarm = _catalog.Farms.FindAll(x => x.GrowerId == newClient.Id.ReferenceId);

            if (lfarm.Count > 0)
            {
                farm = lfarm.Find(x => x.Description == farmName);
            }

            // One branch covers both cases: the grower has no farms, or none of them has this
            // description.
            if (lfarm.Count == 0 | farm == null)
            {
                newFarm = new AgGateway.ADAPT.ApplicationDataModel.Logistics.Farm();
                newFarm.Description = farmName;
                newFarm.GrowerId = newClient.Id.ReferenceId;
                newFarm.TimeScopes = new List<AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope>() { new AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope() { DateContext = AgGateway.ADAPT.ApplicationDataModel.Common.DateContextEnum.Unspecified, TimeStamp1 = DateTime.Now, TimeStamp2 = DateTime.Now } };

                _catalog.Farms.Add(newFarm);
            }
            else
            {
                newFarm = farm;
            }

            AgGateway.ADAPT.ApplicationDataModel.Logistics.Field tmpField = null;
            // The field search is scoped to this farm in the same way, so equal field descriptions
            // on different farms stay separate.
            List<AgGateway.ADAPT.ApplicationDataModel.Logistics.Field> fld = _catalog.Fields.FindAll(x => x.FarmId == newFarm.Id.ReferenceId);

            if (fld.Count > 0)
            {
                tmpField = fld.Find(x => x.Description == fieldName);
            }

            if (fld.Count == 0 | tmpField == null)
            {
                field = new AgGateway.ADAPT.ApplicationDataModel.Logistics.Field();
                field.Description = fieldName;
                field.FarmId = newFarm.Id.ReferenceId;
                field.GrowerId = newClient.Id.ReferenceId;
                // The new field also records the grower's ReferenceId directly, alongside the farm
                // link.
                field.TimeScopes = new List<AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope>() { new AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope() { DateContext = AgGateway.ADAPT.ApplicationDataModel.Common.DateContextEnum.Unspecified, TimeStamp1 = DateTime.Now, TimeStamp2 = DateTime.Now } };

                _catalog.Fields.Add(field);
            }
            else
            {
                field = tmpField;
            }

            return field;
        }

        /// <summary>
        /// Adds one ShapeReferenceLayer per distinct flag Name, holding all points with that name
        /// as one MultiPoint. The existing reference layers are copied into a new list, the new
        /// layers are appended, and the list is assigned back to the model, so layers already
        /// present are kept.
        /// </summary>
        private void AddFlags(AgGateway.ADAPT.ApplicationDataModel.Logistics.Field field, List<Flag> flags)
        {
            List<AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers.ReferenceLayer> refLayers = _dataModel.ReferenceLayers?.ToList() ?? new List<AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers.ReferenceLayer>();

            // Grouping uses the exact Name, while the uniqueness check below ignores letter case,
            // so "Rock" and "rock" form two groups that end up with different names.
            var flgsGrp = flags.GroupBy(x => x.Name).ToList();
            foreach (var flg in flgsGrp)
            {
                string flagID = Guid.NewGuid().ToString();
                string flagName = flg.Key;
                string referenceFlagName = flg.Key;
                int count = 1;

                // If "Rock" is taken in any letter case, the loop tries "Rock 1", then "Rock 2",
                // and so on until a free name is found.
                while (LFlagsNames.Exists(x => x.ToLowerInvariant() == flagName.ToLowerInvariant()))
                {
                    flagName = referenceFlagName + " " + count.ToString();
                    count++;
                }

                // The chosen name is reserved before the layer is built, so later groups in this
                // call and later calls avoid it.
                LFlagsNames.Add(flagName);

                var points = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();

                foreach (var pt in flg)
                {
                    points.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point() { X = pt.Point.X, Y = pt.Point.Y });
                }

                // The layer is tagged with three context items (flag type, a fresh flag id and the
                // unique flag name). BoundingPolygon is a ring of five copies of the group's first
                // point; points[0] exists because a GroupBy group always has at least one element.
                var reftmp = new AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers.ShapeReferenceLayer
                {
                    Description = "Flags",
                    FieldIds = new List<int>() { field.Id.ReferenceId },
                    ContextItems = new List<AgGateway.ADAPT.ApplicationDataModel.Common.ContextItem>() { new AgGateway.ADAPT.ApplicationDataModel.Common.ContextItem() { Code = "FlagType", Value = "FlagType.Point" },
                                                                                                            new AgGateway.ADAPT.ApplicationDataModel.Common.ContextItem() { Code = "NamedFlagId", Value = flagID },
                                                                                                            new AgGateway.ADAPT.ApplicationDataModel.Common.ContextItem() { Code = "NamedFlagName", Value = flagName }
                                                                                                          },
                    TimeScopes = new List<AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope>() { new AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope() { DateContext = AgGateway.ADAPT.ApplicationDataModel.Common.DateContextEnum.Unspecified, TimeStamp1 = DateTime.Now, TimeStamp2 = DateTime.Now } },
                    BoundingPolygon = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon() { ExteriorRing = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing() { Points = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>() { points[0], points[0], points[0], points[0], points[0] } } },
                    ShapeLookups = new List<AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers.ShapeLookup>() { new AgGateway.ADAPT.ApplicationDataModel.ReferenceLayers.ShapeLookup() { Shape = new AgGateway.ADAPT.ApplicationDataModel.Shapes.MultiPoint() { Points = points } } }
                };

                var id = new AgGateway.ADAPT.ApplicationDataModel.Common.UniqueId()
                {
                    Id = Guid.NewGuid().ToString(),
                    IdType = AgGateway.ADAPT.ApplicationDataModel.Common.IdTypeEnum.Unknown
                };
                reftmp.Id.UniqueIds.Add(id);
                // The description becomes "Flags" followed by the GUID that was just added as the
                // layer's unique id.
                reftmp.Description += id.Id;

                refLayers.Add(reftmp);

            }

            _dataModel.ReferenceLayers = refLayers;
        }

        /// <summary>
        /// Turns one ABLine into a straight-track AbLine pattern inside a guidance group of its own
        /// and links that group to the field.
        /// </summary>
        private void AddAbLine(AgGateway.ADAPT.ApplicationDataModel.Logistics.Field field, AgGateway.ADAPT.ApplicationDataModel.ADM.Catalog adaptCatalog, ABLine line)
        {

            string abName = line.Name;

            if (string.IsNullOrEmpty(abName))
            {
                abName = "AB Line";
            }

            if (!LCurvesNames.Contains(abName))
            {
                LCurvesNames.Add(abName);
            }
            else
            {
                // The suffix counts stored names that start with abName: with ["A"] stored, a
                // second "A" becomes "A 2"; with ["A", "A 2"] a third becomes "A 3". Any other
                // stored name beginning with the same text also adds to the count.
                int count = LCurvesNames.FindAll(x => x.StartsWith(abName)).Count;
                abName = abName + " " + (count + 1).ToString();
                LCurvesNames.Add(abName);
            }

            // The pattern's Description takes line.Name as given, while the group created below
            // carries the unique name from abName.
            var abLine = new AgGateway.ADAPT.ApplicationDataModel.Guidance.AbLine
            {
                Description = line.Name,
                A = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = line.A.X, Y = line.A.Y },
                B = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = line.B.X, Y = line.B.Y },
                GpsSource = new AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSource()
                {
                    SourceType = AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSourceEnum.Teltano
                },
                GuidancePatternType = AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidancePatternTypeEnum.StraightTrack
            };

            var grp = new AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidanceGroup() { Description = abName };

            // The pattern goes into the catalog, the group refers to it by ReferenceId, and the
            // field refers to the group; all three links are needed for the line to be reached
            // from the field.
            adaptCatalog.GuidancePatterns.Add(abLine);
            grp.GuidancePatternIds.Add(abLine.Id.ReferenceId);
            adaptCatalog.GuidanceGroups.Add(grp);
            field.GuidanceGroupIds.Add(grp.Id.ReferenceId);
        }

        /// <summary>
        /// Same naming and linking as AddAbLine, but produces a Curve pattern whose shape is a
        /// single LineString, with five swaths on each side.
        /// </summary>
        private void AddAbCurve(AgGateway.ADAPT.ApplicationDataModel.Logistics.Field field, AgGateway.ADAPT.ApplicationDataModel.ADM.Catalog adaptCatalog, ABCurve line)
        {
            string abName = line.Name;

            if (string.IsNullOrEmpty(abName))
            {
                abName = "AB Curve";
            }

            if (!LCurvesNames.Contains(abName))
            {
                LCurvesNames.Add(abName);
            }
            else
            {
                // Uses the same prefix-count rule as AddAbLine: a second "AB Curve" becomes "AB
                // Curve 2".
                int count = LCurvesNames.FindAll(x => x.StartsWith(abName)).Count;
                abName = abName + " " + (count + 1).ToString();
                LCurvesNames.Add(abName);
            }

            List<Teltano.FieldData.Point> lpts = null;
            // _ipts picks between the list returned by Espacamento_Minimo(15.0) and the curve's
            // own point list.
            if (_ipts)
            {
                lpts = line.Points.Espacamento_Minimo(15.0);
            }
            else
            {
                lpts = line.Points;
            }


            // Only X and Y are copied into the ADAPT points; Z is not carried over here.
            List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> l_pt2 = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
            foreach (var pt in lpts)
            {
                l_pt2.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
            }

            // NumberOfSegments is counted from line.Points, not from lpts, so it follows the
            // source curve even when the points were reduced.
            var abCurve = new AgGateway.ADAPT.ApplicationDataModel.Guidance.AbCurve
            {
                Description = abName,
                NumberOfSegments = line.Points.Count - 1,
                GpsSource = new AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSource()
                {
                    SourceType = AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSourceEnum.Teltano
                },
                GuidancePatternType = AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidancePatternTypeEnum.Curve,
                NumbersOfSwathsLeft = 5,
                NumbersOfSwathsRight = 5,
                Shape = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.LineString>() { new AgGateway.ADAPT.ApplicationDataModel.Shapes.LineString() { Id = 0, Points = l_pt2 } },
            };

            var grp = new AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidanceGroup() { Description = abName };

            adaptCatalog.GuidancePatterns.Add(abCurve);
            grp.GuidancePatternIds.Add(abCurve.Id.ReferenceId);
            adaptCatalog.GuidanceGroups.Add(grp);
            field.GuidanceGroupIds.Add(grp.Id.ReferenceId);
        }

        /// <summary>
        /// Exports one adaptive group as a single GuidanceGroup holding one Curve pattern per
        /// AdaptiveCurve. lines[0] is read, so the list must be non-empty; groups produced by
        /// GroupBy always are. The name comes from FindMostCommonName over the group.
        /// </summary>
        private void AddAdaptiveCurve(AgGateway.ADAPT.ApplicationDataModel.Logistics.Field field, AgGateway.ADAPT.ApplicationDataModel.ADM.Catalog adaptCatalog, List<AdaptiveCurve> lines)
        {
            string abName = lines.FindMostCommonName();
            string group = lines[0].Group.ToString();

            // An empty name or "CURVA" in any letter case is replaced with "Multi1" before the
            // uniqueness check.
            if (string.IsNullOrEmpty(abName) | (abName.ToUpperInvariant() == "CURVA"))
            {
                abName = "Multi1";
            }

            // True when this group was the first to claim the name; only a name claimed by an
            // earlier group receives the group suffix.
            bool IncludedButNotExisted = false;

            if (!LCurvesNames.Contains(abName))
            {
                IncludedButNotExisted = true;
                LCurvesNames.Add(abName);
            }

            // Example with three groups "00", "01", "02" all named "Guide": "00" claims "Guide",
            // "01" becomes "Guide 01" and "02" becomes "Guide 02". Group "00" is never suffixed,
            // and the suffixed names are not added to LCurvesNames.
            if (adaptiveGroups > 1 && group != "00")
            {
                if (!IncludedButNotExisted)
                {
                    abName = abName + " " + lines[0].Group;
                }
            }

            // This group is given no Description; each pattern inside it carries abName instead.
            var grp = new AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidanceGroup();
            foreach (var line in lines)
            {

                // Each curve is reduced or not according to _ipts, exactly as in AddAbCurve.
                List<Teltano.FieldData.Point> lpts = null;
                if (_ipts)
                {
                    lpts = line.Points.Espacamento_Minimo(15.0);
                }
                else
                {
                    lpts = line.Points;
                }

                List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> l_pt2 = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
                foreach (var pt in lpts)
                {
                    l_pt2.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
                }

                // Shift components, heading, swath counts and width are left null, extension is
                // None and propagation is RightOnly, unlike the fixed five swaths per side used by
                // AddAbCurve.
                var abCurve = new AgGateway.ADAPT.ApplicationDataModel.Guidance.AbCurve
                {
                    Description = abName,
                    NumberOfSegments = line.Points.Count - 1,
                    GpsSource = new AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSource()
                    {
                        SourceType = AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSourceEnum.Teltano
                    },
                    GuidancePatternType = AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidancePatternTypeEnum.Curve,
                    EastShiftComponent = null,
                    NorthShiftComponent = null,
                    Extension = AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidanceExtensionEnum.None,
                    Heading = null,
                    NumbersOfSwathsLeft = null,
                    NumbersOfSwathsRight = null,
                    PropagationDirection = AgGateway.ADAPT.ApplicationDataModel.Guidance.PropagationDirectionEnum.RightOnly,
                    SwathWidth = null,
                    Shape = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.LineString>()
                    {
                        new AgGateway.ADAPT.ApplicationDataModel.Shapes.LineString()
                        {
                            Id = 0, Points = l_pt2
                        }
                    },
                };

                // Each curve is stored in the catalog and referenced from the shared group; the
                // group is linked to the field only once, after the loop.
                adaptCatalog.GuidancePatterns.Add(abCurve);
                grp.GuidancePatternIds.Add(abCurve.Id.ReferenceId);
            }

            adaptCatalog.GuidanceGroups.Add(grp);
            field.GuidanceGroupIds.Add(grp.Id.ReferenceId);
        }

        /// <summary>
        /// Variant of AddAdaptiveCurve that falls back to "Curve" for an empty name, first removes
        /// any group on the field with the resulting name, copies Z, and gives the group and every
        /// pattern the same UniqueId object.
        /// </summary>
        private void AddAdaptiveCurve2(AgGateway.ADAPT.ApplicationDataModel.Logistics.Field field, AgGateway.ADAPT.ApplicationDataModel.ADM.Catalog adaptCatalog, List<AdaptiveCurve> lines)
        {
            string abName = lines.FindMostCommonName();
            string group = lines[0].Group.ToString();

            if (string.IsNullOrEmpty(abName))
            {
                abName = "Curve";
            }

            bool IncludedButNotExisted = false;

            if (!LCurvesNames.Contains(abName))
            {
                IncludedButNotExisted = true;
                LCurvesNames.Add(abName);
            }

            // Same suffix rule as AddAdaptiveCurve: a repeated name in a non-"00" group gets " "
            // plus the group appended.
            if (adaptiveGroups > 1 && group != "00")
            {
                if (!IncludedButNotExisted)
                {
                    abName = abName + " " + lines[0].Group;
                }
            }

            // Removing the old group and its patterns before adding the new one means a re-export
            // under the same name replaces the guidance instead of duplicating it.
            GuidanceCleanup(field, adaptCatalog, abName);

            var lpAll = new List<Point>();
            foreach (var line in lines)
            {
                lpAll.AddRange(line.Points);

            }


            CreateMBR(lpAll);

            // One UniqueId instance is created here and attached below to the group and to each
            // curve.
            var id = new AgGateway.ADAPT.ApplicationDataModel.Common.UniqueId()
            {
                Id = Guid.NewGuid().ToString(),
                IdType = AgGateway.ADAPT.ApplicationDataModel.Common.IdTypeEnum.Unknown
            };
            var grp = new AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidanceGroup() { Description = abName };
            grp.Id.UniqueIds.Add(id);

            foreach (var line in lines)
            {
                List<Teltano.FieldData.Point> lpts = null;
                if (_ipts)
                {
                    lpts = line.Points.Espacamento_Minimo(15.0);
                }
                else
                {
                    lpts = line.Points;
                }

                List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> l_pt2 = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
                foreach (var pt in lpts)
                {
                    // Unlike the other converters, this one keeps the Z value of each point.
                    l_pt2.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y, Z = pt.Z });
                }

                var abCurve = new AgGateway.ADAPT.ApplicationDataModel.Guidance.AbCurve
                {
                    Description = abName,
                    NumberOfSegments = line.Points.Count - 1,
                    GpsSource = new AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSource()
                    {
                        SourceType = AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSourceEnum.Teltano
                    },
                    GuidancePatternType = AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidancePatternTypeEnum.Curve,
                    EastShiftComponent = null,
                    NorthShiftComponent = null,
                    Extension = AgGateway.ADAPT.ApplicationDataModel.Guidance.GuidanceExtensionEnum.None,
                    Heading = null,
                    NumbersOfSwathsLeft = null,
                    NumbersOfSwathsRight = null,
                    PropagationDirection = AgGateway.ADAPT.ApplicationDataModel.Guidance.PropagationDirectionEnum.RightOnly,
                    SwathWidth = null,
                    Shape = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.LineString>()
                    {
                        new AgGateway.ADAPT.ApplicationDataModel.Shapes.LineString()
                        {
                            Id = 0, Points = l_pt2
                        }
                    },
                };
                // Every curve carries the same UniqueId as its group, so the id identifies the
                // whole set.
                abCurve.Id.UniqueIds.Add(id);
                adaptCatalog.GuidancePatterns.Add(abCurve);
                grp.GuidancePatternIds.Add(abCurve.Id.ReferenceId);
            }

            adaptCatalog.GuidanceGroups.Add(grp);
            field.GuidanceGroupIds.Add(grp.Id.ReferenceId);

        }

        /// <summary>
        /// Writes one external boundary with its headlands and internal boundaries into
        /// fieldBoundary, and returns through totalArea the external area minus the area of each
        /// internal boundary. A stored Area of 0.0 is treated as missing and replaced with the area
        /// computed from the points. Example: an external area of 50000 and two internal boundaries
        /// of 2000 each give 46000.
        /// </summary>
        private void CreateFieldBoundary(AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.FieldBoundary fieldBoundary, Boundary extBnd, List<Headland> extHeads, List<Boundary> intBnds, List<Headland> intHeads, out double totalArea)
        {
            totalArea = 0.0;

            if (extBnd.Area == 0.0)
            {
                totalArea += extBnd.Points.Area();
            }
            else
            {
                totalArea += extBnd.Area;
            }

            List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> l_pt = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
            foreach (var pt in extBnd.Points)
            {
                l_pt.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
            }

            // The polygon is kept in a variable because the internal boundaries below are attached
            // to it as interior rings.
            AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon nPolygon = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon()
            {
                ExteriorRing = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing() { Points = l_pt }
            };

            fieldBoundary.SpatialData.Polygons.Add(nPolygon);

			// With "/LP" an external boundary named "North" is listed as "1_North"; otherwise its
			// own name is used.
			if (_product == "/LP")
				boundaryList.Add(new List<string>() { "EXT_BND", "1_" + extBnd.Name });
			else
				boundaryList.Add(new List<string>() { "EXT_BND", extBnd.Name });

            // extHeads is null when the grouping paired no external headland with this boundary.
            if (extHeads != null)
            {
                foreach (var extHead in extHeads)
                {
                    l_pt = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
                    foreach (var pt in extHead.Points)
                    {
                        l_pt.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
                    }

                    var extHeadPol = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon()
                    {
                        ExteriorRing = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing()
                        {
                            Points = l_pt,
                        }
                    };

                    // Headlands are added as separate polygons in the same MultiPolygon, not as
                    // rings of the boundary polygon.
                    fieldBoundary.SpatialData.Polygons.Add(extHeadPol);
					// With "/LP" every external headland is listed as "10_" plus the boundary name
					// plus "_Ext_Head", e.g. "10_North_Ext_Head", so several headlands of one
					// boundary share one name.
					if (_product == "/LP")
						boundaryList.Add(new List<string>() { "EXT_HEAD", "10_" + extBnd.Name + "_Ext_Head" });
					else
						boundaryList.Add(new List<string>() { "EXT_HEAD", extHead.Name });
                }
            }

            // intHeads is read with the same index as intBnds, so it needs at least intBnds.Count
            // entries; AddBoundary supplies one per internal boundary.
            for (int i = 0; i < intBnds.Count; i++)
            {
                var intBnd = intBnds[i];
                if (intBnd.Area == 0.0)
                {
                    totalArea -= intBnd.Points.Area();
                }
                else
                {
                    totalArea -= intBnd.Area;
                }

                string intBndName = intBnd.Name;

                if (string.IsNullOrEmpty(intBndName))
                {
                    // Unnamed internal boundaries are described as "INT. BOUNDARY".
                    intBndName = "INT. BOUNDARY";
                }

                l_pt = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
                foreach (var pt in intBnd.Points)
                {
                    l_pt.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
                }

                // The same LinearRing instance serves as the polygon's interior ring and as the
                // attribute's Shape.
                var intbShape = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing() { Points = l_pt };
                nPolygon.InteriorRings.Add(intbShape);

                var intbAttr = new AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.InteriorBoundaryAttribute()
                {
                    Description = intBndName,
                    IsPassable = intBnd.Passable,
                    Shape = intbShape
                };

                fieldBoundary.InteriorBoundaryAttributes.Add(intbAttr);

                Headland intHead = intHeads[i];
                // A null entry means this internal boundary has no headland, and nothing is added
                // for it.
                if ((intHead != null))
                {
                    l_pt = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();

                    foreach (var pt in intHead.Points)
                    {
                        l_pt.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
                    }

                    AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon intHeadPol = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon()
                    {
                        ExteriorRing = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing() { Points = l_pt }
                    };

                    fieldBoundary.SpatialData.Polygons.Add(intHeadPol);
					// With "/LP" interior headlands are named from the external boundary, e.g.
					// "10_North_Obs_Head"; otherwise the headland's own name is used.
					if (_product == "/LP")
						boundaryList.Add(new List<string>() { "INT_HEAD", "10_" + extBnd.Name + "_Obs_Head" });
					else
						boundaryList.Add(new List<string>() { "INT_HEAD", intHead.Name });
                }
            }
        }

        /// <summary>
        /// Builds a single FieldBoundary for the field from the groups returned by
        /// GroupExternalBoundariesWithInternalAndHeadlands: one exterior polygon per external
        /// boundary, its headlands as extra polygons, and its internal boundaries as interior
        /// rings. When the grouping returns no groups it hands over to AddBoundary_old. It then
        /// sets the field's reported area in hectares and makes the new boundary the active one.
        /// </summary>
        private void AddBoundary(AgGateway.ADAPT.ApplicationDataModel.Logistics.Field field, AgGateway.ADAPT.ApplicationDataModel.ADM.Catalog adaptCatalog, List<Boundary> LExtBnd, List<Boundary> LIntBnd, List<Headland> LExtHead, List<Headland> LIntHead)
        {

            // Each pair is a list of nullable indexes. Position 0 indexes LExtBnd, and positions 1
            // to n index LExtHead, where n is numberOfExternalHeadlands[i]. After those, entries
            // alternate between an LIntBnd index and an LIntHead index or null. When there are no
            // external headlands, position 1 holds null and internal entries start at 2.
            var (pairs, numberOfExternalHeadlands) = LExtBnd.GroupExternalBoundariesWithInternalAndHeadlands(LExtHead, LIntBnd, LIntHead);

            if (pairs.Count == 0)
            {
                AddBoundary_old(field, adaptCatalog, LExtBnd, LIntBnd, LExtHead, LIntHead);
                return;
            }
            
            // The boundary's description comes from the first external boundary, or "EXT.
            // BOUNDARY" when that name is empty.
            string fieldBoundaryName = LExtBnd[0].Name;

            if (string.IsNullOrEmpty(fieldBoundaryName))
            {
                fieldBoundaryName = "EXT. BOUNDARY";
            }

            var fBoundary = new AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.FieldBoundary();

            //find field
            var afb = adaptCatalog.FieldBoundaries.Find(x => x.FieldId == field.Id.ReferenceId);
            if (afb != null)
            {
                adaptCatalog.FieldBoundaries.Remove(afb);
            }

            fBoundary = new AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.FieldBoundary()
            {
                FieldId = field.Id.ReferenceId,
                GpsSource = new AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSource()
                {
                    SourceType = AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSourceEnum.Teltano
                },
                OriginalEpsgCode = "WGS84",
                Description = fieldBoundaryName,
                TimeScopes = new List<AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope>
                {
                    new AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope
                    {
                        DateContext = AgGateway.ADAPT.ApplicationDataModel.Common.DateContextEnum.Unspecified,
                        TimeStamp1 = DateTime.Now,
                        TimeStamp2 = DateTime.Now
                    }
                },
                SpatialData = new AgGateway.ADAPT.ApplicationDataModel.Shapes.MultiPolygon()
            };

            double totalArea = 0.0;

            for (int i = 0; i < pairs.Count; i++)
            {
                var pair = pairs[i];
                Teltano.FieldData.Boundary extBnd = LExtBnd[pair[0].Value];
                List<Headland> extHeads = null;
                var listIntBnd = new List<Boundary>();
                var listIntHead = new List<Headland>();

                // A non-null entry at position 1 means the pair has external headlands; their
                // indexes follow at positions 1 to n.
                if (pair[1] != null)
                {
                    extHeads = new List<Headland>();
                    for (int j = 0; j < numberOfExternalHeadlands[i]; j++)
                    {
                        extHeads.Add(LExtHead[pair[j + 1].Value]);
                    }
                }

                // True only when entries remain after the external boundary and its headlands.
                // Example with n = 0 and pair [0, null, 3, 5]: 3 > 1, start is 2, and the loop
                // adds LIntBnd[3] with LIntHead[5]. Example with n = 2 and pair [0, 1, 2, 4,
                // null]: 4 > 3, start is 3, and the loop adds LIntBnd[4] with a null headland.
                if (pair.Count - 1 > 1 + numberOfExternalHeadlands[i])
                {
                    int start = numberOfExternalHeadlands[i] > 0 ? 1 + numberOfExternalHeadlands[i] : 2;
                    for (int j = start; j < pair.Count - 1; j += 2)
                    {
                        listIntBnd.Add(LIntBnd[pair[j].Value]);
                        // Always true here because j < pair.Count - 1, so each internal boundary
                        // gets exactly one headland entry, possibly null, keeping listIntHead
                        // parallel to listIntBnd as CreateFieldBoundary needs.
                        if (pair.Count > j)
                        {
                            if (pair[j + 1] != null)
                            {
                                listIntHead.Add(LIntHead[pair[j + 1].Value]);
                            }
                            else
                            {
                                listIntHead.Add(null);
                            }
                        }
                    }
                }

                // All pairs write into the same fBoundary, and their net areas are added together.
                CreateFieldBoundary(fBoundary, extBnd, extHeads, listIntBnd, listIntHead, out double pairArea);
                totalArea += pairArea;

            }

            // The summed area is divided by 10000 for hectares, which assumes square metres: 46000
            // becomes 4.6 ha.
            var unitHa = new AgGateway.ADAPT.ApplicationDataModel.Common.UnitOfMeasure() { Code = "ha", Dimension = AgGateway.ADAPT.ApplicationDataModel.Common.UnitOfMeasureDimensionEnum.Area, IsReferenceForDimension = false, Offset = 0.0, Scale = 0.0 };

            field.Area = new AgGateway.ADAPT.ApplicationDataModel.Representations.NumericRepresentationValue()
            {
                Representation = new AgGateway.ADAPT.ApplicationDataModel.Representations.NumericRepresentation()
                {
                    Code = "vrReportedFieldArea",
                },
                UserProvidedUnitOfMeasure = unitHa,
                Value = new AgGateway.ADAPT.ApplicationDataModel.Representations.NumericValue(unitHa, totalArea / 10000.0),
            };

            // The new boundary becomes the field's active one and is then added to the catalog,
            // taking the place of the one removed above.
            field.ActiveBoundaryId = fBoundary.Id.ReferenceId;
            adaptCatalog.FieldBoundaries.Add(fBoundary);

        }

        /// <summary>
        /// Fallback used when no grouping is found. Every external boundary becomes its own polygon
        /// and every external headland another one. All internal boundaries become interior rings
        /// of the first polygon only, and internal headlands are added as polygons only when at
        /// least one internal boundary exists. Nothing is written to boundaryList here.
        /// </summary>
        private void AddBoundary_old(AgGateway.ADAPT.ApplicationDataModel.Logistics.Field field, AgGateway.ADAPT.ApplicationDataModel.ADM.Catalog adaptCatalog, List<Boundary> LExtBnd, List<Boundary> LIntBnd, List<Headland> LExtHead, List<Headland> LIntHead)
        {

            // LExtBnd is non-empty whenever this runs, because ExportPP2020 adds boundaries only
            // after finding an external one.
            string fieldBoundaryName = LExtBnd[0].Name;
            
            if(string.IsNullOrEmpty(fieldBoundaryName))
            {
                fieldBoundaryName = "EXT. BOUNDARY";
            }

            var fBoundary = new AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.FieldBoundary();

            //find field
            var afb = adaptCatalog.FieldBoundaries.Find(x => x.FieldId == field.Id.ReferenceId);
            if (afb != null)
            {
                adaptCatalog.FieldBoundaries.Remove(afb);
            }


            fBoundary = new AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.FieldBoundary()
            {
                FieldId = field.Id.ReferenceId,
                GpsSource = new AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSource()
                {
                    SourceType = AgGateway.ADAPT.ApplicationDataModel.Logistics.GpsSourceEnum.Teltano
                },
                OriginalEpsgCode = "WGS84",
                Description = fieldBoundaryName,
                TimeScopes = new List<AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope>
                {
                    new AgGateway.ADAPT.ApplicationDataModel.Common.TimeScope
                    {
                        DateContext = AgGateway.ADAPT.ApplicationDataModel.Common.DateContextEnum.Unspecified,
                        TimeStamp1 = DateTime.Now,
                        TimeStamp2 = DateTime.Now
                    }
                },
                SpatialData = new AgGateway.ADAPT.ApplicationDataModel.Shapes.MultiPolygon()
            };

            // Net area as in CreateFieldBoundary: external areas added and internal areas
            // subtracted, with 0.0 replaced by the area computed from the points.
            double totalArea = 0.0;
            foreach (var extBnd in LExtBnd)
            {
                if (extBnd.Area == 0.0)
                {
                    totalArea += extBnd.Points.Area();
                }
                else
                {
                    totalArea += extBnd.Area;
                }

                List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> l_pt = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
                foreach (var pt in extBnd.Points)
                {
                    l_pt.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
                }


                AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon nPolygon = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon()
                {
                    ExteriorRing = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing() { Points = l_pt }
                };

                fBoundary.SpatialData.Polygons.Add(nPolygon);

            }


            foreach (var extHead in LExtHead)
            {
                List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> l_pt = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
                foreach (var pt in extHead.Points)
                {
                    l_pt.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
                }


                AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon nPolygon = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon()
                {
                    ExteriorRing = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing() { Points = l_pt }
                };

                fBoundary.SpatialData.Polygons.Add(nPolygon);

            }

            if (LIntBnd.Count > 0)
            {
                // Numbers the interior rings 1, 2, 3 in list order and uses that as each ring's
                // Id.
                int intBndNr = 0;

                foreach (var intBnd in LIntBnd)
                {
                    if (intBnd.Area == 0.0)
                    {
                        totalArea -= intBnd.Points.Area();
                    }
                    else
                    {
                        totalArea -= intBnd.Area;
                    }

                    intBndNr += 1;

                    string intBndName = intBnd.Name;
                    
                    if (string.IsNullOrEmpty(intBndName))
                    {
                        intBndName = "INT. BOUNDARY";
                    }

                    List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> l_pt = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
                    foreach (var pt in intBnd.Points)
                    {
                        l_pt.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
                    }

                    AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing intbShape = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing()
                    {
                        Id = intBndNr,
                        Points = l_pt
                    };

                    // Polygons[0] is the first external boundary, since the external polygons were
                    // added before any headland polygon.
                    fBoundary.SpatialData.Polygons[0].InteriorRings.Add(intbShape);

                    AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.InteriorBoundaryAttribute intbAttr = new AgGateway.ADAPT.ApplicationDataModel.FieldBoundaries.InteriorBoundaryAttribute()
                    {
                        Description = intBndName,
                        IsPassable = intBnd.Passable,
                        Shape = intbShape
                    };
                    fBoundary.InteriorBoundaryAttributes.Add(intbAttr);
                }

                foreach (var intHead in LIntHead)
                {
                    List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point> l_pt = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();

                    foreach (var pt in intHead.Points)
                    {
                        l_pt.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y });
                    }

                    AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon nPolygon = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon()
                    {
                        ExteriorRing = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing() { Points = l_pt }
                    };

                    fBoundary.SpatialData.Polygons.Add(nPolygon);
                }


            }

            var unitHa = new AgGateway.ADAPT.ApplicationDataModel.Common.UnitOfMeasure() { Code = "ha", Dimension = AgGateway.ADAPT.ApplicationDataModel.Common.UnitOfMeasureDimensionEnum.Area, IsReferenceForDimension = false, Offset = 0.0, Scale = 0.0 };

            field.Area = new AgGateway.ADAPT.ApplicationDataModel.Representations.NumericRepresentationValue()
            {
                Representation = new AgGateway.ADAPT.ApplicationDataModel.Representations.NumericRepresentation()
                {
                    Code = "vrReportedFieldArea",
                },
                UserProvidedUnitOfMeasure = unitHa,
                Value = new AgGateway.ADAPT.ApplicationDataModel.Representations.NumericValue(unitHa, totalArea / 10000.0),
            };

            field.ActiveBoundaryId = fBoundary.Id.ReferenceId;
            adaptCatalog.FieldBoundaries.Add(fBoundary);
        }

        /// <summary>
        /// Passes the points to PointExtension.GetEnvelope and wraps the returned points, with X, Y
        /// and Z, as the exterior ring of the only polygon in a new MultiPolygon.
        /// </summary>
        private static AgGateway.ADAPT.ApplicationDataModel.Shapes.MultiPolygon CreateMBR(List<Point> LPoints)
        {
            var lPoints = Teltano.FieldData.PointExtension.GetEnvelope(LPoints);

            var points = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Point>();
            foreach (var pt in lPoints)
            {
                points.Add(new AgGateway.ADAPT.ApplicationDataModel.Shapes.Point { X = pt.X, Y = pt.Y, Z = pt.Z });
            }

            AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon pol = new AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon()
            {
                ExteriorRing = new AgGateway.ADAPT.ApplicationDataModel.Shapes.LinearRing() { Points = points }
            };

            List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon> Lpoly = new List<AgGateway.ADAPT.ApplicationDataModel.Shapes.Polygon>() { pol };

            AgGateway.ADAPT.ApplicationDataModel.Shapes.MultiPolygon spat = new AgGateway.ADAPT.ApplicationDataModel.Shapes.MultiPolygon()
            {
                Polygons = Lpoly
            };
            return spat;
        }

        /// <summary>
        /// Removes every guidance group that the field references and whose Description equals
        /// guidanceName, together with all of that group's patterns in the catalog, and drops the
        /// group's id from the field.
        /// </summary>
        private static void GuidanceCleanup(AgGateway.ADAPT.ApplicationDataModel.Logistics.Field field, AgGateway.ADAPT.ApplicationDataModel.ADM.Catalog adaptCatalog, string guidanceName)
        {
            // The id list is walked from the end because matching ids are removed inside the loop;
            // going backwards keeps the positions still to be visited valid.
            for (int j = field.GuidanceGroupIds?.Count - 1 ?? 0; j >= 0; j--)
            {

                int ggID = field.GuidanceGroupIds[j];
                // The group must both carry the name and match the id at this position, so groups
                // with the same name that belong to other fields are left alone.
                var grp = adaptCatalog.GuidanceGroups.Find(x => x.Description == guidanceName & x.Id.ReferenceId == ggID);

                if (grp != null)
                {
                    foreach (var guidanceID in grp.GuidancePatternIds)
                    {
                        // Every pattern whose ReferenceId the group lists is removed from the
                        // catalog before the group itself, so no orphaned patterns remain.
                        adaptCatalog.GuidancePatterns.RemoveAll(x => x.Id.ReferenceId == guidanceID);
                    }

                    field.GuidanceGroupIds.Remove(grp.Id.ReferenceId);
                    adaptCatalog.GuidanceGroups.Remove(grp);
                }
            }
        }
        #endregion
    }
}

/*
 * Turns one field folder of shapefiles and XML files into a Field in a shared Summary, creating or
 * reusing its client and farm from the two parent folder names. Read drives everything. It stores
 * the Summary first so the private readers can log warnings into it, then reads the boundary, the
 * point, line and area features, and the swaths. Each reader returns an empty or null result
 * instead of throwing when its file is missing, empty or unreadable. Geometry is screened by a
 * chain of lat/lon validators, swath records become guidance patterns gathered into PatternGroups,
 * and XML and Load_*.xml files are attached to the field's Properties before the field is added to
 * the summary.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Brimeto.Ag.FarmModel.Extensions;
using Brimeto.Ag.FarmModel.Guidance;
using Brimeto.Ag.FarmModel.Shared;
using Brimeto.Ag.FarmModel.Shared.ShapeFile;
using Brimeto.Ag.FarmModel.Spatial;

namespace Brimeto.Ag.FarmModel.FMX
{
    public class FMXFieldFile : FMXFile
    {
        private const char Separator = '\\';
        private const string Unknown = "UNKNOWN";

        private Summary _summary;
        private readonly string _folderPath;

        /// <summary>
        /// The field name is the last path segment, so a folder path ending in a separator gives an
        /// empty name here.
        /// </summary>
        public FMXFieldFile(string folderPath)
        {
            _folderPath = folderPath;
            Name        = Path.GetFileName(folderPath);
        }

        /// <summary>
        /// Expects a folder path at least three levels deep, laid out as client, farm, field. For
        /// example ...\ClientA\FarmB\North splits into client ClientA, farm FarmB and field North;
        /// with fewer than three segments the index lookups below throw.
        /// </summary>
        public override void Read(Summary summary)
        {
            _summary = summary;
            var folders   = _folderPath.Split(Path.DirectorySeparatorChar);
            var lastIndex = folders.Length;

            var field  = folders[lastIndex - 1];
            var farm   = folders[lastIndex - 2];
            var client = folders[lastIndex - 3];

            // Keys join the names with a literal backslash whatever the platform separator is,
            // giving ClientA, ClientA\FarmB and ClientA\FarmB\North, so the same farm name under
            // two clients yields two different keys.
            var clientKeyPart = client;
            var farmKeyPart   = clientKeyPart + @"\" + farm;
            var fieldKeyPart  = farmKeyPart   + @"\" + field;

            // GetOrAdd lets every field under the same client or farm folder share one object. A
            // placeholder name leaves the reference null, so a farm under a default client has no
            // Client and a field under a default farm has no Farm.
            Client clientObj = IsValidClientName(client) ? summary.Clients.GetOrAdd(new Client(clientKeyPart) { Name = client }) : null;
            Farm farmObj     = IsValidFarmName(farm)     ? summary.Farms.GetOrAdd(new Farm(farmKeyPart)        { Client = clientObj, Name = farm }) : null;

            var fieldObj = new Field(fieldKeyPart)
            {
                Name   = field,
                Farm   = farmObj,
                Origin = GetOrigin(_folderPath),
            };

            // Points, lines and areas are merged into one list in that order. Their keys carry the
            // kind and the record number, so entries from the three files get distinct keys.
            fieldObj.Boundary        = ReadBoundary(Path.Combine(_folderPath, "Boundary.shp"));
            var points               = ReadFeatures(Path.Combine(_folderPath, "PointFeature.shp"),  "point");
            var lines                = ReadFeatures(Path.Combine(_folderPath, "LineFeature.shp"),  "line");
            points.AddRange( lines );
            var areas                = ReadFeatures(Path.Combine(_folderPath, "AreaFeature.shp"),   "area");
            points.AddRange( areas );
            fieldObj.Landmarks       = new IsDeleteSet<Landmark>( points);
            fieldObj.GuidanceGroups  = ReadSwaths(Path.Combine(_folderPath, "Swaths.shp"));

            // FirstOrDefault gives null when the file is absent; how that null is handled is left
            // to Helper.AddFileToObjectsProperties.
            var filePath = Directory.GetFiles(_folderPath, "VarietyMap.xml").FirstOrDefault();
            Helper.AddFileToObjectsProperties(fieldObj, filePath, "VARIETYMAP_XML");

            filePath = Directory.GetFiles(_folderPath, "WM_Applied.xml").FirstOrDefault();
            Helper.AddFileToObjectsProperties(fieldObj, filePath, "WMAPPLIED_XML");

            filePath = Directory.GetFiles(_folderPath, "field.xml").FirstOrDefault();
            Helper.AddFileToObjectsProperties(fieldObj, filePath, "FIELD_XML");

            filePath = Directory.GetFiles(_folderPath, "FieldLevel.xml").FirstOrDefault();
            Helper.AddFileToObjectsProperties(fieldObj, filePath, "FIELDLEVEL_XML");

            var loadFiles = new List<FMXLoadFile>();
            // Unlike the XML lookups above, Load_*.xml files are searched in all subfolders. A
            // null from FMXLoadFile.Create drops that file, and LOAD_XML is only set when at least
            // one file remains.
            foreach (var loadFilePath in Directory.GetFiles(_folderPath, "Load_*.xml", SearchOption.AllDirectories))
            {
                var loadFile = FMXLoadFile.Create(loadFilePath);
                if (loadFile != null)
                {
                    loadFiles.Add(loadFile);
                }
            }

            if (loadFiles.Count > 0)
            {
                fieldObj.Properties.Add("LOAD_XML", loadFiles);
            }

            summary.Fields.Add(fieldObj);
        }

        /// <summary>
        /// The comparison with the literal "Unknown" is case-sensitive, so other casings count as
        /// real client names.
        /// </summary>
        private bool IsValidClientName(string name)
        {
            return name != Helper.DefaultClient && name != "Unknown";
        }

        private bool IsValidFarmName(string name)
        {
            return name != Helper.DefaultFarm && name != "Unknown";
        }

        /// <summary>
        /// Returns null without logging for a missing file, and null with a warning for a zero-byte
        /// file or any read error. Otherwise it returns every non-deleted record merged into one
        /// MultiPolygon, which may be empty.
        /// </summary>
        private MultiPolygon ReadBoundary(string boundaryfilepath)
        {
            // Log messages carry the path from its first "AgGps" occurrence onward, matched
            // case-insensitively.
            var identification = boundaryfilepath.IndexOf("AgGps", 0, StringComparison.InvariantCultureIgnoreCase);
            var loggingFilePath = boundaryfilepath.Substring(identification);

            if (!File.Exists(boundaryfilepath))
            {
                return null;
            }

            if (new FileInfo(boundaryfilepath).Length == 0)
            {                
                _summary.LogMessages.Add(new LogMessage { StatusCode = StatusCode.Warning, Message = "No boundary was imported. The File does not exist, or doesn't contain any data.", FileName = loggingFilePath});
                return null;
            }

            var boundaryGeometry = new MultiPolygon();

            try
            {
                using (var reader = new ShapeFileReader(boundaryfilepath))
                {
                    MultiPolygon polygon;
                    // The loop stops at end of file and also at the first record that is not a
                    // MultiPolygon, so records after such a record are not read.
                    while ((polygon = reader.Read() as MultiPolygon) != null)
                    {
                        // Records named "deleted", in any casing, are dropped and their polygons
                        // are not added.
                        if (!(reader.GetValues().GetName().Equals("deleted", StringComparison.InvariantCultureIgnoreCase)))
                        {
                            boundaryGeometry.AddRange(polygon);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                // Polygons gathered before the failure are discarded along with the returned null.
                _summary.LogMessages.Add(new LogMessage { StatusCode = StatusCode.Warning, Message = "No boundary was imported. The File does not exist, or doesn't contain any data.", FileName = loggingFilePath, Exception = exception });
                return null;
            }
                
            return boundaryGeometry;
        }

        /// <summary>
        /// Reads one feature shapefile into Landmarks keyed Feature_{keyType}{record}; keyType only
        /// shapes the key. A missing file gives an empty list silently, while an empty file or a
        /// read error logs a warning and gives an empty list. Invalid geometries are logged per
        /// record and skipped.
        /// </summary>
        private List<Landmark> ReadFeatures(string featurepath, string keyType)
        {           
            var features = new List<Landmark>();

            var identification = featurepath.IndexOf("AgGps", 0, StringComparison.InvariantCultureIgnoreCase);
            var loggingFilePath = featurepath.Substring(identification);

            if (!File.Exists(featurepath))
            {
                return features;
            }

            if (new FileInfo(featurepath).Length == 0)
            {
                _summary.LogMessages.Add(new LogMessage {StatusCode = StatusCode.Warning, Message = "No boundary was imported. The File does not exist, or doesn't contain any data.", FileName = loggingFilePath});
                return features;
            }

            try
            {
                using (var reader = new ShapeFileReader(featurepath))
                {
                    IGeometry geometry;
                    var i = 0;
                    while ((geometry = reader.Read()) != null)
                    {
                        var validGeometry = GetValidGeometry(geometry);
                        // i counts every record read, whether valid, invalid or deleted, so it is
                        // the 1-based record number. The third record of the line file becomes
                        // Feature_line3 even when the first two were rejected.
                        i++;
                        if (validGeometry != null)
                        {
                            var read = reader.GetValues();
                            var feature_name = read.GetColumnValue("NAME", "");
                            if (feature_name.Equals("deleted", StringComparison.InvariantCultureIgnoreCase))
                                continue;
                            var typeId = read.GetColumnValue("ID", 0);
                            var landmark = new Landmark($"Feature_{keyType}{i}")
                            {
                                Name = feature_name,
                                Type = (LandmarkType) GetLandmarkType(typeId),
                                UpdatedUTC = Helper.ParseDateTime(read, "date", "time", DateTimeKind.Utc),
                                Geometry = validGeometry
                            };
                            features.Add(landmark);
                        }
                        else
                        {
                            var message = $"Feature was not imported because it was invalid. {{Record={i}}}";
                            _summary.LogMessages.Add(new LogMessage { StatusCode = StatusCode.Warning, Message = message, FileName = loggingFilePath });
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                _summary.LogMessages.Add(new LogMessage {StatusCode = StatusCode.Warning, Message = "There was an error while reading feature file.", FileName = loggingFilePath, Exception = exception});
                // A failure part way through discards the landmarks already read, so the file
                // contributes nothing.
                return new List<Landmark>();
            }
            return features;
        }

        /// <summary>
        /// Accepts only shapes that reduce to one part. A point or polygon is returned as is. A
        /// MultiLine or MultiPolygon passes only when it holds exactly one member, which is
        /// returned unwrapped as that Line or Polygon. Multi-part shapes, other geometry kinds and
        /// out-of-range coordinates all give null.
        /// </summary>
        private IGeometry GetValidGeometry(IGeometry geometry)
        {
            if (geometry is Point && IsValidLatLonPoint((Point) geometry))
            {
                return geometry;
            }

            if (geometry is MultiLine && IsValidLatLonMultiLine((MultiLine) geometry))
            {
                return ((MultiLine) geometry)[0];
            }

            if (geometry is Polygon && IsValidLatLonPolygon((Polygon) geometry))
            {
                return geometry;
            }

            if (geometry is MultiPolygon && IsValidLatLonMultiPolygon((MultiPolygon) geometry))
            {
                return ((MultiPolygon) geometry)[0];
            }

            return null;
        }

        private bool IsValidLatLonMultiPolygon(MultiPolygon geometry)
        {
            if (geometry.Count != 1)
            {
                return false;
            }

            return IsValidLatLonPolygon(geometry[0]);
        }

        /// <summary>
        /// Every ring must have at least four points, start and end on the same coordinates, and
        /// lie in range. For example a triangle stored as A,B,C,A passes, while A,B,C fails both
        /// the count and the closure test. A polygon with no rings passes.
        /// </summary>
        private bool IsValidLatLonPolygon(Polygon geometry)
        {
            foreach (var line in geometry)
            {
                if (line.Count < 4)
                {
                    return false;
                }

                // Closure compares latitude and longitude exactly; altitude is ignored.
                if (line.First().Latitude != line.Last().Latitude || line.First().Longitude != line.Last().Longitude)
                {
                    return false;
                }

                if (!IsValidLatLonLine(line))
                {
                    return false;
                }
            }

            return true;
        }

        private bool IsValidLatLonMultiLine(MultiLine geometry)
        {
            if (geometry.Count != 1)
            {
                return false;
            }
            return IsValidLatLonLine(geometry[0]);
        }

        private bool IsValidLatLonLine(Line geometry)
        {
            foreach (var point in geometry)
            {
                if (!IsValidLatLonPoint(point))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// The bounds are inclusive, so 90 and -180 pass. NaN fails every comparison and is
        /// rejected.
        /// </summary>
        private bool IsValidLatLonPoint(Point geometry)
        {
            return geometry.Latitude  <=  90 &&
                   geometry.Latitude  >= -90 &&
                   geometry.Longitude <= 180 &&
                   geometry.Longitude >= -180;
        }

        /// <summary>
        /// Maps the feature ID column to a LandmarkType, with several IDs sharing one type. 1517,
        /// 2000, 3514 and any unlisted ID give None, so the nullable return never carries null.
        /// </summary>
        private LandmarkType? GetLandmarkType(int typeId)
        {
            switch (typeId)
            {
                case 1000:
                    return LandmarkType.Well;

                case 1001:
                    return LandmarkType.Gate;

                case 1002:
                    return LandmarkType.ERTE;

                case 1503:
                    return LandmarkType.Picnic;

                case 1504:
                    return LandmarkType.Bird;

                case 1505:
                    return LandmarkType.Dog;

                case 1506:
                case 2508:
                case 3502:
                    return LandmarkType.Tree;

                case 1507:
                    return LandmarkType.Tractor;

                case 1508:
                case 3504:
                    return LandmarkType.Building;

                case 1509:
                case 2506:
                    return LandmarkType.Area;

                case 1510:
                    return LandmarkType.Rock;

                case 1511:
                    return LandmarkType.Bed;

                case 1512:
                    return LandmarkType.Deer;

                case 1513:
                    return LandmarkType.ElectricLine;

                case 1514:
                    return LandmarkType.Flag;

                case 1515:
                    return LandmarkType.Hazard;

                case 1516:
                    return LandmarkType.Horses;

                case 1517:
                    return LandmarkType.None;

                case 2000:
                    return LandmarkType.None;

                case 2501:
                    return LandmarkType.Fountain;

                case 2502:
                case 3000:
                    return LandmarkType.Misc;

                case 2503:
                    return LandmarkType.Marker;

                case 2504:
                case 3503:
                    return LandmarkType.Location;

                case 2505:
                    return LandmarkType.Bowl;

                case 2509:
                    return LandmarkType.Logo;

                case 2510:
                    return LandmarkType.Cow;

                case 2511:
                    return LandmarkType.Deck;

                case 2512:
                    return LandmarkType.Dock2;

                case 2513:
                    return LandmarkType.Duck;

                case 2507:
                case 3001:
                    return LandmarkType.Boat;

                case 3505:
                    return LandmarkType.Gravel;

                case 3506:
                    return LandmarkType.Hydrant;

                case 3507:
                    return LandmarkType.Metal;

                case 3508:
                    return LandmarkType.Pasture;

                case 3509:
                    return LandmarkType.Plants;

                case 3510:
                    return LandmarkType.Pond;

                case 3511:
                    return LandmarkType.River;

                case 3512:
                    return LandmarkType.Rocks;

                case 3513:
                    return LandmarkType.Sand;

                case 3514:
                default:
                    return LandmarkType.None;
            }
        }

        /// <summary>
        /// Turns each swath record into a guidance Pattern and gathers the patterns into
        /// PatternGroups in record order. Each record normally opens its own group, keyed by its
        /// unique ID or Group{i}. The exception is a headland directly following an AB line, which
        /// joins that AB line's group. Per-record errors are logged and skipped, while a failure of
        /// the reader itself logs once and discards all groups.
        /// </summary>
        private List<PatternGroup> ReadSwaths(string swathfilepath)
        {
            var groups = new List<PatternGroup>();
            var identification = swathfilepath.IndexOf("AgGPS", 0, StringComparison.InvariantCultureIgnoreCase);
            var loggingFilePath = swathfilepath.Substring(identification);

            if (!File.Exists(swathfilepath))
            {
                return groups;
            }

            if (new FileInfo(swathfilepath).Length == 0)
            {
                _summary.LogMessages.Add(new LogMessage { StatusCode = StatusCode.Warning, Message = "There was an issue while reading the guidance file", FileName = loggingFilePath});
                return groups;
            }

            try
            {
                using (var reader = new ShapeFileReader(swathfilepath))
                {
                    var i = 0;
                    PatternGroup patternGroup = null;
                    Pattern prevPattern = null;
                    IGeometry geometry;
                    while ((geometry = reader.Read()) != null)
                    {
                        var line = geometry as MultiLine;
                        var pointList = line?.FirstOrDefault();
                        // Only the first line of a MultiLine is used. Records that are not
                        // MultiLines, or have fewer than two points, are skipped before i is
                        // incremented, so they do not use up a number.
                        if (pointList == null || pointList.Count < 2) continue;
                        try
                        {
                            PatternGroup activeGroup = null;

                            i++;
                            var read = reader.GetValues();
                            var name = read.GetColumnValue("NAME", "");
                            var uniqueId = read.GetColumnValue("UNIQUEID", "");
                            // The ID column is read with a default of 10 before the cast. A type
                            // without a case below leaves pattern null, and the record adds
                            // nothing.
                            var typeId = (FMXGuidanceType) read.GetColumnValue("ID", 10);
                            var updated = Helper.ParseDateTime(read, "DATE", "TIME", DateTimeKind.Utc);
                            var version = read.GetColumnValue("VERSION", "");
                            var length = read.GetColumnValue("LENGTH", 0.0);
                            var dist1 = read.GetColumnValue("DIST1", 0.0);
                            var dist2 = read.GetColumnValue("DIST2", 0.0);
                            var operation = read.GetColumnValue("OPERATION", double.NaN);
                            var swathWidth = read.GetColumnValue("SWATHWIDTH", double.NaN);
                            var numRows = read.GetColumnValue("NUMROWS", double.NaN);

                            // Deleted records continue before prevPattern and patternGroup are
                            // updated. So an AB line, then a deleted record, then a headland still
                            // puts the headland in the AB line's group.
                            if (name.Equals("deleted", StringComparison.InvariantCultureIgnoreCase))
                                continue;
                            // The all-F unique ID is cleared, so the record falls back to the
                            // Pattern{i} and Group{i} keys and gets no XREF or FmxUniqueId.
                            if (uniqueId == "FFFFFFFFFFFFFFFF")
                            {
                                uniqueId = null;
                            }

                            Pattern pattern = null;

                            // Example: the fourth usable record with no unique ID gets key
                            // Pattern4 and, if it opens a group, Group4.
                            var key = (!string.IsNullOrEmpty(uniqueId) ? uniqueId : "Pattern" + i);
                            switch (typeId)
                            {
                                case FMXGuidanceType.AB:
                                    pattern = ToABLine(key, pointList, dist2);
                                    break;
                                case FMXGuidanceType.AB_CURVE:
                                case FMXGuidanceType.AB_CONTOUR:
                                    pattern = ToCurve(key, pointList);
                                    break;
                                case FMXGuidanceType.PIVOT:
                                    pattern = ToPivot(key, pointList, dist1);
                                    break;
                                case FMXGuidanceType.HEADLAND:
                                    pattern = ToHeadland(key, pointList);
                                    // patternGroup is the group the previous record landed in.
                                    // Only an AB line before this headland makes it reuse that
                                    // group; otherwise a new group is made below.
                                    if (prevPattern is ABLine)
                                    {
                                        activeGroup = patternGroup;
                                    }
                                    break;
                            }
                            
                            if (pattern != null)
                            {
                                pattern.Name = name;
                                pattern.UpdatedUTC = updated;
                                pattern.XREF = uniqueId;
                                pattern.Algorithm = GuidanceAlgorithm.None;
                                if (!string.IsNullOrEmpty(uniqueId))
                                {
                                    pattern.Properties.Add("FmxUniqueId", uniqueId);
                                }
                                if (!string.IsNullOrEmpty(version))
                                {
                                    pattern.Properties.Add("FmxVersion", version);
                                }

                                pattern.Properties.Add("FmxLength", length);
                                // Pivots keep DIST1 as their Radius instead of an FmxDist1
                                // property, while DIST2 is stored for every type.
                                if (!(pattern is Pivot))
                                {
                                    pattern.Properties.Add("FmxDist1", dist1);
                                }
                                pattern.Properties.Add("FmxDist2", dist2);
                                // OPERATION, SWATHWIDTH and NUMROWS are read with NaN as their
                                // default, so they are only stored when the record holds a number.
                                if (!double.IsNaN(operation))
                                {
                                    pattern.Properties.Add("FmxSwathOperation", operation);
                                }
                                if (!double.IsNaN(swathWidth))
                                {
                                    pattern.Properties.Add("FmxSwathWidth", swathWidth);
                                }
                                if (!double.IsNaN(numRows))
                                {
                                    pattern.Properties.Add("FmxSwathNumRows", numRows);
                                }

                                // A group takes the name of the record that opened it, so a
                                // headland added to an AB line's group leaves the group named
                                // after the AB line.
                                if (activeGroup == null)
                                {
                                    activeGroup = new PatternGroup(!string.IsNullOrEmpty(uniqueId) ? uniqueId : ("Group" + i))
                                    {
                                        Name = name
                                    };
                                    groups.Add(activeGroup);
                                }
                                activeGroup.Patterns.Add(pattern);
                                
                            }

                            // A record whose pattern could not be built sets both to null, so a
                            // headland after it starts its own group.
                            prevPattern  = pattern;
                            patternGroup = activeGroup;
                        }
                        catch (Exception ex)
                        {
                            _summary.LogMessages.Add(new LogMessage{
                                StatusCode = StatusCode.Warning,
                                Message    = "There was an issue while processing guidance.",
                                FileName   = loggingFilePath,
                                Exception  = ex
                            });
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                _summary.LogMessages.Add(new LogMessage{ StatusCode = StatusCode.Warning, 
                                                            Message = "There was an issue while reading the guidance file" ,
                                                            FileName = loggingFilePath, 
                                                            Exception = exception});
                return new List<PatternGroup>();
            }
            return groups;
        }

        /// <summary>
        /// Only the first two points of the line become A and B; any further points are dropped.
        /// </summary>
        private Pattern ToABLine(string key, Line line, double dist2)
        {
            var ab = new ABLine(key)
                         {
                             A = line[0],
                             B = line[1]
                         };

            return ab;
        }

        /// <summary>
        /// Copies every point in order, so the curve keeps the recorded shape point for point.
        /// </summary>
        private Pattern ToCurve(string key, Line line)
        {
            var curve = new Curve(key);

            foreach (var point in line)
            {
                curve.Points.Add(point);
            }

            return curve;
        }

        private Pattern ToHeadland(string key, Line line)
        {
            var headland = new Headland(key);

            foreach (var point in line)
            {
                headland.Points.Add(point);
            }

            return headland;
        }

        /// <summary>
        /// The center comes from SpatialUtilities.CalculateCenter over the recorded points, and
        /// when that gives null the record yields no pattern. The radius is the DIST1 column, and
        /// the source points are kept under Brimeto_OriginalPoints.
        /// </summary>
        private Pattern ToPivot(string key, Line line, double radius)
        {
            var pivot = new Pivot(key)
                            {
                                Center = SpatialUtilities.CalculateCenter(line)
                            };

            if (pivot.Center == null)
            {
                return null;
            }

            pivot.Radius = radius;

            pivot.Properties.Add("Brimeto_OriginalPoints", line);

            return pivot;
        }

        /// <summary>
        /// Reads the origin from the name of the single .pos file in the folder, or in the folder
        /// of a .shp path. Longitude comes before E, latitude between E and N, and an optional
        /// altitude before H. For example -97.5E40.2N300H.pos gives longitude -97.5, latitude 40.2
        /// and altitude 300, while -97.5E40.2N.pos gives altitude 0. No .pos file, or more than
        /// one, gives null.
        /// </summary>
        private Point GetOrigin(string filepath)
        {
            string[] fileNames;
            if (Path.GetExtension(filepath) == ".shp")
            {
                var onlyFileName = Path.GetFileName(filepath);
                fileNames = Directory.GetFiles(filepath.TrimEnd(onlyFileName.ToArray()), "*.pos", SearchOption.TopDirectoryOnly);
            }
            else
            {
                fileNames = Directory.GetFiles(filepath, "*.pos", SearchOption.TopDirectoryOnly);
            }

            if (fileNames.Length != 1)
            {
                return null;
            }

            var positionSplit = Path.GetFileName(fileNames[0]).Split('E');
            // Numbers are parsed with the invariant culture, so the decimal mark is a dot whatever
            // the machine's locale.
            var longitude     = Convert.ToDouble(positionSplit[0], CultureInfo.InvariantCulture);
            var latitudePart  = positionSplit[1].Split('N');
            var latitude      = Convert.ToDouble(latitudePart[0], CultureInfo.InvariantCulture);
            var altitudeSplit = latitudePart[1].Split('H');
            var altitude      = altitudeSplit.Length == 1 ? 0 : Convert.ToDouble(altitudeSplit[0], CultureInfo.InvariantCulture);

            return new Point
            {
                Longitude = longitude,
                Latitude  = latitude,
                Altitude  = altitude
            };
        }
    }
}

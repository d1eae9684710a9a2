/*
 * Turns one task folder into a Task on the shared Summary. It takes the field key from the folder
 * path and gets a local-to-UTC offset from a Track3D dbf. It builds one Session for each matching
 * row of the sibling EventHistory.dbf, then scans the task's non-empty Coverage?.shp files twice:
 * first to find which attribute columns hold useful values, then to read samples into per-session
 * data sets. Session reading must come before coverage reading, because coverage rows are matched
 * to sessions by time and fall back to each session's material name. Seed products made later use
 * the crop captured while reading sessions. Most read errors are added to summary.LogMessages
 * instead of stopping the import.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Brimeto.Ag.FarmModel.Shared.ShapeFile;
using Brimeto.Ag.FarmModel.Spatial;
using Brimeto.Ag.FarmModel.Extensions;
using Brimeto.Ag.FarmModel.Shared;

namespace Brimeto.Ag.FarmModel.FMX
{
    /// <summary>
    /// The FMXTaskFile represents the files stored in a Task folder.
    /// </summary>
    public class FMXTaskFile : FMXFile
    {
        /// <summary>
        /// Full path of the task folder. Read splits it to build the field key, so it needs at
        /// least four path segments or the index arithmetic goes out of range.
        /// </summary>
        private readonly string _folderPath;
        /// <summary>
        /// Matches a trailing "(digits)" and any spaces before it. For "Op A (42)" the match starts
        /// at the space, giving name "Op A" and cross-reference "42".
        /// </summary>
        private static readonly Regex OperatorXRefMatch = new Regex(@" *\((\d+)\)$");
        /// <summary>
        /// First valid crop seen in the event history for this task. CreateNewMaterial attaches it
        /// to Seed products, so it must be set before coverage is read.
        /// </summary>
        private Crop _crop;


        /// <summary>
        /// Initializes a new instance of the <see cref="FMXTaskFile"/> class.
        /// </summary>
        /// <param name="folderPath">The folder path.</param>
        public FMXTaskFile(string folderPath)
        {
            // Kept for Read, which derives the field key from it, and for GetTrack3doffset through
            // the task name.
            _folderPath = folderPath;

            // The name of the file is the name of the folder itself
            Name = Path.GetFileName(folderPath);
        }

        /// <summary>
        /// Rejects null or blank names, the placeholders "unidentified", "n/a" and "???" in any
        /// case, and any name starting with "Default_". Crop, operator, implement, vehicle and
        /// material names all go through this filter.
        /// </summary>
        private bool IsValidName(string name)
        {
            return !string.IsNullOrWhiteSpace(name) && 
                !string.Equals(name, "unidentified", StringComparison.InvariantCultureIgnoreCase) && 
                !string.Equals(name, "n/a", StringComparison.InvariantCultureIgnoreCase) &&
                !string.Equals(name, "???", StringComparison.InvariantCultureIgnoreCase) && 
                !name.StartsWith("Default_", StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Reads the specified summary.
        /// </summary>
        /// <param name="summary">The summary.</param>
        public override void Read(Summary summary)
        {
            // The the xref path from the folder path we have.
            // The folder path should be something like "Root\AgGPSxxxx\FieldName\DateString\TaskName"
            var splitPath = _folderPath.Split(Path.DirectorySeparatorChar);
            // Example: "Root\AgGPSxxxx\FieldName\DateString\TaskName" has five segments, so
            // indexes 1 to 3 form the key "AgGPSxxxx\FieldName\DateString".
            var len = splitPath.Length;

            // Get the key name of the field.
            string fieldKey = splitPath[len - 4] + "\\" + splitPath[len-3] + "\\" + splitPath[len-2];
            // Null when no field in the summary has this key; the task is still created, with no
            // field.
            var fieldObj = summary.Fields.FirstOrDefault(f => f.Key == fieldKey);

            // The task key extends the field key with the task folder name, so tasks with the same
            // name in different fields stay distinct.
            var task = new Task(fieldKey + "\\" + Name) { Name = Name, Field = fieldObj };

            // The event history sits in the parent (date) folder and is shared by every task
            // folder under it.
            var eventHist = Path.Combine(Path.GetDirectoryName(_folderPath), "EventHistory.dbf");
            // Must run before ReadSessions, which subtracts this offset from every session time.
            // GetTrack3doffset combines this file's directory with task.Name, which leads back to
            // the task folder.
            task.TimeOffset = GetTrack3doffset(eventHist, task);

            // Maps each session to the material named in its event row. ReadCoverageData uses it
            // only when a coverage row has no usable material name.
            var materialLookup = ReadSessions(eventHist, summary, task);

            // Collects columns across all coverage files. Each column records the index of every
            // coverage file that has it.
            var allColumns = new FMXColumnSet();
            int shpIndex = 0;
            // Get Columns
            foreach (var shpFile in Directory.EnumerateFiles(_folderPath, "Coverage?.shp").Where(f => new FileInfo(f).Length != 0))
            {
                // Indexes come from enumeration order. The second pass must use the same pattern
                // and filter so index n names the same file in both passes.
                VerifyAttributes(summary, allColumns, shpFile, shpIndex++);
            }

            // Read Coverage Samples
            shpIndex = 0;
            foreach (var shpFile in Directory.EnumerateFiles(_folderPath, "Coverage?.shp").Where(f => new FileInfo(f).Length != 0))
            {
                // Uses the columns tagged with this shpIndex to pick the sensors for each data
                // set.
                ReadCoverageData(task, shpFile, shpIndex++, allColumns, summary, materialLookup);
            }

            // Convert each .xml attachment into a task global file attachment
            foreach (var fileShp in Directory.GetFiles(_folderPath, "implements_*.xml").Where(f => new FileInfo(f).Length != 0))
            {
                // Each non-empty implements_*.xml is attached to the task under its own file name.
                Helper.AddFileToObjectsProperties(task, fileShp, Path.GetFileName(fileShp));
            }

            // Remove any sessions without data
            task.Sessions.RemoveAll(s => (s.AreaHectares.Reported.HasValue && !s.DataSets.Any(d => d.Samples.Any())));

            // Add the task
            summary.Tasks.Add(task);
        }

        /// <summary>
        /// Reads the event history to create sessions.
        /// </summary>
        /// <param name="eventHist">The path to the dbf file.</param>
        /// <param name="summary">The file summary.</param>
        /// <param name="task">The task.</param>
        private Dictionary<Session, string> ReadSessions(string eventHist, Summary summary, Task task)
        {
            // tmpFilename is the path from the "AgGps" segment on, used only to name the file in
            // log messages.
            int dbfindex = eventHist.IndexOf("AgGps", 0, StringComparison.InvariantCultureIgnoreCase);
            string tmpFilename = eventHist.Substring(dbfindex);

            // Create the dictionary.
            var returnVal = new Dictionary<Session, string>();

            // A missing file returns an empty lookup without a message. With no sessions, every
            // coverage row later finds no session and is skipped.
            if (!File.Exists(eventHist)) return returnVal;
            // An existing but zero-length file is logged and likewise yields no sessions.
            if(new FileInfo(eventHist).Length == 0)
            {
                summary.LogMessages.Add(new LogMessage
                {
                    StatusCode = default(StatusCode),
                    Message = "No session were imported. The eventHistory file does not exist, or doesn't contain any data.",
                    FileName = tmpFilename
                });

                return returnVal;
            }


            try
            {
                // FileShare.ReadWrite lets the file open even while another process has it open
                // for writing.
                using (var reader = new Shared.ShapeFile.DBaseReader(File.Open(eventHist, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), true))
                {

                    // Counts every row, including rows for other tasks, so a session key reflects
                    // its row position. Row 3 of task "T1" gives key "T13".
                    int rowIndex = 0;
                    while (reader.Read())
                    {
                        var rowValues = reader.GetValues();

                        // Rows are matched case-insensitively after trailing periods are trimmed
                        // from the event name. The task name is passed through Truncate with 30
                        // before comparing. Rows for other tasks in the same date folder are
                        // skipped.
                        if (rowValues["event"].ToString().ToLowerInvariant().TrimEnd('.') != Shared.Extensions.Truncate(Name, 30).ToLowerInvariant())
                        {
                            ++rowIndex;
                            continue;
                        }

                        // The session takes the task name as its Name and the row-based key to
                        // stay unique.
                        var session = new Session(Name + rowIndex.ToString()) { Name = Name };

                        // The dbf times are local, so subtracting the local-minus-UTC offset gives
                        // UTC. With an offset of +2 h, a 10:00 local start becomes 08:00 UTC.
                        session.StartUTC = Helper.ParseDateTime(rowValues, "date_open", "time_open", kind: DateTimeKind.Utc).Subtract(task.TimeOffset);
                        session.EndUTC = Helper.ParseDateTime(rowValues, "date_close", "time_close", kind: DateTimeKind.Utc).Subtract(task.TimeOffset);

                        // The cast unboxes and needs a double. Any other stored type throws, and
                        // the catch below then ends reading of all later rows.
                        var dur = (double) rowValues["duration"];
                        // A zero duration leaves session.Duration at its default.
                        if(dur != 0)
                            session.Duration = TimeSpan.FromSeconds(dur);

                        // These coverage statistics are copied raw into Properties and only when
                        // the column exists.
                        if (rowValues.ContainsKey("cover_dist")) session.Properties.Add("cover_dist", rowValues["cover_dist"]);
                        if (rowValues.ContainsKey("cover_time")) session.Properties.Add("cover_time", rowValues["cover_time"]);
                        if (rowValues.ContainsKey("engagetime")) session.Properties.Add("engagetime", rowValues["engagetime"]);

                        // gps cover area is in sq meters.convert to Ha.
                        var reportedArea = Helper.ToDouble(rowValues["cover_area"]) * 0.0001;
                        // Cover area is square metres times 0.0001, so 25,000 m² gives 2.5 ha.
                        // Zero leaves Reported unset, and Read's cleanup removes only sessions
                        // that have a Reported area and no samples.
                        if (reportedArea != 0)
                            session.AreaHectares.Reported = reportedArea;


                        // Wind and temperature values are taken as stored, with no unit
                        // conversion.
                        if (rowValues.ContainsKey("windspeed")) session.Conditions.WindSpeedKPH = Helper.ToDouble(rowValues["windspeed"]);
                        if (rowValues.ContainsKey("wgspeed")) session.Conditions.WindGustSpeedKPH = Helper.ToDouble(rowValues["wgspeed"]);
                        // The string mappings below match exact lowercase text only, so "North"
                        // would give heading -1.
                        if (rowValues.ContainsKey("wdirection")) session.Conditions.WindDirectionDEG = ToHeading(rowValues["wdirection"].ToString());
                        if (rowValues.ContainsKey("soil")) session.Conditions.SoilCondition = GetSoilCondition(rowValues["soil"].ToString());
                        if (rowValues.ContainsKey("skycond")) session.Conditions.SkyCondition = GetSkyCondition(rowValues["skycond"].ToString());
                        if (rowValues.ContainsKey("temper")) session.Conditions.Temperature = Helper.ToDouble(rowValues["temper"]);
                        if (rowValues.ContainsKey("soiltype")) session.Conditions.SoilType = ToSoilType(rowValues["soiltype"].ToString());

                        // Crop names are optional per row. Invalid placeholders are ignored.
                        if (rowValues.ContainsKey("crop"))
                        {
                            var name = rowValues["crop"].ToString();
                            if (IsValidName(name))
                            {
                                // The crop is registered on the summary for every valid row, even
                                // when it does not become the task crop.
                                var crop = summary.Crops.GetOrAdd(new Crop(name) { Name = name });
                                // The task crop and _crop come from the first valid crop row only.
                                if (task.Crop == null) // Only add the first crop a task, not the subsequent ones.
                                {
                                    task.Crop = crop;
                                    _crop = crop;
                                }
                            }
                        }


                        // The operator column is read without a ContainsKey check, unlike most
                        // other columns here.
                        var multiOps = rowValues["operator"].ToString();
                        if (IsValidName(multiOps))
                        {
                            // The operator is keyed by the full raw text, so "Op A (42)" and "Op
                            // A" stay separate operators even though both have Name "Op A".
                            var operatorNameXref =  ParseOperatorNameXref(multiOps);
                            var op = summary.Operators.GetOrAdd(
                                new Operator(multiOps) { Name = operatorNameXref.Item1, XREF = operatorNameXref .Item2, XREFProvider = "TABS"});
                            // Operator time is the session duration in seconds.
                            var opUse = new OperatorUse {Operator = op};
                            opUse.TimeTotals.Reported = session.Duration.TotalSeconds;
                            session.Operators.Add(opUse);
                        }

                        // Implement and vehicle uses below copy the session's reported area and
                        // duration as their totals.
                        if (rowValues.ContainsKey("implement"))
                        {
                            var multiImp = rowValues["implement"].ToString();
                            if (IsValidName(multiImp))
                            {
                                var imp = summary.Implements.GetOrAdd(
                                    new Implement(multiImp) { Name = multiImp });
                                var impUse = new ImplementUse { Implement = imp };
                                impUse.AreaTotals.Reported = session.AreaHectares.Reported;
                                impUse.TimeTotals.Reported = session.Duration.TotalSeconds;

                                session.Implements.Add(impUse);
                            }
                        }

                        if (rowValues.ContainsKey("vehicle"))
                        {
                            var multiVehicle = rowValues["vehicle"].ToString();
                            if (IsValidName(multiVehicle))
                            {
                                var veh = summary.Vehicles.GetOrAdd(
                                    new Vehicle(multiVehicle) { Name = multiVehicle });
                                var vehUse = new VehicleUse { Vehicle = veh };
                                vehUse.AreaTotals.Reported = session.AreaHectares.Reported;
                                vehUse.TimeTotals.Reported = session.Duration.TotalSeconds;

                                session.Vehicles.Add(vehUse);
                            }
                        }

                        // Get the Product name from the Material. This is not used unless the coverage file does not have the material name in it.
                        if (rowValues.ContainsKey("material") && !string.IsNullOrWhiteSpace(rowValues["material"].ToString()))
                        {
                            // Only sessions with a non-blank material get an entry. The name is
                            // not checked by IsValidName here; GetMaterialName does that later.
                            returnVal.Add(session, rowValues["material"].ToString());
                        }


                        // The session is added whether or not it has a material, operator or
                        // equipment.
                        task.Sessions.Add(session);
                        // Counted after adding, so the next matching row gets the next key.
                        ++rowIndex;
                    }
                }
            }
            catch (Exception ex)
            {
                // Sessions added before the failure stay on the task, and the lookup built so far
                // is still returned.
                summary.LogMessages.Add(new LogMessage
                {
                    StatusCode = default(StatusCode),
                    Message = "There was an issue reading the EventHistory file.",
                    FileName = tmpFilename,
                    Exception = ex
                });
            }
            // Returned even after an exception, so Read always goes on to coverage.
            return returnVal;
        }

        /// <summary>
        /// Returns (name, xref) when the suffix is present, otherwise (whole text, null).
        /// </summary>
        private static Tuple<string, string> ParseOperatorNameXref(string text)
        {
            var mch = OperatorXRefMatch.Match(text);
            return mch.Success
                ? Tuple.Create(text.Substring(0, mch.Index), mch.Groups[1].Value)
                : Tuple.Create(text, (string)null);
        }

        /// <summary>
        /// Searches the task folder and its subfolders for Track3D_*.dbf files. The first file that
        /// yields an offset wins; per-file errors are ignored. Without an offset, times are treated
        /// as already UTC.
        /// </summary>
        private TimeSpan GetTrack3doffset(string path, Task task)
        {
            // path is EventHistory.dbf, so its directory plus the task name is the task folder.
            var directory = Path.Combine(Path.GetDirectoryName(path), task.Name);

            var track3dFilter = "Track3D_*.dbf";
            var track3dFiles = Directory.GetFiles(directory, track3dFilter, SearchOption.AllDirectories);

            foreach (var track3dFile in track3dFiles)
            {
                try
                {
                    var offset = ReadTrack3d(track3dFile);
                    if (offset != null) return offset.Value;
                }
                catch (Exception)
                {
                    // We're in a try-catch because this method is not as robust as it could be, and we don't want to 
                    // stop the rest of the process.
                }
            }

            return TimeSpan.Zero;
        }

        /// <summary>
        /// Derives the local-minus-UTC offset from the first row only, and returns null when the
        /// file has no rows.
        /// </summary>
        private TimeSpan? ReadTrack3d(string track3dFile)
        {
            using (var track3dReader = new Shared.ShapeFile.DBaseReader(File.Open(track3dFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), true))
            {
                // Read a single row.
                if (!track3dReader.Read())
                {
                    return null;
                }

                var zero = track3dReader.GetValues();
                // Both times are combined with UTC_Date because the local date is not read, so a
                // row near midnight can be off by a whole day.
                var zeroUtc = Helper.ParseDateTime(zero, "UTC_Date", "UTC_Time", kind: DateTimeKind.Unspecified);
                var zeroLocal = Helper.ParseDateTime(zero, "UTC_Date", "Local_Time", kind: DateTimeKind.Unspecified);

                // RoundTo(15) is applied to the raw difference before the day correction below.
                var offset = (zeroLocal - zeroUtc).RoundTo(15);

                // If the offset is greater than 12 hours, then it is most likely a different day. Adjust accordingly.
                if (offset.TotalHours < -12)
                {
                    // Example: UTC 23:30 and local 01:30 both get the same date, giving -22 h.
                    // Adding 24 h gives +2 h.
                    return offset.Add(TimeSpan.FromHours(24));
                }
                else if (offset.TotalHours > 12)
                {
                    // Likewise, a raw +22 h becomes -2 h, so results stay within 12 h either way.
                    return offset.Subtract(TimeSpan.FromHours(24));
                }

                return offset;
            }
        }

        /// <summary>
        /// Exact, case-sensitive match on the event history text; anything else, including other
        /// casing, gives Unknown.
        /// </summary>
        private SoilType ToSoilType(string p)
        {
            switch (p)
            {
                case "clay":
                    return SoilType.Clay;
                case "clay loam":
                    return SoilType.ClayLoam;
                case "sandy":
                    return SoilType.Sandy;
                case "sandy loam":
                    return SoilType.SandyLoam;
                case "silt":
                    return SoilType.Silt;
                case "loam":
                    return SoilType.Loam;
            }
            return SoilType.Unknown;
        }

        /// <summary>
        /// "cloudy" maps to Overcast; only these three strings are recognised.
        /// </summary>
        private SkyCondition GetSkyCondition(string p)
        {
            switch (p)
            {
                case "sunny":
                    return SkyCondition.Sunny;
                case "cloudy":
                    return SkyCondition.Overcast;
                case "mostly cloudy":
                    return SkyCondition.MostlyCloudy;
            }
            return SkyCondition.Unknown;
        }

        /// <summary>
        /// Only "wet" and "dry" are recognised.
        /// </summary>
        private SoilCondition GetSoilCondition(string p)
        {
            switch (p)
            {
                case "wet":
                    return SoilCondition.Wet;
                case "dry":
                    return SoilCondition.Dry;
            }
            return SoilCondition.Unknown;
        }

        /// <summary>
        /// Sixteen compass points 22.5 degrees apart, clockwise from north at 0. Unrecognised text
        /// returns -1, which is outside 0 to 337.5.
        /// </summary>
        private double ToHeading(string p)
        {
            switch (p)
            {
                case "north":
                    return 0;
                case "north-northeast":
                    return 22.5;
                case "northeast":
                    return 45;
                case "east-northeast":
                    return 67.5;
                case "east":
                    return 90;
                case "east-southeast":
                    return 112.5;
                case "southeast":
                    return 135;
                case "south-southeast":
                    return 157.5;
                case "south":
                    return 180;
                case "south-southwest":
                    return 202.5;
                case "southwest":
                    return 225;
                case "west-southwest":
                    return 247.5;
                case "west":
                    return 270;
                case "west-northwest":
                    return 292.5;
                case "northwest":
                    return 315;
                case "north-northwest":
                    return 337.5;
            }
            return -1;
        }

        /// <summary>
        /// Reads one coverage file. Each shape is matched to a session by its closed time, samples
        /// are grouped into one data set per session for this file, and the sample values come from
        /// the columns VerifyAttributes found in it.
        /// </summary>
        private void ReadCoverageData(Task task, string shp, int shpIndex, FMXColumnSet allColumns, Summary summary, Dictionary<Session, string> materialLookup)
        {
            // Just convert it to the AgGps folder. We don't need to get the full relative path here
            int dbfindex = shp.IndexOf("AgGPS", 0, StringComparison.InvariantCultureIgnoreCase);
            // Path from the "AgGPS" segment on, used only for log messages.
            string tmpFilename = shp.Substring(dbfindex);

            if (!File.Exists(shp)) return;

            // Read already skips zero-length files, so this branch covers direct calls or a file
            // that changed in between.
            if (new FileInfo(shp).Length == 0)
            {
                summary.LogMessages.Add(new LogMessage
                {
                    StatusCode = default(StatusCode),
                    Message = "No coverage imported, The coverage file does not contain any data. ",
                    FileName = tmpFilename
                });

                return;
            }

            try
            {
                using (var reader = new ShapeFileReader(shp))
                {
                    // Only the columns found useful in this file become sensors. A column seen
                    // only in another coverage file is not added here.
                    var shpColumns = allColumns.Where(col => col.CoverageSHPs.Contains(shpIndex)).ToList();
                    // ToDictionary throws if two columns share a sensor, and the catch below would
                    // log the whole file as failed.
                    var columnForSensor = shpColumns.ToDictionary(col => col.Sensor);

                    // Builders are created lazily per session key. The selector hands each entry's
                    // SampleListBuilder to the dictionary for disposal when this block ends.
                    using (var sampleBuilders = new DisposableDictionary<string, Tuple<DataSet, SampleListBuilder>>(o => o.Value.Item2))
                    {
                        var numberRead = 0;

                        IGeometry geoThing;
                        // The reader returns null after the last shape; the attribute row is read
                        // after each geometry.
                        while ((geoThing = reader.Read()) != null)
                        {
                            var rowValues = reader.GetValues();
                            var dateClosed = Helper.ParseDateTime(rowValues, "dateclosed", "timeclosed", kind: DateTimeKind.Unspecified);

                            // A missing AppType reads as 0. A single harvest row marks the task,
                            // and the flag is OR-ed so it is never cleared.
                            if (Helper.Lookup(rowValues, "AppType", 0d) == (int)FMXAppType.Harvest)
                            {
                                task.Type |= TaskType.Harvest;
                            }

                            // Dateclosed has to be converted from the local time to UTC
                            var closedUTC = new DateTime();
                            // If dateClosed is DateTime.MinValue, closedUTC stays at the default
                            // DateTime. Only a session starting at that same minimum could then
                            // match.
                            if (dateClosed != DateTime.MinValue) closedUTC = new DateTime(dateClosed.Subtract(task.TimeOffset).Ticks, DateTimeKind.Utc);


                            // Pretty sure we can then just match by StartUTC <= dateclosed
                            var session = task.Sessions.OrderByDescending(o => o.StartUTC).FirstOrDefault(o => o.StartUTC <= closedUTC);
                            // Picks the session with the latest start at or before the closed
                            // time. With starts at 08:00 and 12:00 UTC, a 12:30 row goes to the
                            // 12:00 session, and a 07:00 row finds none and is dropped.
                            if (session == null) continue;

                            // The first row for a session creates its data set, keyed by session
                            // key plus file index ("T13" and file 0 give "T130"). It gets one
                            // SensorUse per column of this file, is attached to the session, and
                            // its sample writer is opened.
                            var sampleBuilderTuple = sampleBuilders.GetOrAdd(session.Key, sessionKey =>
                            {
                                var dataSet = new DataSet(sessionKey + shpIndex);
                                foreach (var col in shpColumns)
                                {
                                    dataSet.SensorUses.Add(new SensorUse { Sensor = col.Sensor });
                                }

                                session.DataSets.Add(dataSet);

                                var deferredWriter = dataSet.Samples.Open();
                                return Tuple.Create(dataSet, deferredWriter);
                            });


                            // Each sample is stamped with the UTC closed time and carries the
                            // shape's geometry.
                            var sb = new SampleBuilder { CreatedUTC = closedUTC, Geometry = geoThing };

                            // find the product name in the column value, or the session, or a generic name
                            var materialName = materialLookup.ContainsKey(session) ? materialLookup[session] : String.Empty;

                            // Add the product reference if we didn't skip it
                            Product product;
                            // A coverage material name wins over the session's event-history
                            // material, with a generic name as last resort. The product is added
                            // to a session only once.
                            if (HasUsefulProduct(summary, rowValues, materialName, out product))
                            {
                                if (!session.Products.Any(use => use.Product == product))
                                {
                                    session.Products.Add(new ProductUse() { Product = product });
                                }
                            }

                            // collect interesting SensorUses and their values
                            foreach (var sensorUse in sampleBuilderTuple.Item1.SensorUses)
                            {
                                // Every sensor in the data set came from shpColumns, so the lookup
                                // finds a column for it.
                                var col = columnForSensor[sensorUse.Sensor];
                                var val = col.GetValue(rowValues);

                                // map gps status values to known enum values
                                if (col.Key == "GPS_Status") val = (int)MapGpsStatus(val);

                                // Only applied-rate values carry the product, which may be null
                                // when no useful product was found; other values have none.
                                sb.SampleValues.Add(new SampleValueBuilder
                                {
                                    Product = col.IsAppliedRate ? product : (Product)null,
                                    SensorUseValue = new SensorUseValueBuilder { SensorUse = sensorUse, Value = val }
                                });
                            }

                            // add our sample to the data set
                            sampleBuilderTuple.Item2.Add(sb);

                            // some basic progress
                            ++numberRead;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Samples already handed to the builders are kept; the log names the coverage
                // file.
                summary.LogMessages.Add(new LogMessage
                {
                    StatusCode = default(StatusCode),
                    Message = "There was an issue reading the coverage file.",
                    FileName = tmpFilename,
                    Exception = e
                });
            }
        }

        /// <summary>
        /// The status is truncated to an int. Codes 12 to 15 all map to FullRTK, 0 and 11 both map
        /// to AutonomousPositioning, and codes outside 0 to 15 give Unknown.
        /// </summary>
        private GPSQuality MapGpsStatus(double value)
        {
            switch ((int)value)
            {
                case 12:
                case 13:
                case 14:
                case 15:
                    return GPSQuality.FullRTK;
                case 0:
                case 11:
                    return GPSQuality.AutonomousPositioning;
                case 5:
                    return GPSQuality.Differential;
                case 2:
                    return GPSQuality.PPS;
                case 6:
                    return GPSQuality.FloatRTK;
                case 1:
                    return GPSQuality.SPS;
                case 3:
                    return GPSQuality.StaticIonosphericSolution;
                case 4:
                    return GPSQuality.RTKFix;
                case 7:
                    return GPSQuality.FullUSB;
                case 8:
                    return GPSQuality.StarFireITC;
                case 9:
                    return GPSQuality.ApproximatePositioning;
                case 10:
                    return GPSQuality.DeadReckoning;
            }
            return GPSQuality.Unknown;
        }

        /// <summary>
        /// Scans the dbf paired with a coverage file to find which candidate columns hold a useful
        /// value in at least one row. Each hit is registered in allColumns with this file's index.
        /// Because GetOrAdd reuses entries, one column collects the indexes of every file that has
        /// it.
        /// </summary>
        private void VerifyAttributes(Summary summary, FMXColumnSet allColumns, string shpPath, int shpIndex)
        {
            // Maintain a list of column name/values that exist
            // values that always appear should be removed by the caller
            var coverageSetupFields = new FMXColumnSet
            {
                new FMXColumn("Height", SensorType.RawSensor, 1), // meters
                new FMXColumn("Speed", SensorType.GroundSpeed, 1), // mps
                new FMXColumn("Singulatn", SensorType.SingulationType, 1), // %
                new FMXColumn("Population", SensorType.SeedsPerUnitArea, 0.0001), // sq meters -> sq ha
                new FMXColumn("Duration", SensorType.TimeDuration, 1), // seconds
                new FMXColumn("NDVI", SensorType.NDVI, 1), // index
                new FMXColumn("XTE", SensorType.CrossTrackError, 1), // meters
                new FMXColumn("Skips_Perc", SensorType.Skips, 1), // %
                new FMXColumn("Mults_Perc", SensorType.Multiples, 1), // %
                new FMXColumn("Moisture", SensorType.Moisture, 1), // %
                new FMXColumn("AppldRate", SensorType.AppliedMaterialRate, 1), // this could be solid or liquid - we'll decide later
                new FMXColumn("GPS_Status", SensorType.GPSQuality, 1)
            };

            // The attributes live in the dbf that shares the coverage file's base name.
            var dbf = Path.ChangeExtension(shpPath, "dbf");

            try
            {
                using (var reader = new DBaseReader(dbf))
                {
                    // Stops as soon as every candidate has been found, so a file where all columns
                    // appear early is not read to the end.
                    while (coverageSetupFields.Any() && reader.Read())
                    {
                        var rowValues = reader.GetValues();
                        // Hits are removed after the inner loop, because removing from
                        // coverageSetupFields while iterating it would throw.
                        var hit = new List<FMXColumn>();
                        foreach (var col in coverageSetupFields)
                        {
                            // A column is skipped until some row has a value its IsUsefulValue
                            // accepts.
                            if (!col.IsUsefulValue(rowValues))
                                continue;

                            hit.Add(col);

                            // add the refinement references
                            var measurementType = Units.Unknown;
                            var refinementFactor = 1.0;
                            var name = "Rate";
                            // The applied-rate column is renamed and rescaled from the AppType of
                            // the first row where it is useful. Without an AppType column it is
                            // registered unchanged.
                            if (col.IsAppliedRate && rowValues.ContainsKey("AppType"))
                            {
                                // Converted with the invariant culture so the numeric code is not
                                // affected by locale.
                                var appType = (FMXAppType)Convert.ToInt32(rowValues["AppType"], CultureInfo.InvariantCulture);
                                var sensorType = SensorType.AppliedMaterialRate;

                                switch (appType)
                                {
                                    case FMXAppType.Seed:
                                        name = "Seed Rate";
                                        // Seed rates use factor 0.1 and thousand-seeds-per-hectare
                                        // units; the other types below use 0.0001.
                                        refinementFactor = 0.1; // 100 seeds -> 1000 seeds / ha
                                        measurementType = Units.SeedQuantity_K_Per_HA;
                                        sensorType = SensorType.SeedRate;
                                        break;
                                    case FMXAppType.Liquid:
                                        name = "Liquid Rate";
                                        refinementFactor = 0.0001; // l / sq km -> l/ha
                                        measurementType = Units.VolumeDensity_L_HA;
                                        break;
                                    case FMXAppType.GranularSeed:
                                        name = "Granular Seed Rate";
                                        refinementFactor = 0.0001; // kg/skm -> kg/ha
                                        measurementType = Units.MassDensity_KG_HA;
                                        break;
                                    case FMXAppType.Granular:
                                        name = "Solid Rate";
                                        refinementFactor = 0.0001; // kg/skm -> kg/ha
                                        measurementType = Units.MassDensity_KG_HA;
                                        break;
                                    case FMXAppType.Anhydrous:
                                        name = "Anhydrous Rate";
                                        refinementFactor = 0.0001; // kg/skm -> kg/ha
                                        measurementType = Units.MassDensity_NH3_KG_HA;
                                        break;
                                    // Unrecognised types, including Harvest, still register a rate
                                    // column, named "Unknown Rate" with Unknown units.
                                    default:
                                        name = "Unknown Rate";
                                        refinementFactor = 0.0001;
                                        measurementType = Units.Unknown;
                                        break;
                                }

                                // Columns are shared by name, so two files of the same app type
                                // add their indexes to the same rate column.
                                allColumns.GetOrAdd(new FMXColumn(name, measurementType, refinementFactor, sensorType)).CoverageSHPs
                                    .Add(shpIndex);
                            }
                            else
                            {
                                allColumns.GetOrAdd(col).CoverageSHPs.Add(shpIndex);
                            }
                        }

                        foreach (var col in hit)
                        {
                            coverageSetupFields.Remove(col);
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                // The error entry names the dbf from its "AgGps" segment on; columns found before
                // the error stay registered.
                var dbfindex = dbf.IndexOf("AgGps", 0, StringComparison.InvariantCultureIgnoreCase);
                summary.LogMessages.Add(new LogMessage
                {
                    StatusCode = default(StatusCode),
                    Message = "There was an error reading the coverage file.",
                    FileName = dbf.Substring(dbfindex),
                    Exception = ex
                });

            }

        }

        /// <summary>
        /// Resolves the product for a coverage row. It gives none when the row has no apptype, is a
        /// harvest row, or has no usable name. Otherwise it reuses a summary product with the same
        /// lowercased key or creates and registers a new one.
        /// </summary>
        private bool HasUsefulProduct(Summary summary, IDictionary<string, object> values, string sessionMaterialName, out Product product)
        {
            product = null;
            if (!values.ContainsKey("apptype"))
                return false;

            // Converted with the invariant culture, as in VerifyAttributes.
            var appType = (FMXAppType) Convert.ToInt32(values["apptype"], CultureInfo.InvariantCulture);
            if (appType == FMXAppType.Harvest)
                return false;


            // The coverage row's material is tried before the session's material.
            var materialName = GetMaterialName(values["material"].ToString(), sessionMaterialName, appType);
            if (string.IsNullOrEmpty(materialName))
                return false;

            // Products are keyed by the lowercased name, so "Urea" and "UREA" share one product.
            // CreateNewMaterial uses the same lowercased key, which keeps this lookup consistent.
            var existingProduct = summary.Products.FirstOrDefault(p => p.Key == materialName.ToLower());
            if (existingProduct != null)
            {
                product = existingProduct;
                return true;
            }

            product = CreateNewMaterial(appType, materialName);
            // Registered on the summary, so later rows and tasks find it by key.
            summary.Products.Add(product);

            return true;
        }

        /// <summary>
        /// Returns the first valid name, checking the coverage value before the session value. It
        /// otherwise falls back to a generic name per application type, and returns null for any
        /// other type, which means no product.
        /// </summary>
        private string GetMaterialName(string coverageName, string sessionMaterialName, FMXAppType appType)
        {
            if (IsValidName(coverageName)) return coverageName;
            if (IsValidName(sessionMaterialName)) return sessionMaterialName;

            switch (appType)
            {
                case FMXAppType.Seed:
                    return "Generic Seed";
                case FMXAppType.Liquid:
                    return "Generic Liquid";
                case FMXAppType.GranularSeed:
                    return "Generic Granular Seed";
                case FMXAppType.Granular:
                    return "Generic Solid";
                case FMXAppType.Anhydrous:
                    return "Generic Anhydrous";
            }

            return null;
        }

        /// <summary>
        /// Builds a product whose key is the lowercased name and whose Name keeps the original
        /// casing. Seed and granular seed become Seed products tied to _crop; each application type
        /// sets its own form and units.
        /// </summary>
        private Product CreateNewMaterial(FMXAppType appType, string materialName)
        {
            Product product = null;
            var materialLwr = materialName.ToLower();

            switch (appType)
            {
                case FMXAppType.Seed:
                    product = new Seed(materialLwr) { Form = ProductForm.Seed, Units = Units.SeedQuantity_K_Each, Crop = _crop };
                    break;
                case FMXAppType.Liquid:
                    product = new Product(materialLwr) { Form = ProductForm.Liquid, Units = Units.VolumeElectric_Litre };
                    break;
                case FMXAppType.GranularSeed:
                    product = new Seed(materialLwr) { Form = ProductForm.SolidGranularSeed, Units = Units.GermRate, Crop = _crop };
                    break;
                case FMXAppType.Granular:
                    product = new Product(materialLwr) { Form = ProductForm.Solid, Units = Units.GermRate };
                    break;
                case FMXAppType.Anhydrous:
                    product = new Product(materialLwr) { Form = ProductForm.Anhydrous, Units = Units.GermRate };
                    break;
                default:
                    product = new Product(materialLwr) { Form = ProductForm.Unknown, Units = Units.Unknown };
                    break;
            }

            // Restores the original casing for display after the lowercase key was used in the
            // constructor.
            product.Name = materialName;
            return product;
        }

        private bool IsUsefulValue(object p)
        {
            if (p == null || p.ToString() == String.Empty) return false;
            return !(Helper.ToDouble(p) == 0);
        }
    }
}

/*
 * Exports a farm model summary as a tree of folders and files under an AgGPS root: a Prescriptions
 * folder, a Data Dictionary text file, and a Data folder with one client/farm/field subfolder per
 * field. WriteFiles sets the order: it creates the root and Data folders, hands prescription work
 * orders to RxUtilities, writes the section-per-category dictionary, then each field's boundary,
 * feature, guidance and position marker files, and last each field's event history table and
 * per-task coverage shapefiles. Field and task output both build their folders through
 * CreateFolderStructure, so neither needs the other to run first. Every shapefile and DBF gets its
 * column layout from the Create...Cols helpers at the end. The exporters fill those columns
 * through dictionaries keyed by column name.
 */
using System;
using System.IO;
using System.Globalization;
using System.Collections.Generic;
using System.Linq;
using Brimeto.Ag.FarmModel.Spatial;
using Brimeto.Ag.FarmModel.Shared.Prescriptions;
using Brimeto.Ag.FarmModel.Extensions;
using Brimeto.Ag.FarmModel.Shared.ShapeFile;
using Brimeto.Ag.FarmModel.TaskData;
using Brimeto.Ag.FarmModel.Guidance;

namespace Brimeto.Ag.FarmModel.FMX
{
	/// <summary>
	/// Writes farm model data in the FMX folder layout
	/// </summary>
	public class FMXWriter : IWriter
	{
		public string Application { get; set; }
		public string ApplicationVersion { get; set; }
        public string Context { get; set; }
        /// <summary>
        /// The private setter means only this class can replace the settings object. The
        /// constructor sets it to an FMXWriterSettings instance.
        /// </summary>
        public Settings UserSettings { get; private set; }

        /// <summary>
        /// False when UserSettings is null or its unit system is anything other than Metric. The
        /// value is only passed on to the prescription export.
        /// </summary>
        public bool UseMetric => UserSettings != null &&
                                 UserSettings.UnitSystem == UnitSystem.Metric;

		/// <summary>
		/// Constructors
		/// </summary>
		public FMXWriter()
		{
			// UserSettings starts non-null, so UseMetric depends only on the UnitSystem this
			// settings object reports.
			UserSettings = new FMXWriterSettings();
		}

		/// <summary>
		/// Writes Farm Model summary out
		/// </summary>
		/// <param name="summary">Summary to write</param>
		/// <param name="folder">Folder to write to</param>
		public void WriteFiles(Summary summary, string folder)
		{
			// Create root folders
			var agGPSFolder = CreateAgGPSFolder( folder );
            // Data sits under AgGPS. Both WriteFields and WriteTasks build client/farm/field
            // folders beneath it.
            var dataFolder = CreateDataFolder(agGPSFolder);

			// Export all files
			WritePrescriptions( summary.WorkOrders, agGPSFolder );
			// The dictionary lists names from the whole summary, so it is written once per export
			// and not per field.
			WriteDataDictionary( summary, agGPSFolder );
			// Fields are written before tasks. Either order would work, because each path creates
			// any folders it is missing.
			WriteFields( summary, dataFolder );
			WriteTasks( summary, dataFolder );
		}

        /// <summary>
        /// Writes prescription work orders to path
        /// </summary>
        public void WritePrescriptions(IEnumerable<WorkOrder> workOrders, string path)
        {
            // Repeated exports to the same folder reuse an existing Prescriptions folder.
            string rxPath = CreateRxFolder(path);

            // Work orders without an RxMap are filtered out here and produce no output. The unit
            // flag comes from UserSettings through UseMetric.
            RxUtilities.ExportPrescriptions(workOrders.Where(o => o.RxMap != null), 
                                            rxPath, 
                                            UseMetric, 
                                            null);
        }

        /// <summary>
        /// Writes EZOffice_DataDictionary.txt
        /// </summary>
        private void WriteDataDictionary(Summary summary, string agGPSpath)
		{
			// The dictionary lives in its own folder directly under AgGPS.
			var dir = Path.Combine(agGPSpath, "Data Dictionary");
            if (!Directory.Exists(dir))
            {
                Directory.CreateDirectory(dir);
            }

            // The false argument overwrites an existing dictionary file instead of appending to
            // it, so a re-export replaces the old lists.
            using (var writer = new StreamWriter(Path.Combine(dir, "EZOffice_DataDictionary.txt"), false))
            {
                // Every section is a bracketed header, one name per line, and a closing blank
                // line. An empty collection still produces its header and blank line. For example,
                // two clients give "[Client]", both names, then an empty line.
                writer.WriteLine("[Client]");
                foreach (Client client in summary.Clients)
				{
                    writer.WriteLine(client.Name);
				}
                writer.WriteLine();
				writer.WriteLine("[Farm]");
                foreach (var farm in summary.Farms)
				{
                    writer.WriteLine(farm.Name);
				}
                writer.WriteLine();
				writer.WriteLine("[Field]");
				foreach (var field in summary.Fields)
				{
					writer.WriteLine(field.Name);
				}
                writer.WriteLine();
				writer.WriteLine("[Event]");
                foreach (var opType in summary.OperationTypes)
                {
                    // Operation types are written as they are, not through a Name property like
                    // the other sections.
                    writer.WriteLine(opType);
                }
                writer.WriteLine();
				writer.WriteLine("[Crop]");
				foreach (var crop in summary.Crops)
				{
                    writer.WriteLine(crop.Name);
				}
                writer.WriteLine();
				writer.WriteLine("[Material]");
				// Only products matched by the CoverageMaterials filter appear, so other products
				// in the summary are left out of this list.
				foreach (var material in summary.Products(ProductFilter.CoverageMaterials))
				{
                    writer.WriteLine(material.Name);
				}
                writer.WriteLine();
				writer.WriteLine("[Operator]");
				foreach (var operatorr in summary.Operators)
				{
                    writer.WriteLine(operatorr.Name);
				}
                writer.WriteLine();
                // Operators with a blank or whitespace license are skipped. With three operators
                // and one blank license, this section has two lines, so its lines don't line up by
                // position with the [Operator] section.
                writer.WriteLine("[Operator EPA#]");
                foreach (var operatorr in summary.Operators)
                {
                    if (!String.IsNullOrWhiteSpace(operatorr.LicenseNumber))
                    {
                        writer.WriteLine(operatorr.LicenseNumber);
                    }
                }
                writer.WriteLine();
				writer.WriteLine("[Vehicle]");
				foreach (var vehicle in summary.Vehicles )
				{
                    writer.WriteLine(vehicle.Name);
				}
                writer.WriteLine();
				writer.WriteLine("[Implement]");
				foreach (var implement in summary.Implements)
				{
                    writer.WriteLine(implement.Name);
				}
                writer.WriteLine();
			}
		}

		/// <summary>
		/// Writes, for each field that has tasks, one EventHistory.dbf with a row per session. Each
		/// distinctly named task also gets a folder of coverage shapefiles, one per dataset
		/// position.
		/// </summary>
		private void WriteTasks(Summary summary, string datapath)
        {
			// With no tasks, no event history files or task folders are created at all.
			if (summary.Tasks.Count == 0)
			{
				return;
			}

            // Tasks are grouped by their Field object. Tasks whose Field is null are dropped,
            // because they have no client/farm/field folder to go into.
            var fields = from task in summary.Tasks
						 group task by task.Field into grps
						 where grps.Key != null
						 select grps;

            foreach (var fieldGroup in fields)
            {
				var field = fieldGroup.Key;
                var folderPath = CreateFolderStructure(datapath, field);

                // The builder stays open across every task of the field, so all of the field's
                // sessions end up as rows in one file.
                using (var builder = new DBFBuilder(Path.Combine(folderPath, "EventHistory.dbf"), CreateEventHistoryCol()))
                {
					// Grouping by the lowercase name merges, for example, "Spray" and "spray" into
					// one folder. The folder name and the task type then come from whichever task
					// of the group comes first.
					var taskGroup = from task in fieldGroup
										group task by task.Name.ToLowerInvariant();

                    foreach (var group in taskGroup)
					{
						var name = group.First().Name;
						var taskType = group.First().Type;
						// The task name is sanitized before it becomes a folder name.
						var taskFolder = Path.Combine(folderPath, RemoveIllegalCharacters(name));
						
						if (!Directory.Exists(taskFolder))
						{
							Directory.CreateDirectory(taskFolder);
						}

						// Maps a dataset's position within its session to every dataset at that
						// position across the group's sessions. For example, two sessions with two
						// datasets each give key 0 holding both first datasets and key 1 holding
						// both second ones.
						var coverageFileCount = new Dictionary<int, List<DataSet>>();
						foreach (var task in group)
                        {
    						foreach (var session in task.Sessions)
                            {
                                // Each session adds one event history row, even when it has no
                                // datasets.
                                ExportSessionToEventHistoryFile(task, session, builder);

                                // The position counter restarts for every session, so the first
                                // dataset of each session always lands under key 0.
                                int historyCount = 0;
                                foreach (var dataset in session.DataSets)
                                {
                                    List<DataSet> dataSetList;
                                    if (!coverageFileCount.TryGetValue(historyCount, out dataSetList))
                                    {
                                        dataSetList = new List<DataSet>();
                                        coverageFileCount.Add( historyCount, dataSetList );
                                    }
                                    dataSetList.Add( dataset );
                                    historyCount++;
                                }
    						}
                        }

						foreach (var kvp in coverageFileCount)
						{
							// Each key becomes its own polygon shapefile: key 0 writes
							// Coverage.shp and key 1 writes Coverage1.shp.
							using (var shpbuilder = new ShapeFileBuilder(GetCoverageFilename(taskFolder, kvp.Key), CreateCoverageCols(), ShapeType.Polygon))
							{
								foreach (var dataSet in kvp.Value)
								{
									// Every dataset in the file is classified with the task type
									// of the group's first task.
									ExportToCoverageFile(dataSet, shpbuilder, taskType);
								}
							}
						}
					}
                }
            }
        }

        /// <summary>
        /// Writes one coverage polygon per sample of the dataset. The app type and rate scale are
        /// worked out once for the whole dataset.
        /// </summary>
        private void ExportToCoverageFile(DataSet dataset, ShapeFileBuilder shpBuilder, TaskType taskType)
        {
            // The rate sensor is picked by priority: application rate first, then population, then
            // machine load. The first matching sensor use of that type wins.
            SensorUse rateSensor = dataset.SensorUses.FirstOrDefault(o => o.Sensor.SensorType == SensorType.ApplicationRate) ??
                                   dataset.SensorUses.FirstOrDefault(o => o.Sensor.SensorType == SensorType.Population) ?? 
                                   dataset.SensorUses.FirstOrDefault(o => o.Sensor.SensorType == SensorType.MachineLoad);

            // The product is taken from the rate sensor's first ProductStats entry. Without a rate
            // sensor, the product is null and the Material column gets no name.
            Product product = rateSensor?.ProductStats.FirstOrDefault().Key;
            double rateConversion;
            // rateConversion comes back from GetAppType and later scales the AppldRate value of
            // every sample.
            FMXAppType appType = GetAppType(rateSensor, product, taskType, out rateConversion);
            
            foreach (var sample in dataset.Samples)
            {
				// These columns are filled for every sample. GPS_Status and MaterialID always get
				// the fixed values 0 and -1, and AppType stores the enum's integer value.
				var coverageValues = new Dictionary<string, object>
					{
						{ "DateClosed", sample.CreatedUTC.Date },
						{ "TimeClosed", sample.CreatedUTC.ToFmxFormat() },
						{ "GPS_Status", 0 },
						{ "Material", product?.Name },
						{ "MaterialID", -1 },
						{ "AppType", (int)appType },
				};

				// Each optional column is added only when the sample has a value from a sensor of
				// that type. When it doesn't, the column name is simply not keyed.
				AddValueBySensorType(coverageValues, "Height", sample, SensorType.RawSensor);
				AddValueBySensorType(coverageValues, "NDVI", sample, SensorType.NormalizedDifferenceVegetationIndex);
				AddValueBySensorType(coverageValues, "XTE", sample, SensorType.CrossTrackError);
				AddValueBySensorType(coverageValues, "Population", sample, SensorType.Population);
				AddValueBySensorType(coverageValues, "Singulatn", sample, SensorType.SingulationPercent);
				AddValueBySensorType(coverageValues, "Moisture", sample, SensorType.Moisture);
				AddValueBySensorType(coverageValues, "Speed", sample, SensorType.Speed);
				AddValueBySensorType(coverageValues, "Skips_Perc", sample, SensorType.SkipsPercent);
				AddValueBySensorType(coverageValues, "Mults_Perc", sample, SensorType.MultipliesPercent);

                // Application rate is special
                double? rate = sample.SampleValues.FirstOrDefault(o => o.SensorUseValue.SensorUse == rateSensor)?.SensorUseValue.Value;
                // The rate is matched to the exact SensorUse chosen above, not just by sensor
                // type, and then scaled. For example, a liquid rate of 0.015 times 10000 is
                // written as 150.
                if( rate.HasValue ){
                    coverageValues.Add("AppldRate", rate.Value * rateConversion);
                }

				// The sample's own geometry is written as the polygon shape, together with its
				// attribute values.
				shpBuilder.Write(sample.Geometry, coverageValues);
			}
		}

        /// <summary>
        /// Classifies the dataset in three stages, each used only while the result is still
        /// Unknown: first the rate sensor, then the product type, then the task type flags. It
        /// finally sets the rate scale factor that matches the result.
        /// </summary>
        private FMXAppType GetAppType(SensorUse rateSensor, Product product, TaskType taskType, out double rateConversion)
        {
            FMXAppType appType = FMXAppType.Unknown;

            if (rateSensor != null)
            {
                switch (rateSensor.Sensor.SensorType)
                {
                    case SensorType.Population:
                        appType = FMXAppType.Seed;
                        break;
                    case SensorType.ApplicationRate:
                        // Only the units VolumetricFlowRateHectare, MassFlowRateHectare and
                        // Pounds1000 classify an application rate. Any other unit leaves Unknown
                        // and falls through to the later stages.
                        switch (rateSensor.Sensor.Units)
                        {
                            case Units.VolumetricFlowRateHectare:
                                appType = FMXAppType.Liquid;
                                break;
                            case Units.MassFlowRateHectare:
                                appType = FMXAppType.Granular;

                                // A mass-per-hectare rate starts as Granular. It becomes
                                // GranularSeed for a Seed product, or Anhydrous for a product in
                                // gas form.
                                if (product != null)
                                {
                                    if (product is Seed)
                                    {
                                        appType = FMXAppType.GranularSeed;
                                    }
                                    else if (product.Form == ProductForm.Gas)
                                    {
                                        appType = FMXAppType.Anhydrous;
                                    }
                                }

                                break;
                            case Units.Pounds1000:
                                appType = FMXAppType.Anhydrous;
                                break;
                        }
                        break;
                    case SensorType.MachineLoad:
                        appType = FMXAppType.Harvest;
                        break;
                }
            }

            // The product stage runs only when the sensor stage found nothing. A product that is
            // neither Commodity nor Seed still leaves Unknown.
            if (appType == FMXAppType.Unknown && product != null)
            {
                // We know it's not harvest but this is a harvest product so must be a problem with the application rate
                if (product is Commodity)
                {
                    appType = FMXAppType.Harvest;
                }

                // Looks kind of weird but Catalyst out gas is units of gas and liquid is units of liquid.  FMX doesn't seem to distinguish these so if there is
                // no application rate then we have no idea what it is.  Go with the size of the units to determine it.
                else if (product is Seed)
                {
                    appType = (product.Units == Units.GasCubicFeet) ?
                              FMXAppType.Seed :
                              FMXAppType.GranularSeed;
                }
            }

            // Task flags are tested in the order Harvest, Liquid, Dry, so a type that carries both
            // Harvest and Liquid becomes Harvest.
            if (appType == FMXAppType.Unknown && taskType != TaskType.NotSet)
            {
                if (taskType.HasFlag(TaskType.Harvest))
                {
                    appType = FMXAppType.Harvest;
                }
                else if (taskType.HasFlag(TaskType.Liquid))
                {
                    appType = FMXAppType.Liquid;
                }
                else if (taskType.HasFlag(TaskType.Dry))
                {
                    appType = FMXAppType.Granular;
                }
            }

            // Now determine what the conversion for rate should be based on the coverage type
            switch (appType)
            {
                // Seed scales by 10. Liquid, the granular kinds and Anhydrous scale by 10000.
                // Harvest and Unknown leave the rate unchanged. Every path assigns the out
                // parameter, so callers always get a factor.
                case FMXAppType.Seed:
                    rateConversion = 10;
                    break;

                case FMXAppType.Liquid:
                    rateConversion = 10000;
                    break;

                case FMXAppType.GranularSeed:
                case FMXAppType.Granular:
                case FMXAppType.Anhydrous:
                    rateConversion = 10000;
                    break;

                case FMXAppType.Harvest:
                    rateConversion = 1;
                    break;

                default:
                    rateConversion = 1;
                    break;
            }

            return appType;
        }

        /// <summary>
        /// Takes the value of the first sample value whose sensor has the given type, so later
        /// values of the same type are ignored. Dictionary.Add throws on a duplicate key, so each
        /// column name may be passed only once per dictionary.
        /// </summary>
        private void AddValueBySensorType(IDictionary<string, object> values, string columnName, Sample sample, SensorType attrToFind)
        {
			double? value = sample.SampleValues.FirstOrDefault(o => o.SensorUseValue.SensorUse.Sensor.SensorType == attrToFind)?.SensorUseValue.Value;
			if (value != null)
			{
				values.Add(columnName, value.Value);
			}
		}

        /// <summary>
        /// Takes the first sample value that carries any product, whatever its sensor, and stores
        /// it times 10000. For example, 0.02 becomes 200.
        /// </summary>
        private void AddValueByFirstProduct(IDictionary<string, object> values, string columnName, Sample sample)
        {
            double? value = sample.SampleValues.Where( sampleval => sampleval.Product != null )
                .Select( sampleval => (double?)sampleval.SensorUseValue.Value )
                .FirstOrDefault();
            if( value != null ){
                values.Add(columnName, value.Value * 10000);
            }
        }

        /// <summary>
        /// Position 0, or any negative count, gives Coverage.shp. Position 2 gives Coverage2.shp.
        /// </summary>
        private string GetCoverageFilename(string taskpath, int count)
        {
            if (count <= 0)
            {
                return Path.Combine(taskpath, "Coverage.shp");
            }

            return Path.Combine(taskpath, "Coverage" + count + ".shp");
        }

        /// <summary>
        /// Builds and writes one event history row for a session. When a session has several
        /// operators, products, vehicles or implements, only the first of each is recorded.
        /// </summary>
        private void ExportSessionToEventHistoryFile(Task task, Session session, DBFBuilder dbfbuilder)
        {
            var eventHistoryValues = new Dictionary<string, object>
                {
                    { "CLIENT", task.Field.GetClientName() },
                    { "FARM", task.Field.GetFarmName() },
                    { "FIELD", task.Field.Name },
                    { "EVENT", task.Name }
                };

            // OPERATOR, MATERIAL, VEHICLE and IMPLEMENT are keyed only when the session has at
            // least one such entry.
            if (session.Operators.Any())
            {
                eventHistoryValues.Add("OPERATOR", session.Operators.First().Operator.Name);
            }

            if (session.Products.Any())
            {
                eventHistoryValues.Add("MATERIAL", session.Products.First().Product.Name);
            }

            // Dates and times go into separate columns. The date keeps only the day part, and the
            // time uses the FMX text format.
            eventHistoryValues.Add("DATE_OPEN", session.StartUTC.Date);
            eventHistoryValues.Add("TIME_OPEN", session.StartUTC.ToFmxFormat());
            eventHistoryValues.Add("DATE_CLOSE", session.EndUTC.Date);
            eventHistoryValues.Add("TIME_CLOSE", session.EndUTC.ToFmxFormat());
            eventHistoryValues.Add("DURATION", session.Duration.TotalSeconds);
            // The reported area is preferred, with the estimate used otherwise. Multiplying
            // hectares by 10000 gives square metres, so 2.5 ha becomes 25000.
            eventHistoryValues.Add("COVER_AREA", (session.AreaHectares.Reported ?? session.AreaHectares.Estimated) * 10000);
            eventHistoryValues.Add("COVER_DIST", session.Properties.GetValue<double?>("cover_dist"));
            eventHistoryValues.Add("COVER_TIME", session.Properties.GetValue<double?>("cover_time"));
            eventHistoryValues.Add("ENGAGETIME", session.Properties.GetValue<double?>("engagetime"));

            if (session.Vehicles.Count != 0)
			{
				eventHistoryValues.Add( "VEHICLE", session.Vehicles.First().Vehicle.Name);
			}
			if (session.Implements.Any() )
			{
				eventHistoryValues.Add( "IMPLEMENT", session.Implements.First().Implement.Name);
			}
			// The TaskType value itself goes into the APPMETHOD text column.
			eventHistoryValues.Add( "APPMETHOD", task.Type );
            eventHistoryValues.Add("WINDSPEED", session.Conditions.WindSpeedKPH);
            eventHistoryValues.Add("WGSPEED", session.Conditions.WindGustSpeedKPH);
            // The wind direction in degrees is turned into a text direction by the ToDirection
            // extension before it reaches the text column.
            eventHistoryValues.Add("WDIRECTION", session.Conditions.WindDirectionDEG.ToDirection());
            eventHistoryValues.Add("SKYCOND", Extensions.ToString(session.Conditions.SkyCondition));
            eventHistoryValues.Add("SOILTYPE", Extensions.ToString(session.Conditions.SoilType));
            eventHistoryValues.Add("SOIL", Extensions.ToString(session.Conditions.SoilCondition));
            eventHistoryValues.Add("TEMPER", session.Conditions.Temperature);

			// One Write call adds one row to the field's EventHistory.dbf.
			dbfbuilder.Write(eventHistoryValues);
        }

        /// <summary>
        /// Every field in the summary gets its folder and a .pos or .ok marker, even when it has no
        /// boundary, features or guidance.
        /// </summary>
        private void WriteFields(Summary summary, string datapath)
        {
            foreach (var field in summary.Fields)
            {
				var fieldFolder = CreateFolderStructure(datapath, field);

                ExportBoundary(field, fieldFolder);
                ExportFeatures(field, fieldFolder);
                ExportGuidance(field, fieldFolder);
                ExportPOS(field, fieldFolder);
            }
        }

        /// <summary>
        /// 	Create an empty .pos file that the Ag Client needs to see
        /// </summary>
        private void ExportPOS(Field field, string fieldFolder)
        {
            var origin = field.GetOrCreateOrigin( false );
            if (origin != null)
			{
				// The invariant format gives a period decimal separator whatever the current
				// culture. For example, longitude -97.5 and latitude 41.25 give
				// "-97.50000E41.25000N".
				var filename = String.Format(new NumberFormatInfo(), "{0:F5}E{1:F5}N", origin.Longitude, origin.Latitude);

				if (origin.Altitude.HasValue)
				{
					// Altitude is rounded to a whole number and appended. For example, 350.6 adds
					// "351", giving "-97.50000E41.25000N351.pos".
					filename += String.Format(new NumberFormatInfo(), "{0:F0}", origin.Altitude.Value);
				}
				
				filename += ".pos";

				filename = Path.Combine(fieldFolder, filename);

				// Creating the file and disposing it at once leaves an empty file with its handle
				// closed. An existing file of the same name is truncated.
				File.Create(filename).Dispose();
			}
            else
            {
                // Without an origin, the field gets a NewField.ok marker instead of a
                // coordinate-named .pos file.
                File.Create( Path.Combine( fieldFolder, "NewField.ok" ) ).Dispose();
            }
        }

        private void ExportBoundary(Field field, string path)
        {
            // This is a 12-hour clock with an AM/PM suffix. For example, 14:05:09 is written as
            // "02:05:09PM".
            const string dateTimeFormat = "hh:mm:sstt";

            // A null or empty boundary produces no Boundary.shp at all.
            if (field.Boundary == null || field.Boundary.Count == 0)
            {
                return;
            }

            using (var builder = new ShapeFileBuilder(Path.Combine(path, "Boundary.shp"), CreateBoundaryCols(), ShapeType.Polygon))
            {
                // Ids count up from 1 in the order the boundary's polygons are listed.
                int id = 1;
                foreach (Polygon polygon in field.Boundary)
                {
                    // Date and Time record the moment of export, not when the boundary was made.
                    // Building a DateTime from the time-of-day ticks lets the format string print
                    // just the clock time.
                    var values = new Dictionary<string, object>
						{
							{"Date", DateTime.UtcNow.Date},
							{"Time", new DateTime(DateTime.UtcNow.TimeOfDay.Ticks).ToString(dateTimeFormat, CultureInfo.InvariantCulture)},
							{"Id", id++},
							{"Name", field.Name},
							{"Area", polygon.GetArea()},
							{"Perimeter", polygon.GetPerimeter()},
							{"SwathsIn", 0},
							{"Dist1", 0.0},
							{"Dist2", 0.0},
							{"PrefWeight", 0.0}
						};

                    // Area and Perimeter were already measured on the full polygon. A polygon with
                    // more than one element is then written as a new Polygon holding only its
                    // first element, while a single-element polygon is written as is.
                    if (polygon.Count > 1)
                    {
						Polygon polygon2 = new Polygon();
						// for some reason FieldBuilder sometimes makes extra boundaries
                        polygon2.Add(polygon[0]);
                        builder.Write(polygon2, values);
                    }
                    else
                    {
                        builder.Write(polygon, values);
                    }

                }
            }
        }

        private void ExportGuidance(Field field, string path)
        {
			// Swaths.shp is created only when the field has at least one guidance group.
			if (field.GuidanceGroups.Any())
            {
                using (var builder = new ShapeFileBuilder(Path.Combine(path, "Swaths.shp"), CreateSwathCols(), ShapeType.PolyLine))
                {
                    foreach (var guidanceGroup in field.GuidanceGroups)
                    {
                        // A group of exactly two patterns, one ABLine and one Headland, is written
                        // with the AB line first and the headland second, whatever their stored
                        // order. Any other group is written in its stored order.
                        if (IsHeadlandGroup(guidanceGroup, out var infillAB, out var headland))
                        {
                            WritePattern(infillAB, builder);
                            WritePattern(headland, builder);
                            continue;
                        }

                        foreach (var pattern in guidanceGroup.Patterns)
                        {
                            WritePattern(pattern, builder);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Both out values are set even when the method returns false. A group of three patterns
        /// that contains both kinds is not treated as a headland group.
        /// </summary>
        private bool IsHeadlandGroup(PatternGroup patternGroup, out Pattern infillAB, out Pattern headland)
        {
            infillAB = patternGroup.Patterns.FirstOrDefault( o => o is ABLine );
            headland = patternGroup.Patterns.FirstOrDefault( o => o is Headland );

            return patternGroup.Patterns.Count == 2 && infillAB != null && headland != null;
        }

        private void WritePattern(Pattern pattern, ShapeFileBuilder shpBuilder)
        {
            // Keys are matched without regard to case, so "Name" and "NAME" would count as the
            // same entry.
            var guidanceValues = new Dictionary<string, object>(StringComparer.InvariantCultureIgnoreCase);

            // Without UpdatedUTC, the local current time is used rather than UTC.
            DateTime date = pattern.UpdatedUTC ?? DateTime.Now;
            guidanceValues[ "NAME" ] = pattern.Name;
            guidanceValues[ "DATE" ] = date.Date;
            guidanceValues[ "TIME" ] = date.TimeOfDay;
            // Version, Length and Dist2 come from stored properties, with an empty string or 0.0
            // when a property is missing.
            guidanceValues[ "VERSION" ] = pattern.Properties.GetValue( "FmxVersion", "" );
            guidanceValues[ "LENGTH" ] = pattern.Properties.GetValue( "FmxLength", 0.0          );
            guidanceValues[ "DIST2" ]  = pattern.Properties.GetValue( "FmxDist2" , 0.0          );
            // XREF takes priority over the stored FmxUniqueId property.
            guidanceValues[ "UNIQUEID" ] = pattern.XREF ?? pattern.Properties.GetValue( "FmxUniqueId", "" );

            var headingId = FMXGuidanceType.UNKNOWN;
            
			// Dist1 defaults to the stored property. A pivot replaces it with its radius.
			var dist1 = pattern.Properties.GetValue("FmxDist1", 0.0);
            Line line = null;
			// The line and the guidance type ID are chosen by the pattern's runtime type. Any
			// other pattern type leaves the line null and the ID UNKNOWN.
			if( pattern is ABLine ){
				ABLine abLine = (ABLine)pattern;
                line = abLine.ToLine();
                headingId = FMXGuidanceType.AB;
            }
			else if( pattern is Headland ){
				Headland headLand = (Headland)pattern;
                line = headLand.ToLine();
                headingId = FMXGuidanceType.HEADLAND;
            }
			else if( pattern is Curve ){
				Curve curve = (Curve)pattern;
                line = curve.ToLine();
                headingId = FMXGuidanceType.AB_CURVE;
            }
			else if( pattern is Pivot ){
				Pivot pivot = (Pivot)pattern;
                line = pivot.ToLine("Brimeto_OriginalPoints");
                headingId = FMXGuidanceType.PIVOT;
                dist1 = pivot.Radius;
            }

            guidanceValues.Add("ID", (int)headingId);
            guidanceValues.Add("DIST1", dist1);

			// Each swath column is added only when its property exists as a double. Otherwise the
			// column gets no value.
			if (pattern.Properties.TryGetValue("FmxSwathOperation", out double swathOperation))
			{
				guidanceValues.Add("OPERATION", swathOperation);
			}
			if (pattern.Properties.TryGetValue("FmxSwathWidth", out double swathWidth))
			{
				guidanceValues.Add("SWATHWIDTH", swathWidth);
			}
			if (pattern.Properties.TryGetValue("FmxSwathNumRows", out double numRows))
			{
				guidanceValues.Add("NUMROWS", numRows);
			}
			// Patterns that produced no line are skipped silently, so they add no record to
			// Swaths.shp.
			if (line != null) shpBuilder.Write(line, guidanceValues);
        }

        private void ExportFeatures(Field field, string path)
        {
			var landmarks = field.GetLandmarks( false, false );
            // With no landmarks, none of the three feature shapefiles is created. With at least
            // one landmark, all three are opened and may end up with no records.
            if (!landmarks.Any())
            {
                return;
            }

			using (var builder = new ShapeFileBuilder(Path.Combine(path, "AreaFeature.shp"), CreateAfeatureCols(), ShapeType.Polygon))
			{
				// Multi-polygons pass this filter; ExportAreaFeature writes 0 area and perimeter
				// for them.
				foreach (var areaFeature in landmarks.Where( landmark => landmark.Geometry is Polygon || landmark.Geometry is MultiPolygon ) )
                {
					ExportAreaFeature( areaFeature, builder );
				}
            }

			using (var builder = new ShapeFileBuilder(Path.Combine(path, "LineFeature.shp"), CreateLfeatureCols(), ShapeType.PolyLine))
			{
				// Multi-lines pass this filter; ExportLineFeature writes 0 length for them.
				foreach (var lineFeature in landmarks.Where( landmark => landmark.Geometry is Line || landmark.Geometry is MultiLine ) )
                {
					ExportLineFeature( lineFeature, builder );
				}
            }

			using (var builder = new ShapeFileBuilder(Path.Combine(path, "PointFeature.shp"), CreatePfeatureCols(), ShapeType.Point))
			{
				// Only single Point geometries are written to the point file.
				foreach (var pointFeature in landmarks.Where( landmark => landmark.Geometry is Point ) )
                {
					ExportPointFeature( pointFeature, builder );
				}
            }
        }

		private void ExportLineFeature(Landmark lineFeature, ShapeFileBuilder shpbuilder)
		{
			// The cast gives null for a MultiLine, which leaves the length at 0. The original
			// geometry is still written unchanged.
			var geometry = lineFeature.Geometry as Line;
			
			var firstpoint = geometry?.FirstOrDefault();
			var lastpoint = geometry?.LastOrDefault();
			// Length is the straight distance between the first and last points, not the sum along
			// the line; an empty line or a multi-line keeps 0.
			double distanceInMeters = 0;
			if (firstpoint != null && lastpoint != null)
			{
				distanceInMeters = geometry.First().GetDistance(geometry.Last());
			}
			
			// Date and Time fall back to the current UTC moment when the landmark has no
			// UpdatedUTC.
			var fields = new Dictionary<string, object>
				{
					{ "Date", (lineFeature.UpdatedUTC ?? DateTime.UtcNow).Date },
					{ "Time", (lineFeature.UpdatedUTC ?? DateTime.UtcNow).TimeOfDay },
					{ "Name", lineFeature.Name },
					{ "Id", GetLineFeatureId(lineFeature.Type) },
					{ "Length", distanceInMeters },
					{ "Dist1", 0.0 },
					{ "Dist2", 0.0 }
				};

			shpbuilder.Write(lineFeature.Geometry, fields);
        }

        /// <summary>
        /// Maps a landmark type to the fixed line-feature code. Types not listed get 1517. The same
        /// type can map to a different code in the area and point tables, for example Lane gets
        /// 1509 here and 2506 as an area.
        /// </summary>
        private int GetLineFeatureId(LandmarkType landmarkType)
        {
            switch (landmarkType)
            {
                case LandmarkType.Water: 
                    return 1000;
                case LandmarkType.WaterWay: 
                    return 1001;
                case LandmarkType.Stream: 
                    return 1002;
                case LandmarkType.FenceLine: 
                    return 1503;
                case LandmarkType.Fence: 
                    return 1504;
                case LandmarkType.HighTensionPowerLine :
                    return 1505;
                case LandmarkType.RailRoad: 
                    return 1506;
                case LandmarkType.Wire: 
                    return 1507;
                case LandmarkType.Road: 
                    return 1508;
                case LandmarkType.Lane: 
                    return 1509;
                case LandmarkType.Dike: 
                    return 1510;
                case LandmarkType.WaterDistribution: 
                    return 1511;
                case LandmarkType.Canal: 
                    return 1512;
                case LandmarkType.WaterDrainage: 
                    return 1513;
                case LandmarkType.TiledDrain: 
                    return 1514;
                case LandmarkType.OpenDrain: 
                    return 1515;
                case LandmarkType.Ditch: 
                    return 1516;
                default: 
                    return 1517; // Other
            }
        }

		private void ExportAreaFeature(Landmark areaFeature, ShapeFileBuilder shpbuilder)
		{
			// Area and Perimeter are measured only for a single Polygon. SwathsIn, Dist1 and Dist2
			// are always zero.
			var fields = new Dictionary<string, object>
				{
					{ "Date", (areaFeature.UpdatedUTC ?? DateTime.UtcNow).Date },
					{ "Time", (areaFeature.UpdatedUTC ?? DateTime.UtcNow).TimeOfDay },
					{ "Name", areaFeature.Name },
					{ "Id", GetAreaFeatureId(areaFeature.Type) },
					{ "Area", (areaFeature.Geometry as Polygon)?.GetArea() ?? 0.0 },
					{ "Perimeter", (areaFeature.Geometry as Polygon)?.GetPerimeter() ?? 0.0 },
					{ "SwathsIn", 0 },
					{ "Dist1", 0.0 },
					{ "Dist2", 0.0 }
				};

			shpbuilder.Write(areaFeature.Geometry, fields);
        }

        /// <summary>
        /// Maps a landmark type to the fixed area-feature code. Types not listed get 2000.
        /// </summary>
        private int GetAreaFeatureId(LandmarkType landmarkType)
        {
            switch (landmarkType)
            {
                case LandmarkType.Pond: 
                    return 2501;
                case LandmarkType.WideSpot: 
                    return 2502;
                case LandmarkType.Lake: 
                    return 2503;
                case LandmarkType.Building: 
                    return 2504;
                case LandmarkType.LowArea: 
                    return 2505;
                case LandmarkType.Lane: 
                    return 2506;
                case LandmarkType.Bog: 
                    return 2507;
                case LandmarkType.RailRoad: 
                    return 2508;
                case LandmarkType.Grass: 
                    return 2509;
                case LandmarkType.Excavation: 
                    return 2510;
                case LandmarkType.Yard: 
                    return 2511;
                case LandmarkType.Barn: 
                    return 2512;
                case LandmarkType.HouseNonPgf: 
                    return 2513;
                default: 
                    return 2000; // Other
            }
        }

		private void ExportPointFeature(Landmark pointFeature, ShapeFileBuilder shpbuilder)
		{
			// Height, the two radius columns and Visible always get fixed values, and only the
			// date, name and code vary per landmark.
			var fields = new Dictionary<string, object>
			{
				{ "Date", (pointFeature.UpdatedUTC ?? DateTime.UtcNow).Date },
				{ "Time", (pointFeature.UpdatedUTC ?? DateTime.UtcNow).TimeOfDay },
				{ "Name", pointFeature.Name },
				{ "Id", GetPointFeatureId(pointFeature.Type) },
				{ "Height", 0.0 },
				{ "AlarmRad", 0.0 },
				{ "WarningRad", 0.0 },
				{ "Visible", 1 }
			};

			shpbuilder.Write(pointFeature.Geometry, fields);
        }

        /// <summary>
        /// Maps a landmark type to the fixed point-feature code. Types not listed get 3514.
        /// </summary>
        private object GetPointFeatureId(LandmarkType landmarkType)
        {
            switch (landmarkType)
            {
                case LandmarkType.WideSpot: 
                    return 3000;
                case LandmarkType.Bog: 
                    return 3001;
                case LandmarkType.RailRoad: 
                    return 3502;
                case LandmarkType.Building:
                    return 3503;
                case LandmarkType.Road: 
                    return 3504;
                case LandmarkType.Bridge: 
                    return 3505;
                case LandmarkType.Calf: 
                    return 3506;
                case LandmarkType.Cattle: 
                    return 3507;
                case LandmarkType.Chure: 
                    return 3508;
                case LandmarkType.Corral: 
                    return 3509;
                case LandmarkType.Cow: 
                    return 3510;
                case LandmarkType.Culvert: 
                    return 3511;
                case LandmarkType.Dog: 
                    return 3512;
                case LandmarkType.Electrical: 
                    return 3513;
                default: 
                    return 3514;
            }
        }

        // Create file system folder structure
        private string CreateAgGPSFolder(string folder)
        {
            // The AgGPS folder is created inside the caller's folder and returned for the other
            // writers to use.
            var agGPSFolder = Path.Combine( folder, "AgGPS" );
            if (!Directory.Exists(agGPSFolder))
            {
                Directory.CreateDirectory(agGPSFolder);
            }

            return agGPSFolder;
        }

        private string CreateDataFolder(string agGPSpath)
        {
            var dataFolder = Path.Combine( agGPSpath, "Data" );
            if( !Directory.Exists( dataFolder ) ){
                Directory.CreateDirectory( dataFolder );
            }
            return dataFolder;
        }

        /// <summary>
        /// Builds or reuses Data/client/farm/field for a field and returns the field path. Fields
        /// whose sanitized client, farm and field names match share one folder, and their files in
        /// it overwrite each other.
        /// </summary>
        private string CreateFolderStructure(string dataFolderPath, Field field)
        {
            // Create client folder
            var clientName = RemoveIllegalCharacters(field.GetClientName());
            var clientPath = Path.Combine(dataFolderPath, clientName);
            if (!Directory.Exists( clientPath ) )
            {
                Directory.CreateDirectory( clientPath );
            }
            
            // Create farm folder
            var farmName = RemoveIllegalCharacters(field.GetFarmName());
            var farmPath = Path.Combine(clientPath, farmName);
            if (!Directory.Exists( farmPath ) )
            {
                Directory.CreateDirectory( farmPath );
            }
            
            // Create field folder
            var fieldName = RemoveIllegalCharacters( field.Name );
            var fieldPath = Path.Combine( farmPath, fieldName );
            if( !Directory.Exists( fieldPath ) ){
                Directory.CreateDirectory( fieldPath );
            }
            
            return fieldPath;
        }

        /// <summary>
        /// Remove illegal file system characters from file name
        /// </summary>
        /// <param name="fileName">file name to evaulate</param>
        /// <returns>legal file name</returns>
        private string RemoveIllegalCharacters(string fileName)
        {
            // Each invalid file name character is replaced by an underscore, one at a time, so
            // "North/South" becomes "North_South". A null name throws, because Replace is then
            // called on null.
            var ret = Path.GetInvalidFileNameChars().Aggregate(fileName, (current, c) => current.Replace(c.ToString(), "_"));
            return ret;
        }

        private static string CreateRxFolder( string path )
        {
            // Prescriptions is created under whatever path the caller passes. WriteFiles passes
            // the AgGPS folder.
            var rxFolder = Path.Combine(path, "Prescriptions");
            if( !Directory.Exists( rxFolder ) ){
                Directory.CreateDirectory( rxFolder );
            }
            return rxFolder;
        }

        // All fmx columns and types are here.  If they ever change then the data needs to be updated too.
		#region Columns
		private List<DBaseColumn> CreateBoundaryCols()
		{
			// Column layout for Boundary.shp, matching the keys that ExportBoundary fills.
			var cols = new List<DBaseColumn>();

			cols.AddDate("Date");  // Date
			// AddText returns the list it was called on, which allows the Time and Version columns
			// to be added in one chained statement.
			cols.AddText("Time", 10).AddText("Version", 8);
			cols.AddNumber("Id", 0, 15);
			cols.AddText("Name", 32);
			cols.AddNumber("Area", 4, 15);
			cols.AddNumber("Perimeter", 3, 15);
			cols.AddNumber("SwathsIn", 0, 15);
			cols.AddNumber("Dist1", 3, 15);
			cols.AddNumber("Dist2", 3, 15);
			cols.AddNumber("PrefWeight", 3, 15);

			return cols;
		}

        private List<DBaseColumn> CreateSwathCols()
		{
			// Column layout for Swaths.shp. The last three columns receive values only when
			// WritePattern finds the matching stored properties.
			var cols = new List<DBaseColumn>();

			cols.AddDate("Date");  // Date
			cols.AddText("Time", 10).AddText("Version", 8);
			cols.AddNumber("Id", 0, 15);
			cols.AddText("Name", 32);
			cols.AddNumber("Length", 3, 15);  // length of center line
			cols.AddNumber("Dist1", 3, 15);
			cols.AddNumber("Dist2", 3, 15);
			cols.AddText("UniqueID", 16);

			cols.AddNumber("Operation", 2, 15);
			cols.AddNumber("SwathWidth", 6, 15);
			cols.AddNumber("NumRows", 3, 15);

			return cols;
        }

        private List<DBaseColumn> CreateLfeatureCols()
		{
			// Column layout for LineFeature.shp, filled by ExportLineFeature.
			var cols = new List<DBaseColumn>();

			cols.AddDate("Date");  // Date
			cols.AddText("Time", 10).AddText("Version", 8);
			cols.AddNumber("Id", 0, 15);
			cols.AddText("Name", 32);
			cols.AddNumber("Length", 3, 15);
			cols.AddNumber("Dist1", 3, 15);
			cols.AddNumber("Dist2", 3, 15);
			cols.AddText("UniqueID", 16);

			return cols;
        }

		private List<DBaseColumn> CreateAfeatureCols()
		{
			// Column layout for AreaFeature.shp. SwathsIn is declared here as text, although
			// ExportAreaFeature passes the integer 0.
			var cols = new List<DBaseColumn>();

			cols.AddDate("Date");  // Date
			cols.AddText("Time", 10).AddText("Version", 8);
			cols.AddNumber("Id", 0, 15);
			cols.AddText("Name", 32);
			cols.AddNumber("Area", 3, 15);
			cols.AddNumber("Perimeter", 3, 15);
			cols.AddText("SwathsIn", 8);
			cols.AddNumber("Dist1", 3, 15);
			cols.AddNumber("Dist2", 3, 15);
			cols.AddText("UniqueID", 16);

			return cols;
        }

		private List<DBaseColumn> CreatePfeatureCols()
		{
			// Column layout for PointFeature.shp. ExportPointFeature keys no Latitude, Longitude,
			// Status_Txt or UniqueID values.
			var cols = new List<DBaseColumn>();

			cols.AddDate("Date");  // Date
			cols.AddText("Time", 10).AddText("Version", 8);
			cols.AddNumber("Id", 0, 15);
			cols.AddText("Name", 32);
			cols.AddNumber("Latitude", 8, 15);
			cols.AddNumber("Longitude", 8, 15);
			cols.AddNumber("Height", 3, 15);
			cols.AddNumber("AlarmRad", 4, 15);
			cols.AddNumber("WarningRad", 4, 15);
			cols.AddText("Status_Txt", 8);
			cols.AddNumber("Visible", 0, 15);
			cols.AddText("UniqueID", 16);

			return cols;
        }

        private List<DBaseColumn> CreateEventHistoryCol()
		{
			// Column layout for every field's EventHistory.dbf. Columns the session exporter
			// doesn't key, such as HUMIDITY, CROP or SEEDWEIGHT, get no value from this class.
			var cols = new List<DBaseColumn>();

			cols.AddText("VERSION", 8);
			cols.AddText("CLIENT", 32);
			cols.AddText("FARM", 32);
			cols.AddText("FIELD", 32);
			cols.AddText("EVENT", 32);
			cols.AddText("OPERATOR", 32);
			cols.AddText("MATERIAL", 32);
			cols.AddDate("DATE_OPEN");
			cols.AddText("TIME_OPEN", 10);
			cols.AddDate("DATE_CLOSE");
			cols.AddText("TIME_CLOSE", 10);
			cols.AddNumber("DURATION", 3, 15);
			cols.AddText("PRIMARYAB", 32);
			cols.AddText("ABLINE", 32);
			cols.AddNumber("COVER_AREA", 3, 15);
			cols.AddNumber("COVER_DIST", 3, 15);
			cols.AddNumber("COVER_TIME", 3, 15);
			cols.AddNumber("COVER_VOL", 3, 15);
			cols.AddNumber("ENGAGETIME", 3, 15);
			cols.AddText("OPEPA", 10);
			cols.AddNumber("HARVESTYR", 0, 15);
			cols.AddText("FARMLOC", 32);
			cols.AddText("VEHICLE", 32);
			cols.AddText("IMPLEMENT", 32);
			cols.AddText("APPMETHOD", 32);
			cols.AddNumber("WINDSPEED", 0, 15);
			cols.AddNumber("WGSPEED", 0, 15);
			cols.AddText("WDIRECTION", 15);
			cols.AddText("SKYCOND", 15);
			cols.AddText("SOILTYPE", 15);
			cols.AddText("SOIL", 3);
			cols.AddNumber("TEMPER", 3, 15);
			cols.AddNumber("HUMIDITY", 3, 15);
			cols.AddText("CROP", 32);
			cols.AddText("PEST", 32);
			cols.AddText("CUSTOM1", 32);
			cols.AddText("CUSTOM2", 32);
			cols.AddText("CUSTOM3", 32);
			cols.AddText("CUSTOM4", 32);
			cols.AddNumber("MANURERATE", 3, 15);
			cols.AddText("MANRUNITS", 32);
			cols.AddNumber("POPULATION", 3, 15);
			cols.AddNumber("SEEDSPACING", 3, 15);

			cols.AddNumber("SINGULATN", 3, 15);
			cols.AddNumber("SKIPSPERC", 3, 15);
			cols.AddNumber("MULTISPERC", 3, 15);
			cols.AddNumber("SEEDWEIGHT", 3, 15);
			cols.AddNumber("PLACEDPERC", 3, 15);

			return cols;
		}
		
		private List<DBaseColumn> CreateCoverageCols()
		{
			// Column layout for each task's coverage files. Version, Status_Txt, Swath, Volume,
			// Grain_Flow, Raw_moist and Tmpr are never keyed by ExportToCoverageFile.
			var cols = new List<DBaseColumn>();
			cols.AddText("Version", 8);
			cols.AddNumber("GPS_Status", 0, 15);
			cols.AddText("Status_Txt", 8);
			cols.AddNumber("Swath", 0, 15);
			cols.AddNumber("Height", 3, 15);
			cols.AddDate("DateClosed");  // Date
			cols.AddText("TimeClosed", 10);
			cols.AddNumber("AppldRate", 3, 15);
			cols.AddNumber("Moisture", 3, 15);
			cols.AddText("Material", 32);
			cols.AddNumber("MaterialID",0, 15);
			cols.AddNumber("Speed", 3, 15);
			cols.AddNumber("XTE", 3, 15);
			cols.AddNumber("AppType", 0, 15);
			cols.AddNumber("NDVI", 3, 15);
			cols.AddNumber("Population", 3, 15);
			cols.AddNumber("Singulatn", 3, 15);
			cols.AddNumber("Skips_Perc", 3, 15);
			cols.AddNumber("Mults_Perc", 3, 15);
			cols.AddNumber("Volume", 3, 15);
			cols.AddNumber("Grain_Flow", 3, 15);
			cols.AddNumber("Raw_moist", 3, 15);
			cols.AddNumber("Tmpr", 3, 15);

			return cols;
        }
		#endregion Columns
	}
}

/*
 * Collapses the wrapper's per-force flow response into a short list of linear bins. buildTable
 * loads the request's bytes into a new wrapper, copies the request fields, and by mode calls the
 * matching extract method once or twice. Each extract method scans every force and opens a bin
 * wherever the slope changes. The self-test methods repeat this on files from disk and measure how
 * far CalibrationShim, reading the table, strays from a freshly prepared wrapper.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;
using System.Runtime.Serialization.Json;
using AgLeaderCalibration;

namespace HarvestCalibration
{
    // Reads a JSON request from standard input, runs AgLeaderCalibration.dll to build an
    // optimization table, writes the table as JSON to standard output, then exits.
    class Program
    {
        // Used to test for the granularity of data files.
        private const double TOLERANCE = 1.4e-12;

        /// <summary>
        /// Each step feeds the next, and output is written only after the whole table is built, so
        /// an exception in any step ends the process with nothing printed.
        /// </summary>
        static void Main(string[] args)
        {
            // Print output to console.
            Console.WriteLine(serialize(buildTable(readInput())));
        }

        // Deserializing json into proposed dataContract.
        private static CalibrationInput readInput()
        {
            var input = new CalibrationInput();
            var ser = new DataContractJsonSerializer(typeof(CalibrationInput));
            // The whole request must be on one line; if input is empty, ReadLine returns null and
            // GetBytes throws.
            var input_line = Console.ReadLine();

            using (var stream = new MemoryStream(Encoding.ASCII.GetBytes(input_line)))
            {
                // Because the classes are [Serializable], the serializer matches JSON member names
                // to the field names, such as mode, is_cnh and byte_buffer.
                input = (CalibrationInput)ser.ReadObject(stream);
            }

            return input;
        }

        private static string serialize(object result)
        {
            // Serialize Json and return it as a string
            var ser = new DataContractJsonSerializer(result.GetType());

            using (var stream = new MemoryStream())
            {
                ser.WriteObject(stream, result);

                // ToArray copies the stream's whole contents regardless of its position, so no
                // seek is needed here, unlike in debugDump.
                return Encoding.ASCII.GetString(stream.ToArray());
            }
        }


        /// <summary>
        /// Copies mode, crop_id and moisture_percent through unchanged, takes crop_weight from the
        /// wrapper, and fills the flow lists from the extract method that matches the mode.
        /// </summary>
        private static CalibrationData buildTable(CalibrationInput config)
        {
            CalibrationData result = new CalibrationData();
            AgLeaderCalibrationWrapper m_AgLCalibrationWrapper;
            m_AgLCalibrationWrapper = new AgLeaderCalibrationWrapper();
            // The buffer is loaded before Initialize runs with the is_cnh flag; the self-tests
            // prepare their comparison wrappers in the same order.
            m_AgLCalibrationWrapper.Read(config.byte_buffer);
            m_AgLCalibrationWrapper.Initialize(config.is_cnh);

            result.mode = config.mode;
            result.crop_id = config.crop_id;
            result.moisture_percent = config.moisture_percent;

            switch (config.mode)
            {
                case "Grain":
                    result.crop_weight = m_AgLCalibrationWrapper.CropWeight(config.moisture_percent);
                    // Grain stores two curves, at 0 and 100 percent moisture;
                    // CalibrationShim.CalculateSampleFlow blends them linearly for any moisture in
                    // between.
                    result.sample_flow_0 = extractGrainCurves(m_AgLCalibrationWrapper, 0.0);
                    result.sample_flow_100 = extractGrainCurves(m_AgLCalibrationWrapper, 100.0);
                    break;
                case "Cane":
                    // Cane has one curve, so sample_flow_100 stays the empty list that
                    // CalibrationData starts with.
                    result.crop_weight = m_AgLCalibrationWrapper.CropWeightCane();
                    result.sample_flow_0 = extractCaneCurves(m_AgLCalibrationWrapper);
                    break;
                case "Forage":
                    result.crop_weight = m_AgLCalibrationWrapper.CropWeightForage(config.moisture_percent, config.crop_id);
                    // Forage curves are built for this request's crop_id only, so the table
                    // answers for that crop alone.
                    result.sample_flow_0 = extractForageCurves(m_AgLCalibrationWrapper, 0.0, config.crop_id);
                    result.sample_flow_100 = extractForageCurves(m_AgLCalibrationWrapper, 100.0, config.crop_id);
                    break;
                default:
                    // Mode matching is exact and case-sensitive; any other string, or a null mode,
                    // ends here.
                    throw new Exception("Invalid mode: " + config.mode);
            }

            return result;
        }

        /// <summary>
        /// Walks the forces upward, comparing each step's change in flow with the open bin's
        /// flow_increment. When the change differs by more than TOLERANCE, a new bin starts at that
        /// force, and its slope is taken from the next force. Example: flows 0,0,0,2,4,6 at forces
        /// 0..5 give the bins {0, 0, 0} and {3, 2, 2}, as {min_force, min_flow, flow_increment},
        /// and CalibrationShim then returns 2 + (5-3)*2 = 6 at force 5.
        /// </summary>
        private static List<SampleFlowIndex> extractForageCurves(AgLeaderCalibrationWrapper m_AgLCalibrationWrapper, double moisture, Int32 crop_id)
        {
            // This is an optimization. Instead of returning a value for every possible value
            // of sensor_force (ranging from 0..65534) we look for regions over which the
            // response curve is uniform and only store these regions in the database.
            List<SampleFlowIndex> result = new List<SampleFlowIndex>();
            // The open bin; it is null only before the first force, which makes force 0 always
            // open a bin.
            SampleFlowIndex p = null;

            double previous_sample_flow = 0.0;
            for (UInt16 sensor_force = 0; sensor_force < 65534; sensor_force++)
            {
                double sample_value = m_AgLCalibrationWrapper.CalculateSampleForage(sensor_force, moisture, crop_id);
                double increment = sample_value - previous_sample_flow;
                
                // A step joins the open bin only if its change is within TOLERANCE of that bin's
                // slope; the slope is set once when the bin opens and is not updated afterwards.
                if ((p == null) || (Math.Abs(increment - p.flow_increment) > TOLERANCE))
                {
                    p = new SampleFlowIndex();

                    p.min_force = sensor_force;
                    p.min_flow = sample_value;
                        
                    previous_sample_flow = sample_value;
                    // This extra step uses the next force to measure the new bin's slope, so every
                    // bin spans at least two forces. At 65533 the force reaches 65534, and the
                    // loop then ends.
                    sensor_force++;
                    sample_value = m_AgLCalibrationWrapper.CalculateSampleForage(sensor_force, moisture, crop_id);
                        
                    p.flow_increment = sample_value - previous_sample_flow;
                    result.Add(p);
                }
                // This now holds the value at the last force visited, including the extra force
                // taken for a new bin.
                previous_sample_flow = sample_value;
            }
            return result;
        }

        // Grain - doesn't take a crop_id argument
        private static List<SampleFlowIndex> extractGrainCurves(AgLeaderCalibrationWrapper m_AgLCalibrationWrapper, double moisture)
        {
            // This is an optimization. Instead of returning a value for every possible value
            // of sensor_force (ranging from 0..65534) we look for regions over which the
            // response curve is uniform and only store these regions in the database.
            List<SampleFlowIndex> result = new List<SampleFlowIndex>();
            SampleFlowIndex p = null;

            double previous_sample_flow = 0.0;
            for (UInt16 sensor_force = 0; sensor_force < 65534; sensor_force++)
            {
                // Same scan as extractForageCurves, but the wrapper's CalculateSampleFlow is
                // sampled at a fixed moisture of 0 or 100.
                double sample_value = m_AgLCalibrationWrapper.CalculateSampleFlow(sensor_force, moisture);
                double increment = sample_value - previous_sample_flow;

                if ((p == null) || (Math.Abs(increment - p.flow_increment) > TOLERANCE))
                {
                    p = new SampleFlowIndex();

                    p.min_force = sensor_force;
                    p.min_flow = sample_value;

                    previous_sample_flow = sample_value;
                    sensor_force++;
                    sample_value = m_AgLCalibrationWrapper.CalculateSampleFlow(sensor_force, moisture);

                    p.flow_increment = sample_value - previous_sample_flow;
                    result.Add(p);
                }
                previous_sample_flow = sample_value;
            }
            return result;
        }


        /// <summary>
        /// Same scan again with CalculateSampleCane, which takes no moisture, giving the single
        /// curve that Cane uses.
        /// </summary>
        private static List<SampleFlowIndex> extractCaneCurves(AgLeaderCalibrationWrapper m_AgLCalibrationWrapper)
        {
            // This is an optimization. Instead of returning a value for every possible value
            // of sensor_force (ranging from 0..65534) we look for regions over which the
            // response curve is uniform and only store these regions in the database.
            List<SampleFlowIndex> result = new List<SampleFlowIndex>();
            SampleFlowIndex p = null;

            double previous_sample_flow = 0.0;
            for (UInt16 sensor_force = 0; sensor_force < 65534; sensor_force++)
            {
                double sample_value = m_AgLCalibrationWrapper.CalculateSampleCane(sensor_force);
                double increment = sample_value - previous_sample_flow;
                
                if ((p == null) || (Math.Abs(increment - p.flow_increment) > TOLERANCE))
                {
                    p = new SampleFlowIndex();

                    p.min_force = sensor_force;
                    p.min_flow = sample_value;
                        
                    previous_sample_flow = sample_value;
                    sensor_force++;
                    sample_value = m_AgLCalibrationWrapper.CalculateSampleCane(sensor_force);
                        
                    p.flow_increment = sample_value - previous_sample_flow;
                    result.Add(p);
                }
                previous_sample_flow = sample_value;

            }
            return result;
        }

        /// <summary>
        /// Rebuilds a Cane table for every .tss file in a fixed folder and throws on the first file
        /// whose table differs from the wrapper by an RMS error above 1.0.
        /// </summary>
        private static void selfTestCane()
        {
            DirectoryInfo dir = new DirectoryInfo("C:\\Projects\\CNHVoyager2\\AllTSS");

            foreach (FileInfo currentFile in dir.GetFiles("*.tss"))
            {
                CalibrationInput config = new CalibrationInput();
                config.mode = "Cane";
                
                using (var reader = currentFile.OpenRead())
                {
                    // Reads one byte at offset 37 to set is_cnh: with bit 0x01 set it is false,
                    // otherwise it follows bit 0x80, so 0x81 gives false and 0x80 gives true. The
                    // read leaves the stream at offset 38, where the 84-byte buffer begins.
                    reader.Seek(37, SeekOrigin.Begin);
                    byte moduleConfig = (byte)reader.ReadByte();
                    if ((moduleConfig & 0x01) > 0)
                        config.is_cnh = false;
                    else
                        config.is_cnh = ((moduleConfig & 0x80) > 0);

                    config.byte_buffer = new byte[84];
                    reader.Read(config.byte_buffer, 0, 84);
                    reader.Close();
                }

                var result = buildTable(config);
                Console.WriteLine("Bins: " + result.sample_flow_0.Count);

                // A fresh wrapper, prepared like the one in buildTable, supplies the reference
                // values the table is checked against.
                AgLeaderCalibrationWrapper m_AgLCalibrationWrapper = new AgLeaderCalibrationWrapper();
                m_AgLCalibrationWrapper.Read(config.byte_buffer);
                m_AgLCalibrationWrapper.Initialize(config.is_cnh);

                
                if (calculateDeviationCane(m_AgLCalibrationWrapper, result) > 1.0)
                    throw new Exception("Major deviation found in file: " + currentFile.Name);
                // The JSON string is not kept; the call only runs serialization on the table.
                serialize(result);
            }
        }


        /// <summary>
        /// Same check for Grain over .tsh files. The 15.5 percent moisture affects only
        /// crop_weight; the flow curves are built at 0 and 100 regardless.
        /// </summary>
        private static void selfTestGrain()
        {
            DirectoryInfo dir = new DirectoryInfo("C:\\Projects\\CNHVoyager2\\AllTLH");

            foreach (FileInfo currentFile in dir.GetFiles("*.tsh"))
            {
                CalibrationInput config = new CalibrationInput();
                config.mode = "Grain";
                config.moisture_percent = 15.5;

                using (var reader = currentFile.OpenRead())
                {
                    reader.Seek(37, SeekOrigin.Begin);
                    byte moduleConfig = (byte)reader.ReadByte();
                    if ((moduleConfig & 0x01) > 0)
                        config.is_cnh = false;
                    else
                        config.is_cnh = ((moduleConfig & 0x80) > 0);

                    config.byte_buffer = new byte[84];
                    reader.Read(config.byte_buffer, 0, 84);
                    reader.Close();
                }

                var result = buildTable(config);
                debugDump(result);
                Console.WriteLine("Bins: " + result.sample_flow_0.Count);

                AgLeaderCalibrationWrapper m_AgLCalibrationWrapper = new AgLeaderCalibrationWrapper();
                m_AgLCalibrationWrapper.Read(config.byte_buffer);
                m_AgLCalibrationWrapper.Initialize(config.is_cnh);


                if (calculateDeviationGrain(m_AgLCalibrationWrapper, result) > 1.0)
                    throw new Exception("Major deviation found in file: " + currentFile.Name);
                serialize(result);
            }
        }
        /// <summary>
        /// Prints min_flow of both Grain curves side by side by bin index, with the count taken
        /// from sample_flow_0 alone.
        /// </summary>
        private static void debugDump(CalibrationData result)
        {
            int num_bins = result.sample_flow_0.Count;
            

            Console.WriteLine("SampleFlow - 0 to 100");
            for (int idx = 0; idx < num_bins; idx++)
            {
                SampleFlowIndex i0 = result.sample_flow_0[idx];
                SampleFlowIndex i100 = result.sample_flow_100[idx];

                Console.WriteLine(idx + "\t" + i0.min_flow + "    \t" + i100.min_flow);
            }
            
        }

        private static void debugDump(CalibrationInput config)
        {
            // Serialize Json and print it to the console
            var ser = new DataContractJsonSerializer(typeof(CalibrationInput));

            using (var stream = new MemoryStream())
            {
                ser.WriteObject(stream, config);
                // Rewinds because WriteObject leaves the position at the end, so the reader sees
                // the whole JSON.
                stream.Seek(0, SeekOrigin.Begin);

                using (var reader = new StreamReader(stream))
                {
                    Console.WriteLine(reader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Samples one million random pairs of moisture in [0, 100) and force in 0..65534, and
        /// returns the root mean square of wrapper minus shim. Example: if every difference were
        /// 0.5, the sum of squares is 250000, and the result is sqrt(250000 / 1000000) = 0.5.
        /// </summary>
        private static double calculateDeviationGrain(AgLeaderCalibrationWrapper m_AgLCalibrationWrapper, CalibrationData result)
        {
            CalibrationShim shim = new CalibrationShim(result);

            const int iterations = 1000000;
            double rmse = 0.0;
            double max_deviation = 0.0;
            Random rand = new Random();

            for (int i = 0; i < iterations; i++)
            {
                // Random moisture also tests the shim's linear blend of the 0 and 100 percent
                // curves, not just the stored curves.
                double moisture_percent = rand.NextDouble() * 100.0;
                UInt16 force = (UInt16)rand.Next(0, (Int32)UInt16.MaxValue);
                double forage_with_wrapper = m_AgLCalibrationWrapper.CalculateSampleFlow(force, moisture_percent);
                double forage_with_table = shim.CalculateSampleFlow(force, moisture_percent);
                double difference = forage_with_wrapper - forage_with_table;
                // rmse holds the running sum of squared differences until the square root is taken
                // below.
                rmse += difference * difference;

                max_deviation = Math.Max(max_deviation, Math.Abs(difference));
            }
            double error = Math.Sqrt(rmse / iterations);

            Console.WriteLine("Error: " + error);

            return error;

        }

        /// <summary>
        /// Same measure for Cane, sampling force only, since its curve has no moisture input.
        /// </summary>
        private static double calculateDeviationCane(AgLeaderCalibrationWrapper m_AgLCalibrationWrapper, CalibrationData result)
        {
            CalibrationShim shim = new CalibrationShim(result);

            const int iterations = 1000000;
            double rmse = 0.0;
            double max_deviation = 0.0;
            Random rand = new Random();

            for (int i = 0; i < iterations; i++)
            {
                UInt16 force = (UInt16)rand.Next(0, (Int32)UInt16.MaxValue);
                double forage_with_wrapper = m_AgLCalibrationWrapper.CalculateSampleCane(force);
                double forage_with_table = shim.CalculateSampleCane(force);
                double difference = forage_with_wrapper - forage_with_table;
                rmse += difference * difference;

                max_deviation = Math.Max(max_deviation, Math.Abs(difference));
            }
            double error = Math.Sqrt(rmse / iterations);

            Console.WriteLine("Error: " + error);

            return error;

        }
    }
}

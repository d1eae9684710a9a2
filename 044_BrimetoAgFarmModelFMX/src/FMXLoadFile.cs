/*
 * Turns one XML yield calibration load file into an object whose read-only properties hold
 * recorded and actual calibration figures. Create is the only way to build one: it loads the
 * document and reads each figure from the value attribute of a same-named child of the root. It
 * returns null when loading or any conversion throws. Missing or negative recorded figures and
 * elevator speed become 0, while missing or negative actual figures become null.
 */
using System;
using System.IO;
using System.Xml.Linq;

namespace Brimeto.Ag.FarmModel.FMX
{
    /// <summary>
    /// Reads a yield calibration load file
    /// </summary>
    public class FMXLoadFile
    {
        private FMXLoadFile()
        {
        }

        public string Filename { get; private set; }
        public string SerialNumber { get; private set; }
        public string Name { get; private set; }

        public double RecordedWetWeight { get; private set; }
        public double RecordedDryWeight { get; private set; }
        public double RecordedAverageMoisture { get; private set; }
        public double RecordedAverageYield { get; private set; }
        public double RecordedGrainDensity { get; private set; }
        public double RecordedRawMoisture { get; private set; }
        public double RecordedHarvestingTime { get; private set; }
        public double RecordedFlow { get; private set; }
        public double RecordedFlowDeviation { get; private set; }
        public double RecordedVolume { get; private set; }
        public double RecordedRawWeight { get; private set; }
        public double? ActualWetWeight { get; private set; }
        public double? ActualDryWeight { get; private set; }
        public double? ActualAverageMoisture { get; private set; }
        public double? ActualAverageYield { get; private set; }
        public double? ActualGrainDensity { get; private set; }
        public double? ActualVolume { get; private set; }
        public double ElevatorSpeed { get; private set; }

        /// <summary>
        /// If the loaded document has no root element, the returned object keeps its unset
        /// properties: null strings and zero values.
        /// </summary>
        public static FMXLoadFile Create(string filename)
        {
            FMXLoadFile calfile = new FMXLoadFile();
            try
            {
                XDocument doc = XDocument.Load(filename, LoadOptions.SetBaseUri);
                XElement root = doc.Root;

                if (root != null)
                {
                    // The yield_calibration child is used only as the last fallback for the serial
                    // number; every other figure comes from direct children of the root.
                    XElement calNode = root.Element("yield_calibration");

                    calfile.Filename       = Path.GetFileName(filename);
                    calfile.SerialNumber   = GetChildValueAsString(root, "deviceSerialNumber");
                    // Serial number sources are tried in order: deviceSerialNumber on the root,
                    // then Ym_sensor_SN on the root, then Ym_sensor_SN inside yield_calibration;
                    // an empty value attribute counts as missing and moves on to the next source.
                    if (string.IsNullOrEmpty(calfile.SerialNumber))
                    {
                        calfile.SerialNumber = GetChildValueAsString(root, "Ym_sensor_SN");
                    }
                    if (string.IsNullOrEmpty(calfile.SerialNumber) && calNode != null)
                    {
                        calfile.SerialNumber = GetChildValueAsString(calNode, "Ym_sensor_SN");
                    }
                    calfile.Name = GetChildValueAsString(root, "name");
                    calfile.RecordedWetWeight        = GetChildValueAsDouble(root, "recorded_wet_weight");
                    calfile.RecordedDryWeight        = GetChildValueAsDouble(root, "recorded_dry_weight");
                    calfile.RecordedAverageMoisture  = GetChildValueAsDouble(root, "recorded_average_moisture");
                    calfile.RecordedAverageYield     = GetChildValueAsDouble(root, "recorded_average_yield");
                    calfile.RecordedGrainDensity     = GetChildValueAsDouble(root, "recorded_grain_density");
                    calfile.RecordedHarvestingTime   = GetChildValueAsDouble(root, "recorded_harvesting_time");
                    calfile.RecordedFlow             = GetChildValueAsDouble(root, "recorded_flow");
                    calfile.RecordedFlowDeviation    = GetChildValueAsDouble(root, "recorded_flow_deviation");
                    calfile.RecordedVolume           = GetChildValueAsDouble(root, "recorded_volume");
                    calfile.RecordedRawMoisture      = GetChildValueAsDouble(root, "recorded_raw_moisture");
                    calfile.RecordedRawWeight        = GetChildValueAsDouble(root, "recorded_raw_weight");
                    calfile.ActualWetWeight          = GetChildValueAsNullableDouble(root, "actual_wet_weight");
                    calfile.ActualDryWeight          = GetChildValueAsNullableDouble(root, "actual_dry_weight");
                    calfile.ActualAverageMoisture    = GetChildValueAsNullableDouble(root, "actual_average_moisture");
                    calfile.ActualAverageYield       = GetChildValueAsNullableDouble(root, "actual_average_yield");
                    calfile.ActualGrainDensity       = GetChildValueAsNullableDouble(root, "actual_grain_density");
                    calfile.ActualVolume             = GetChildValueAsNullableDouble(root, "actual_volume");
                    calfile.ElevatorSpeed            = GetChildValueAsDouble(root, "elevator_speed");
                }
            }
            catch (Exception)
            {
                // Any failure, such as a FormatException from a value attribute like "12,5",
                // discards the partly filled object, so callers never get a half-read calibration.
                calfile = null;
            }
            return calfile;
        }

        /// <summary>
        /// Reads the value attribute of the first child with the given name; returns an empty
        /// string, never null, when the child or its attribute is absent.
        /// </summary>
        private static string GetChildValueAsString(XElement element, string child)
        {
            var result = "";
            XElement node = element.Element(child);
            if (node != null)
            {
                XAttribute attr = node.Attribute("value");
                if (attr != null)
                {
                    result = (string)attr;
                }
            }
            return result;
        }

        /// <summary>
        /// Collapses null to 0, so a missing figure and an entry of, say, -3 both read as 0 here.
        /// </summary>
        private static double GetChildValueAsDouble(XElement element, string child)
        {
            return GetChildValueAsNullableDouble(element, child) ?? 0;
        }

        /// <summary>
        /// Shared parser for both numeric getters; null stands for a missing child, a missing value
        /// attribute or a negative number.
        /// </summary>
        private static double? GetChildValueAsNullableDouble(XElement element, string child)
        {
            double? result = null;
            XElement node = element.Element(child);
            if (node != null)
            {
                XAttribute attr = node.Attribute("value");
                if (attr != null)
                {
                    // The explicit conversion parses with XML number rules, independent of the
                    // current culture, and throws on non-numeric text, which Create turns into a
                    // null result.
                    result = (double?)attr;
                    // Negative figures are rejected: value="-0.5" gives null, while "0" and "7.2"
                    // pass through unchanged.
                    if (result != null && result < 0)
                    {
                        result = null;
                    }
                }
            }
            return result;
        }
    }
}

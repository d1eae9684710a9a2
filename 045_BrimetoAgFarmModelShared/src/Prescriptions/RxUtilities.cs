/*
 * Writes each work order's prescription map to a polygon shapefile. For each order that has a map,
 * a path is built from the template, and the map's polygon values are rescaled per channel in
 * place. One shape record per polygon is then written, with one numeric column per channel.
 */
using System.Collections.Generic;
using System.Linq;
using Brimeto.Ag.FarmModel;
using Brimeto.Ag.FarmModel.Shared.ShapeFile;

namespace Brimeto.Ag.FarmModel.Shared.Prescriptions
{
    public static class RxUtilities
    {
        /// <summary>
        /// Writes all of the prescriptions from the specified workOrders to the prescription folders
        /// </summary>
        public static string ExportPrescriptions(IEnumerable<WorkOrder> workOrders, string rxFolder, bool useMetric, string fileNameTemplate = null)
        {
            // Stays null when no work order has a map, so the caller gets null back instead of a
            // path.
            string lastPath = null;
            foreach (WorkOrder workOrder in workOrders.Where(o => o.RxMap != null))
            {
                string path = FileName.ApplyTemplate(workOrder, rxFolder, fileNameTemplate, "shp");
                lastPath = path;
                // Conversion runs before export and changes the map's own values, so the work
                // order keeps the scaled numbers afterwards and a second export would scale them
                // again.
                ConvertValues(workOrder.RxMap, useMetric);
                ExportShp(workOrder.RxMap, path);
            }

            return lastPath;

        }

        private static void ConvertValues(RxMap layer, bool useMetric)
        {
            // convert to correct units
            List<double> conversion = new List<double>();
            // Factors are collected in channel order, so value i of every polygon is multiplied by
            // channel i's factor and values must be stored in channel order.
            foreach (RxChannel channel in layer.Channels)
            {
                conversion.Add(GetConversion(channel.Units, useMetric));
            }

            foreach (RxPolygon p in layer.Polygons)
            {
                for (int i = 0; i < p.Values.Count; i++)
                {
                    p.Values[i] = p.Values[i] * conversion[i];
                }
            }
        }

        private static double GetConversion(Units units, bool useMetric)
        {
            // Metric output uses the same factor for every channel, whatever its units.
            if (useMetric) return 10000.0;
            switch (units)
            {
                case Units.gallons_per_acre: return 1069.06637;
                case Units.bushels_per_acre:
                case Units.seeds_per_acre: return 4046.85642;
                case Units.tons_per_acre:
                case Units.ounces_per_acre: return 8921.79122;
                // Units not listed here are left unscaled.
                default: return 1;
            }
            
        }

        private static void ExportShp(RxMap layer, string fullPath)
        {
            List<DBaseColumn> fields = new List<DBaseColumn>();
            foreach (RxChannel channel in layer.Channels)
            {
                // One numeric column per channel, named after it, in the same order as the
                // channels.
                fields.Add(new DBaseColumn(channel.Name, DBaseType.Numeric, 15, 3, 0));
            }

            // The builder is disposed only after every polygon has been written.
            using (var builder = new ShapeFileBuilder(fullPath, fields, ShapeType.Polygon))
            {
                foreach (var item in layer.Polygons)
                {
                    var values = new Dictionary<string, object>();
                    int i = 0;
                    foreach (double value in item.Values)
                    {
                        // Values are matched to columns by position and keyed by column name, so
                        // Dictionary.Add throws if two channels share a name.
                        values.Add(fields[i].Name, value);
                        i++;
                    }
                    builder.Write(item.Geometry, values);
                }
            }
        }

    }
}

/*
 * Collapses samples with an identical timestamp and identical latitude and longitude into one
 * sample, merging their readings by key. Output follows the order in which each timestamp, then
 * each position, first appears.
 */
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Teltano.FieldData
{
    public static class SpatialValueExtension
    {
        public static SpatialValue[] MergeIdenticalPoints(this SpatialValue[] spatialValues)
        {
            List<SpatialValue> objReturn = new List<SpatialValue>();

            foreach (var groupTimeStamp in spatialValues.GroupBy(x => x.timeStamp).ToArray())
            {
                foreach (var groupXY in groupTimeStamp.GroupBy(x => new { x.latitude, x.longitude }).ToArray())
                {
                    List<MeterValue> atts = new List<MeterValue>();

                    foreach (var spatialValue in groupXY)
                    {
                        foreach (var objMeterValue in spatialValue.atts)
                        {
                            var objMetterValueInList = atts.Find(x => x.key == objMeterValue.key);

                            if (objMetterValueInList == null)
                            {
                                atts.Add(objMeterValue);
                            }
                            else
                            {
                                // The first reading kept for dtRecordingStatus is never replaced.
                                // For other keys, both strings are parsed with the invariant
                                // culture, and a failed parse counts as 0. For example, current
                                // "3.5" and new "4" give "4", while current "2" and new "abc" keep
                                // "2". The kept MeterValue object is changed in place, so an input
                                // sample's reading changes too.
                                if (objMeterValue.key != "dtRecordingStatus" && objMetterValueInList.value != objMeterValue.value)
                                {
                                    double.TryParse(objMeterValue.value, NumberStyles.Any, CultureInfo.InvariantCulture, out var newValue);
                                    double.TryParse(objMetterValueInList.value, NumberStyles.Any, CultureInfo.InvariantCulture, out var currentValue);

                                    if (newValue > currentValue)
                                    {
                                        objMetterValueInList.value = objMeterValue.value;
                                    }
                                }
                            }
                        }
                    }

                    // SpatialValue is a struct, so this assignment changes a copy, and the input
                    // array keeps its own atts. All other properties come from the group's first
                    // sample.
                    var objSpatialValue = groupXY.FirstOrDefault();
                    objSpatialValue.atts = atts;

                    objReturn.Add(objSpatialValue);
                }
            }

            return objReturn.ToArray();
        }
    }
}

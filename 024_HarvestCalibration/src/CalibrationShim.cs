/*
 * Answers flow and crop-weight queries from a CalibrationData table alone, without the wrapper, so
 * the self-tests can compare the two. Each flow query finds the bin covering the force and extends
 * that bin's line. Moisture queries blend the 0 and 100 percent curves.
 */
using System;
using System.Collections.Generic;

namespace HarvestCalibration
{
    /// <summary>
    /// A shim that mimics the logic in AgLeaderCalibration.dll via a self-contained table
    /// </summary>
    class CalibrationShim
    {
        CalibrationData config;

        public CalibrationShim(CalibrationData conf)
        {
            config = conf;
        }

        /// <summary>
        /// Scans from the last bin back to the first bin that starts at or below the force, which
        /// needs the bins in ascending min_force order, as the extract methods build them. Example:
        /// bin {min_force 100, min_flow 5.0, flow_increment 0.02} at force 150 gives 5 + 50*0.02 =
        /// 6.0.
        /// </summary>
        private double getFlow(UInt16 sensor_force, List<SampleFlowIndex> list)
        {
            SampleFlowIndex bin = null;
            for (int i = list.Count - 1; i >= 0; i--)
            {
                if (list[i].min_force <= sensor_force)
                {
                    bin = list[i];
                    break;
                }
            }
            double flow = bin.min_flow + (sensor_force - bin.min_force) * bin.flow_increment;
            return flow;
        }

        public double CalculateSampleCane(UInt16 sensor_force)
        {
            return getFlow(sensor_force, config.sample_flow_0);
        }

        public double CalculateSampleFlow(UInt16 sensor_force, double moisture_percent)
        {
            double value0 = getFlow(sensor_force, config.sample_flow_0);
            double value100 = getFlow(sensor_force, config.sample_flow_100);
            // At 25 percent moisture, with 10 and 20 from the two curves, this gives 7.5 + 5 =
            // 12.5.
            return value0 * (100.0 - moisture_percent) / 100 + value100 * (moisture_percent / 100);
        }

        public double CalculateSampleForage(UInt16 sensor_force, double moisture_percent, Int32 crop_id)
        {
            double value0 = getFlow(sensor_force, config.sample_flow_0);
            double value100 = getFlow(sensor_force, config.sample_flow_100);
            return value0 * (100.0 - moisture_percent) / 100 + value100 * (moisture_percent / 100);
        }

        public double CropWeight(double moisture_percent)
        {
            return config.crop_weight;

        }

        public double CropWeightCane()
        {
            return config.crop_weight;
        }

        public double CropWeightForage(double moisture_percent, Int32 crop_id)
        {
            return config.crop_weight;
        }


    }
}

/*
 * Holds the table buildTable produces and serializes: the request's mode, crop_id and moisture,
 * crop weight, and flow bins for 0 and 100 percent moisture.
 */
using System;
using System.Collections.Generic;

namespace HarvestCalibration
{
    [Serializable]
    class CalibrationData
    {
        public string mode;

        // Used for AgLeaderCalibrationWrapper.CropWeightForage() and .CalculateSampleForage()
        public Int32 crop_id;

        public double moisture_percent;

        public List<SampleFlowIndex> sample_flow_0 = new List<SampleFlowIndex>();
        public List<SampleFlowIndex> sample_flow_100 = new List<SampleFlowIndex>();
        public double crop_weight;
    }
}

/*
 * One bin: flow starts at min_flow and rises by flow_increment per force unit.
 */
using System;

namespace HarvestCalibration
{
    [Serializable]
    class SampleFlowIndex
    {
        public UInt16 min_force;
        public double min_flow;
        public double flow_increment;
    }
}

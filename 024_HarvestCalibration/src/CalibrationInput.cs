/*
 * Carries one JSON request: the mode, the is_cnh flag and the raw calibration bytes handed to the
 * wrapper.
 */
using System;

namespace HarvestCalibration
{
    [Serializable]
    class CalibrationInput
    {
        public string mode;
        public bool is_cnh;
        public byte[] byte_buffer;

        // Used for AgLeaderCalibrationWrapper.CropWeightForage() and .CalculateSampleForage()
        public Int32 crop_id;

        public double moisture_percent;
    }
}

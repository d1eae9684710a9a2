// Stands in for the vendor library AgLeaderCalibration.dll (AgLeaderCalibrationWrapper), which is not served.
// Written from its callers in 024_HarvestCalibration: it decodes the 84-byte calibration buffer of a yield
// module and computes crop weight and sample flow from it. The buffer layout is this stand-in's own:
//   0  ushort  number of calibration points n (1..8)
//   2  ushort  zero force: sensor force of the empty elevator (no flow at or below it)
//   4  float   crop weight (lb/bu) at the standard moisture
//   8  float   standard (market) moisture, percent
//  12  8 x (ushort force, float wet flow lb/s): calibration points, ascending force
//  60  6 x float  forage crop factors for crop ids 0..5 (other ids use 1.0)
// Little-endian; CNH modules (Initialize(true)) hold it big-endian.
using System;

namespace AgLeaderCalibration
{
    public class AgLeaderCalibrationWrapper
    {
        private byte[] buffer;
        private bool bigEndian;
        private double cropWeight, standardMoisture, zeroForce;
        private double[] forces, flows, cropFactors = new double[6];

        public void Read(byte[] calibration)
        {
            if (calibration == null || calibration.Length != 84)
                throw new ArgumentException("The calibration buffer must hold 84 bytes.");
            buffer = (byte[])calibration.Clone();
        }

        public void Initialize(bool is_cnh)
        {
            bigEndian = is_cnh;
            int n = UInt16At(0);
            if (n < 1 || n > 8)
                throw new InvalidOperationException("Invalid number of calibration points: " + n);
            zeroForce = UInt16At(2);
            cropWeight = SingleAt(4);
            standardMoisture = SingleAt(8);
            // The curve starts at (zero force, 0) and runs through the calibration points.
            forces = new double[n + 1];
            flows = new double[n + 1];
            forces[0] = zeroForce;
            for (int i = 0; i < n; i++)
            {
                forces[i + 1] = UInt16At(12 + 6 * i);
                flows[i + 1] = SingleAt(14 + 6 * i);
            }
            for (int i = 0; i < cropFactors.Length; i++)
                cropFactors[i] = SingleAt(60 + 4 * i);
        }

        public double CropWeight(double moisture)
        {
            // Weight of a bushel at the given moisture, from the weight at the standard moisture.
            return cropWeight * (100.0 - standardMoisture) / (100.0 - moisture);
        }

        public double CropWeightCane()
        {
            return cropWeight;
        }

        public double CropWeightForage(double moisture, int crop_id)
        {
            return CropWeight(moisture) * CropFactor(crop_id);
        }

        public double CalculateSampleFlow(ushort sensor_force, double moisture)
        {
            // Wet flow expressed at the standard moisture.
            return WetFlow(sensor_force) * (100.0 - moisture) / (100.0 - standardMoisture);
        }

        public double CalculateSampleCane(ushort sensor_force)
        {
            return WetFlow(sensor_force);
        }

        public double CalculateSampleForage(ushort sensor_force, double moisture, int crop_id)
        {
            return CalculateSampleFlow(sensor_force, moisture) * CropFactor(crop_id);
        }

        // Piecewise-linear calibration curve; past the last point it goes on with the last slope.
        private double WetFlow(ushort force)
        {
            if (force <= zeroForce)
                return 0.0;
            int i = 1;
            while (i < forces.Length - 1 && force > forces[i])
                i++;
            double slope = (flows[i] - flows[i - 1]) / (forces[i] - forces[i - 1]);
            return flows[i - 1] + (force - forces[i - 1]) * slope;
        }

        private double CropFactor(int crop_id)
        {
            return crop_id >= 0 && crop_id < cropFactors.Length ? cropFactors[crop_id] : 1.0;
        }

        private byte[] Bytes(int offset, int count)
        {
            byte[] b = new byte[count];
            Array.Copy(buffer, offset, b, 0, count);
            if (bigEndian == BitConverter.IsLittleEndian)
                Array.Reverse(b);
            return b;
        }

        private int UInt16At(int offset) { return BitConverter.ToUInt16(Bytes(offset, 2), 0); }

        private double SingleAt(int offset) { return BitConverter.ToSingle(Bytes(offset, 4), 0); }
    }
}

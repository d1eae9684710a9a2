/*
 * Describes one numeric attribute column of FMX records: which dictionary entry it reads, the
 * sensor it feeds, a factor applied to every value, and which values count as blank. Callers check
 * a record with IsUsefulValue and then read it with GetValue, which scales the raw number. The
 * first constructor reads and keys by the same name, while the second always reads "AppldRate" and
 * keys by sensor name.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Brimeto.Ag.FarmModel.FMX
{
    public class FMXColumn
    {
        private string _columnName;
        private string _key;
        private Units units;

        public FMXColumn(string columnName, SensorType attr, double conversionFactor = 1.0)
        {
            // Here the key and the column read are the same, and zero counts as a blank reading by
            // default.
            _key = columnName;
            _columnName = columnName;
            this.Sensor = Brimeto.Ag.FarmModel.Sensor.CreateSensor(columnName, attr, (Units?)null, (string)null);
            
            this.ConversionFactor = conversionFactor;
            this.BlankValues = (ISet<double>) new HashSet<double>()
                  {
                    0.0
                  };
            this.CoverageSHPs = (ISet<int>) new HashSet<int>();
        }

        public FMXColumn(string sensorName, Units units, double conversionFactor, SensorType sensorType)
        {
            // Every column built this way reads the same "AppldRate" entry, so the sensor name
            // serves as key to keep several applied-rate columns apart in an FMXColumnSet.
            this._columnName = "AppldRate";

            this._key = sensorName;

            // The sensor is created from the name with spaces removed, and its Name is then set
            // back to the original text.
            this.Sensor = Brimeto.Ag.FarmModel.Sensor.CreateSensor(sensorName.Replace(" ", string.Empty), sensorType, (Units?)null, (string)null);
            this.Sensor.Units = units;
            this.Sensor.Name = sensorName;
            this.Sensor.SensorType = sensorType;

            this.units = units;
            this.ConversionFactor = conversionFactor;
            // No blank values are set here, so a zero applied rate still counts as useful.
            this.BlankValues = (ISet<double>) new HashSet<double>();
           
            this.CoverageSHPs = (ISet<int>) new HashSet<int>();
        }

        public bool IsAppliedRate => this._columnName == "AppldRate";

        public string Key => this._key;      

        public Sensor Sensor { get; set; }

        public ISet<double> BlankValues { get; set; }

        public double ConversionFactor { get; set; }

        public ISet<int> CoverageSHPs { get; set; }

        public bool IsUsefulValue(Dictionary<string, object> values)
        {
            object obj = (object)null;
            if (values.ContainsKey(this._columnName))
            {
                obj = values[this._columnName];
                // For "Singulatn" a value of exactly 100 is rejected; for other columns a null
                // entry is rejected, and any value is then tested against BlankValues.
                if (this._columnName == "Singulatn")
                {
                    if (Convert.ToInt16(obj, (IFormatProvider)CultureInfo.InvariantCulture) == (short)100)
                        return false;
                }
                else if (obj == null)
                    return false;
            }
            return !this.BlankValues.Contains(Helper.ToDouble(obj));
        }

        internal double GetValue(Dictionary<string, object> values)
        {
            // Throws if the column is absent; e.g. a raw 2.5 with a factor of 0.4 returns 1.0.
            return Convert.ToDouble(values[this._columnName], (IFormatProvider)CultureInfo.InvariantCulture) * this.ConversionFactor;
        }
    }
}

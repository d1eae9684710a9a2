/*
 * Holds logged data: sensors, the data sets that use them, and the samples they record. Samples
 * get into a SampleList only through a builder. Open() returns a SampleListBuilder, the caller
 * adds SampleBuilder objects to it, and Dispose then copies each one into a new Sample and appends
 * them all in one block. While copying, Dispose also adds one to a SensorUse's ProductStats entry
 * for each value that names both a product and a sensor use. Until the builder is disposed, the
 * list's Count and enumeration show none of its pending samples.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Brimeto.Ag.FarmModel.Spatial;

namespace Brimeto.Ag.FarmModel
{
    public enum SensorType
    {
        RawSensor, ApplicationRate, AppliedMaterialRate, CrossTrackError, EngineSpeed, GPSQuality, GroundSpeed,
        MachineLoad, Moisture, Multiples, MultipliesPercent, NDVI, NormalizedDifferenceVegetationIndex, Population,
        SeedRate, SeedsPerUnitArea, SingulationPercent, SingulationType, Skips, SkipsPercent, Speed, TimeDuration
    }

    /// <summary>
    /// One units enum for every part. The first names are the farm model's own, the lower-case
    /// ones the units of prescription channels.
    /// </summary>
    public enum Units
    {
        Unknown, GasCubicFeet, GermRate, MassDensity_KG_HA, MassDensity_NH3_KG_HA, MassFlowRateHectare, Pounds1000,
        SeedQuantity_K_Each, SeedQuantity_K_Per_HA, VolumeDensity_L_HA, VolumeElectric_Litre, VolumetricFlowRateHectare,
        tons_per_acre, bushels_per_acre, seeds_per_acre, gallons_per_acre, ounces_per_acre
    }

    public enum GPSQuality
    {
        Unknown, ApproximatePositioning, AutonomousPositioning, DeadReckoning, Differential, FloatRTK, FullRTK,
        FullUSB, PPS, RTKFix, SPS, StarFireITC, StaticIonosphericSolution
    }

    /// <summary>A measured quantity of the logged data.</summary>
    public class Sensor
    {
        public string Key { get; set; }
        public string Name { get; set; }
        public SensorType SensorType { get; set; }
        public Units? Units { get; set; }

        public static Sensor CreateSensor(string name, SensorType sensorType, Units? units, string key)
        {
            // A null key falls back to the name, so CreateSensor("Yield", t, null, null) gives Key
            // "Yield". An empty string is kept as the key.
            return new Sensor { Name = name, SensorType = sensorType, Units = units, Key = key ?? name };
        }

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>
    /// A sensor used in a data set; ProductStats counts the samples logged per product.
    /// </summary>
    public class SensorUse
    {
        public Sensor Sensor { get; set; }
        /// <summary>
        /// Only SampleListBuilder.Dispose writes to this. A product with no entry had no counted
        /// sample for this sensor use.
        /// </summary>
        public IDictionary<Product, int> ProductStats { get; } = new Dictionary<Product, int>();
    }

    public class DataSet : BaseObject
    {
        public DataSet(string key) : base(key)
        {
            // The list is created empty and cannot be replaced. Samples enter it only through
            // Samples.Open().
            Samples = new SampleList();
        }

        public ICollection<SensorUse> SensorUses { get; } = new List<SensorUse>();
        public SampleList Samples { get; }
    }

    public class SensorUseValue
    {
        public SensorUse SensorUse { get; set; }
        public double Value { get; set; }
    }

    public class SampleValue
    {
        public Product Product { get; set; }
        public SensorUseValue SensorUseValue { get; set; }
    }

    /// <summary>One logged record: where, when and the values measured.</summary>
    public class Sample
    {
        public DateTime CreatedUTC { get; set; }
        public IGeometry Geometry { get; set; }
        public IList<SampleValue> SampleValues { get; } = new List<SampleValue>();
    }

    /// <summary>
    /// The samples of a data set. They are added through the builder from Open(), which stores
    /// them when disposed.
    /// </summary>
    public class SampleList : IEnumerable<Sample>
    {
        /// <summary>
        /// Only AddRange, called from a builder's Dispose, appends to this list. Nothing here
        /// removes samples.
        /// </summary>
        private readonly List<Sample> _samples = new List<Sample>();

        public int Count => _samples.Count;

        public SampleListBuilder Open()
        {
            // Each call returns a new builder bound to this list, so several builders can be open
            // at once. Each appends its samples as one block when disposed, in the order the
            // builders are disposed.
            return new SampleListBuilder(this);
        }

        internal void AddRange(IEnumerable<Sample> samples)
        {
            _samples.AddRange(samples);
        }

        public IEnumerator<Sample> GetEnumerator() => _samples.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _samples.GetEnumerator();
    }

    public class SensorUseValueBuilder
    {
        public SensorUse SensorUse { get; set; }
        public double Value { get; set; }
    }

    public class SampleValueBuilder
    {
        public Product Product { get; set; }
        public SensorUseValueBuilder SensorUseValue { get; set; }
    }

    public class SampleBuilder
    {
        public DateTime CreatedUTC { get; set; }
        public IGeometry Geometry { get; set; }
        public IList<SampleValueBuilder> SampleValues { get; } = new List<SampleValueBuilder>();
    }

    /// <summary>
    /// Collects samples for a SampleList; Dispose stores them and counts each sensor's samples per
    /// product.
    /// </summary>
    public class SampleListBuilder : IDisposable
    {
        private readonly SampleList _list;
        /// <summary>
        /// Dispose sets this to null to mark the builder as already flushed.
        /// </summary>
        private List<SampleBuilder> _pending = new List<SampleBuilder>();

        internal SampleListBuilder(SampleList list)
        {
            _list = list;
        }

        public void Add(SampleBuilder sample)
        {
            _pending.Add(sample);
        }

        public void Dispose()
        {
            // A second Dispose returns here, for example an explicit call followed by the end of a
            // using block. This keeps samples from being appended twice and counts from being
            // raised twice.
            if (_pending == null)
                return;
            var samples = new List<Sample>();
            foreach (var b in _pending)
            {
                // Each value is copied into new SampleValue and SensorUseValue objects, so later
                // edits to the builders do not reach stored samples. Product and SensorUse are
                // shared by reference. Every SampleValueBuilder needs a SensorUseValue, because
                // the copy reads it directly.
                var sample = new Sample { CreatedUTC = b.CreatedUTC, Geometry = b.Geometry };
                foreach (var v in b.SampleValues)
                {
                    sample.SampleValues.Add(new SampleValue
                    {
                        Product = v.Product,
                        SensorUseValue = new SensorUseValue { SensorUse = v.SensorUseValue.SensorUse, Value = v.SensorUseValue.Value }
                    });
                    var use = v.SensorUseValue.SensorUse;
                    // Values with no product or no sensor use are still stored, but they are not
                    // counted.
                    if (v.Product != null && use != null)
                    {
                        int n;
                        // TryGetValue leaves n at 0 for a product not yet seen. Two values with
                        // the same product and sensor use therefore end at 1 and then 2.
                        use.ProductStats.TryGetValue(v.Product, out n);
                        use.ProductStats[v.Product] = n + 1;
                    }
                }
                samples.Add(sample);
            }
            // Samples are appended only after the loop. If a value throws part way through, the
            // list gets none of this builder's samples, while counts already raised for earlier
            // values stay.
            _list.AddRange(samples);
            _pending = null;
        }
    }
}

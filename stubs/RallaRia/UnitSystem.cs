// Stand-in for the RallaRia display SDK: unit system (units of measure, numbers with units and their arithmetic).
using System;
using System.Collections.Generic;
using System.Globalization;
using Newtonsoft.Json;

namespace RallaRia.UnitSystem
{
    /// <summary>A unit: value in base unit = value * Factor + Offset. Units of one UnitType convert into each other.</summary>
    [JsonConverter(typeof(UnitOfMeasureConverter))]
    public class UnitOfMeasure
    {
        public UnitOfMeasure(string code, string unitType, double factor, double offset = 0, string label = null)
        {
            Code = code; UnitType = unitType; Factor = factor; Offset = offset; Label = label ?? code;
        }
        public string Code { get; }
        public string UnitType { get; }
        public string Label { get; }
        public double Factor { get; }
        public double Offset { get; }
        public double ToBase(double v) => v * Factor + Offset;
        public double FromBase(double v) => (v - Offset) / Factor;
        public override string ToString() => Code;
    }

    class UnitOfMeasureConverter : JsonConverter
    {
        public override bool CanConvert(Type t) => t == typeof(UnitOfMeasure);
        public override object ReadJson(JsonReader r, Type t, object existing, JsonSerializer s)
            => r.Value == null ? null : UnitSystemManager.Instance.UnitOfMeasures[(string)r.Value];
        public override void WriteJson(JsonWriter w, object value, JsonSerializer s) => w.WriteValue(((UnitOfMeasure)value).Code);
    }

    /// <summary>A named set of preferred units, one per unit type.</summary>
    public class UnitOfMeasureSystem
    {
        public UnitOfMeasureSystem(string name, params UnitOfMeasure[] units)
        {
            Name = name;
            foreach (UnitOfMeasure u in units) Preferred[u.UnitType] = u;
        }
        public string Name { get; }
        public Dictionary<string, UnitOfMeasure> Preferred { get; } = new Dictionary<string, UnitOfMeasure>();
    }

    /// <summary>Units and unit systems known to the SDK, by code or name.</summary>
    public class UnitSystemManager
    {
        public static UnitSystemManager Instance { get; } = new UnitSystemManager();
        public Dictionary<string, UnitOfMeasure> UnitOfMeasures { get; } = new Dictionary<string, UnitOfMeasure>();
        public Dictionary<string, UnitOfMeasureSystem> UnitOfMeasureSystems { get; } = new Dictionary<string, UnitOfMeasureSystem>();

        UnitSystemManager()
        {
            Add("m", "length", 1); Add("cm", "length", 0.01); Add("mm", "length", 0.001); Add("km", "length", 1000);
            Add("ft", "length", 0.3048); Add("in", "length", 0.0254); Add("mi", "length", 1609.344);
            Add("arcdeg", "angle", 1, 0, "°"); Add("rad", "angle", 180 / Math.PI);
            Add("m2", "area", 1); Add("ha", "area", 10000); Add("ac", "area", 4046.8564224);
            Add("s", "time", 1); Add("min", "time", 60); Add("h", "time", 3600);
            Add("kg", "mass", 1); Add("lb", "mass", 0.45359237);
            Add("l", "volume", 1); Add("gal", "volume", 3.785411784);
            Add("count", "count", 1, 0, "");
            Add("prcnt", "ratio", 1, 0, "%");
            Add("C", "temperature", 1, 0, "°C"); Add("F", "temperature", 5.0 / 9, -160.0 / 9, "°F");
            Add("m/s", "speed", 1); Add("km/h", "speed", 1 / 3.6); Add("mi/h", "speed", 0.44704);
            Add("l/ha", "volumePerArea", 1); Add("kg/ha", "massPerArea", 1);
            UnitOfMeasureSystems[""] = new UnitOfMeasureSystem("", UnitOfMeasures["m"], UnitOfMeasures["arcdeg"], UnitOfMeasures["ha"]);
            UnitOfMeasureSystems["Metric"] = UnitOfMeasureSystems[""];
            UnitOfMeasureSystems["Imperial"] = new UnitOfMeasureSystem("Imperial", UnitOfMeasures["ft"], UnitOfMeasures["arcdeg"], UnitOfMeasures["ac"],
                UnitOfMeasures["F"], UnitOfMeasures["gal"], UnitOfMeasures["lb"], UnitOfMeasures["mi/h"]);
        }

        void Add(string code, string type, double factor, double offset = 0, string label = null)
            => UnitOfMeasures[code] = new UnitOfMeasure(code, type, factor, offset, label);
    }

    /// <summary>A value that may be null (not recorded).</summary>
    public interface IValueType
    {
        bool IsNull { get; }
    }

    /// <summary>A number held in a source unit and read in a target unit.</summary>
    public interface INumber : IValueType
    {
        double SourceValue { get; }
        UnitOfMeasure SourceUnitOfMeasure { get; }
        UnitOfMeasure TargetUnitOfMeasure { get; set; }
        double TargetValue { get; }
        void AddInPlace(INumber number);
        void SubtractInPlace(INumber number);
    }

    public class BaseNumber : INumber
    {
        UnitOfMeasure _target;

        public BaseNumber(double value, UnitOfMeasure unit)
        {
            SourceValue = value;
            SourceUnitOfMeasure = unit;
        }

        public double SourceValue { get; set; }
        public UnitOfMeasure SourceUnitOfMeasure { get; set; }
        [JsonIgnore] public bool IsNull => double.IsNaN(SourceValue);

        /// <summary>Unit the value is read in; by default the source unit.</summary>
        [JsonIgnore]
        public UnitOfMeasure TargetUnitOfMeasure
        {
            get { return _target ?? SourceUnitOfMeasure; }
            set { _target = value; }
        }

        [JsonIgnore] public double TargetValue => Convert(SourceValue, SourceUnitOfMeasure, TargetUnitOfMeasure);

        /// <summary>Value of a number in the given unit (the number's own value when either unit is missing).</summary>
        public static double ValueIn(INumber n, UnitOfMeasure unit) => Convert(n.SourceValue, n.SourceUnitOfMeasure, unit);

        static double Convert(double v, UnitOfMeasure from, UnitOfMeasure to)
        {
            if (from == null || to == null || ReferenceEquals(from, to)) return v;
            if (from.UnitType != to.UnitType)
                throw new InvalidOperationException("Can't convert " + from.Code + " to " + to.Code);
            return to.FromBase(from.ToBase(v));
        }

        public void AddInPlace(INumber number) => SourceValue += ValueIn(number, SourceUnitOfMeasure);
        public void SubtractInPlace(INumber number) => SourceValue -= ValueIn(number, SourceUnitOfMeasure);

        public static BaseNumber Divide(INumber n, double d) => new BaseNumber(n.SourceValue / d, n.SourceUnitOfMeasure);
        public static BaseNumber operator +(BaseNumber a, BaseNumber b) => new BaseNumber(a.SourceValue + ValueIn(b, a.SourceUnitOfMeasure), a.SourceUnitOfMeasure);
        public static BaseNumber operator *(BaseNumber a, double d) => new BaseNumber(a.SourceValue * d, a.SourceUnitOfMeasure);
        public static BaseNumber operator /(BaseNumber a, double d) => new BaseNumber(a.SourceValue / d, a.SourceUnitOfMeasure);

        public override string ToString() => TargetValue.ToString(CultureInfo.CurrentCulture);
    }

    /// <summary>Arithmetic on numbers of possibly different units (result in the first number's unit).</summary>
    public static class NorvaZo
    {
        public static BaseNumber Add(INumber a, INumber b) => new BaseNumber(a.SourceValue + BaseNumber.ValueIn(b, a.SourceUnitOfMeasure), a.SourceUnitOfMeasure);
    }
}

// Stand-in for the RallaRia display SDK: representation system (what a value stands for, numbers shown with a representation, defined-type values).
using System.Globalization;
using Newtonsoft.Json;
using RallaRia.UnitSystem;

namespace RallaRia.RepresentationSystem
{
    /// <summary>What a recorded value stands for (e.g. northing, heading), by numeric code.</summary>
    public class Representation
    {
        public Representation(int code) { Code = code; }
        public int Code { get; }
    }

    /// <summary>A representation of a quantity of one unit type.</summary>
    public class VariableRepresentation : Representation
    {
        public VariableRepresentation(int code, string unitType) : base(code) { UnitType = unitType; }
        public string UnitType { get; }
    }

    /// <summary>A number with its representation, shown with a number of digits.</summary>
    public class VariableNumber : INumber
    {
        public VariableNumber(VariableRepresentation representation, BaseNumber number)
        {
            Representation = representation;
            Number = number;
        }

        public VariableRepresentation Representation { get; set; }
        public BaseNumber Number { get; set; }
        public int DecimalDigits { get; set; } = 9;
        public int FractionalDigits { get; set; } = 2;

        public bool IsNull => Number.IsNull;
        public double SourceValue => Number.SourceValue;
        public UnitOfMeasure SourceUnitOfMeasure => Number.SourceUnitOfMeasure;
        public UnitOfMeasure TargetUnitOfMeasure { get { return Number.TargetUnitOfMeasure; } set { Number.TargetUnitOfMeasure = value; } }
        public double TargetValue => Number.TargetValue;
        public void AddInPlace(INumber number) => Number.AddInPlace(number);
        public void SubtractInPlace(INumber number) => Number.SubtractInPlace(number);

        public void SetSource(UnitOfMeasure unit, double value)
        {
            Number.SourceUnitOfMeasure = unit;
            Number.SourceValue = value;
        }

        /// <summary>Targets the unit the system prefers for this number's unit type.</summary>
        public void SetTarget(UnitOfMeasureSystem system)
        {
            if (system.Preferred.TryGetValue(SourceUnitOfMeasure.UnitType, out UnitOfMeasure u)) TargetUnitOfMeasure = u;
        }

        /// <summary>The target value with FractionalDigits decimals, optionally followed by the unit label.</summary>
        public string ToString(bool withUnit, bool withRepresentation)
        {
            string s = TargetValue.ToString("F" + FractionalDigits, CultureInfo.CurrentCulture);
            if (withUnit) s += " " + TargetUnitOfMeasure.Label;
            if (withRepresentation) s += " (" + Representation.Code + ")";
            return s;
        }

        public override string ToString() => ToString(true, false);
    }

    /// <summary>A value out of a defined enumeration (domain, member).</summary>
    public class DefinedTypeValue : IValueType
    {
        public DefinedTypeValue(int domain, int member, string name = null)
        {
            Domain = domain; Member = member; Name = name;
        }
        public int Domain { get; }
        public int Member { get; }
        public string Name { get; }
        /// <summary>A defined-type value is always one of its members.</summary>
        [JsonIgnore] public bool IsNull => false;
        public override string ToString() => Name ?? Member.ToString(CultureInfo.InvariantCulture);
    }
}

namespace RallaRia.RepresentationSystem.DefinedTypes { /// <summary>Marks a namespace of the SDK that holds no type the callers use.</summary>
    static class NamespaceMarker { } }

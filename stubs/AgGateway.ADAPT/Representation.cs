// Stand-in for AgGateway.ADAPT.Representation (the ADAPT unit system): unit lookup by code and
// conversion of a numeric value between units of one dimension.
using System;
using System.Collections.Generic;
using AgGateway.ADAPT.ApplicationDataModel.Representations;

namespace AgGateway.ADAPT.Representation.RepresentationSystem
{
    // Callers import this namespace and use nothing from it; the class only makes the namespace exist.
    public static class RepresentationCodes { }
}

namespace AgGateway.ADAPT.Representation.UnitSystem
{
    /// <summary>A unit of the internal unit system: its code, dimension and factor to the dimension's base unit.</summary>
    public class UnitOfMeasure
    {
        static readonly Dictionary<string, Tuple<string, double>> units = new Dictionary<string, Tuple<string, double>>(StringComparer.OrdinalIgnoreCase)
        {
            { "mm", Tuple.Create("L", 0.001) }, { "cm", Tuple.Create("L", 0.01) }, { "m", Tuple.Create("L", 1.0) },
            { "km", Tuple.Create("L", 1000.0) }, { "in", Tuple.Create("L", 0.0254) }, { "ft", Tuple.Create("L", 0.3048) },
            { "mi", Tuple.Create("L", 1609.344) },
            { "m2", Tuple.Create("A", 1.0) }, { "ha", Tuple.Create("A", 10000.0) }, { "ac", Tuple.Create("A", 4046.8564224) },
            { "mg", Tuple.Create("M", 1e-6) }, { "g", Tuple.Create("M", 0.001) }, { "kg", Tuple.Create("M", 1.0) },
            { "t", Tuple.Create("M", 1000.0) }, { "lb", Tuple.Create("M", 0.45359237) },
            { "ml", Tuple.Create("V", 0.001) }, { "l", Tuple.Create("V", 1.0) }, { "m3", Tuple.Create("V", 1000.0) },
            { "mm1s-1", Tuple.Create("S", 0.001) }, { "m1s-1", Tuple.Create("S", 1.0) }, { "km1hr-1", Tuple.Create("S", 1 / 3.6) },
            { "mi1hr-1", Tuple.Create("S", 0.44704) },
            { "mg1m-2", Tuple.Create("MA", 0.01) }, { "kg1ha-1", Tuple.Create("MA", 1.0) }, { "t1ha-1", Tuple.Create("MA", 1000.0) },
            { "mm3m-2", Tuple.Create("VA", 0.01) }, { "l1ha-1", Tuple.Create("VA", 1.0) },
        };

        public UnitOfMeasure(string code) { Code = code; }
        public string Code { get; }

        internal static Tuple<string, double> Find(string code)
        {
            Tuple<string, double> u;
            if (code == null || !units.TryGetValue(code.Trim(), out u))
                throw new ArgumentException("Unknown unit of measure: " + code);
            return u;
        }

        public double Convert(double value, UnitOfMeasure target)
        {
            var from = Find(Code);
            var to = Find(target.Code);
            if (from.Item1 != to.Item1)
                throw new InvalidOperationException("Can't convert " + Code + " to " + target.Code);
            return value * from.Item2 / to.Item2;
        }
    }
}

namespace AgGateway.ADAPT.Representation.UnitSystem.ExtensionMethods
{
    public static class UnitOfMeasureExtensions
    {
        public static UnitSystem.UnitOfMeasure ToInternalUom(this ApplicationDataModel.Common.UnitOfMeasure unitOfMeasure)
        {
            return new UnitSystem.UnitOfMeasure(unitOfMeasure.Code);
        }

        /// <summary>The value in the given unit; a value without a unit is taken as already in it.</summary>
        public static double ConvertToUnit(this NumericValue value, UnitSystem.UnitOfMeasure unitOfMeasure)
        {
            if (value.UnitOfMeasure == null || value.UnitOfMeasure.Code == unitOfMeasure.Code)
                return value.Value;
            return new UnitSystem.UnitOfMeasure(value.UnitOfMeasure.Code).Convert(value.Value, unitOfMeasure);
        }
    }
}

// Stands in for DotSpatial.Serialization 1.x (not served by a registry): 033 imports the namespace and
// uses none of its members, so it holds only the attribute DotSpatial marks serialized members with.
using System;

namespace DotSpatial.Serialization
{
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field | AttributeTargets.Constructor)]
    public class SerializeAttribute : Attribute
    {
        public SerializeAttribute(string name) { Name = name; }
        public string Name { get; }
    }
}

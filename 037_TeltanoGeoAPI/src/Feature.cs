/*
 * Holds the geometry features that carry named attributes. Feature keeps the attribute list and
 * looks names up ignoring case, and Point, Line, Polygon and MultiPolygon add their shapes as
 * lists of field points. Ring is only a hole inside a Polygon, so it has no attributes of its own.
 */
using System.Collections.Generic;
using System.Linq;

namespace Teltano.GeoAPI
{
    public class Feature
    {
        public List<Attribute> Attributes { get; set; } = new List<Attribute>();

        /// <summary>
        /// The attribute of that name (ignoring case), or null.
        /// </summary>
        public Attribute GetAttribute(string name)
        {
            // When two attributes differ only in case, the first one in the list wins. A null list
            // gives null instead of throwing.
            return Attributes?.FirstOrDefault(a => string.Equals(a.Name, name, System.StringComparison.OrdinalIgnoreCase));
        }
    }

    public class Point : Feature
    {
        public FieldData.Point point { get; set; }
    }

    public class Line : Feature
    {
        public List<FieldData.Point> Points { get; set; } = new List<FieldData.Point>();
    }

    public class Ring
    {
        public List<FieldData.Point> Points { get; set; } = new List<FieldData.Point>();
    }

    public class Polygon : Feature
    {
        public List<FieldData.Point> OuterRing { get; set; } = new List<FieldData.Point>();
        /// <summary>
        /// The property is get-only, so holes are added to this list and the list is never
        /// replaced.
        /// </summary>
        public List<Ring> InnerRings { get; } = new List<Ring>();
    }

    public class MultiPolygon : Feature
    {
        public List<Polygon> Polygons { get; } = new List<Polygon>();
    }

    public class Attribute
    {
        public Attribute(string name, object value)
        {
            Name = name;
            Value = value;
        }

        public string Name { get; }
        public object Value { get; }
    }

    public static class AttributeExtensions
    {
        public static List<string> GetAttributesNames(Feature feature)
        {
            // Unlike GetAttribute, this throws when Attributes is null. Names come back in list
            // order, duplicates included.
            return feature.Attributes.Select(a => a.Name).ToList();
        }
    }
}

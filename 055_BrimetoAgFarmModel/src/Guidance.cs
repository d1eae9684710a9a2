/*
 * Defines the guidance patterns kept on a field: patterns sit in named PatternGroups, and each
 * concrete pattern produces a Spatial Line through ToLine. AB lines give their two points, and
 * curves and headlands give their stored points in order. A pivot gives a Line kept in its
 * Properties or else a generated circle.
 */
using System;
using System.Collections.Generic;
using Brimeto.Ag.FarmModel.Spatial;

namespace Brimeto.Ag.FarmModel.Guidance
{
    public enum GuidanceAlgorithm
    {
        None
    }

    /// <summary>A guidance pattern; ToLine gives the points a display or card file stores.</summary>
    public abstract class Pattern : BaseObject
    {
        protected Pattern(string key) : base(key) { }
        public string Name { get; set; }
        public DateTime? UpdatedUTC { get; set; }
        public string XREF { get; set; }
        public GuidanceAlgorithm Algorithm { get; set; }
    }

    public class PatternGroup : BaseObject
    {
        public PatternGroup(string key) : base(key) { }
        public string Name { get; set; }
        /// <summary>
        /// Patterns of different types can share one group; the Brimeto export puts AB lines and
        /// curves together.
        /// </summary>
        public IList<Pattern> Patterns { get; } = new List<Pattern>();
    }

    public class ABLine : Pattern
    {
        public ABLine(string key) : base(key) { }
        public Point A { get; set; }
        public Point B { get; set; }

        public Line ToLine()
        {
            // Always exactly two points, A then B.
            return new Line { A, B };
        }
    }

    public class Curve : Pattern
    {
        public Curve(string key) : base(key) { }
        /// <summary>
        /// Points keep the order they were added in, and ToLine uses that order.
        /// </summary>
        public IList<Point> Points { get; } = new List<Point>();

        public Line ToLine()
        {
            return new Line(Points);
        }
    }

    public class Headland : Pattern
    {
        public Headland(string key) : base(key) { }
        public IList<Point> Points { get; } = new List<Point>();

        public Line ToLine()
        {
            return new Line(Points);
        }
    }

    public class Pivot : Pattern
    {
        public Pivot(string key) : base(key) { }
        public Point Center { get; set; }
        /// <summary>Metres.</summary>
        public double Radius { get; set; }

        /// <summary>
        /// The Line kept in Properties[propertyKey] (the points the pivot was read from); without
        /// one, a closed circle of 72 points around Center at Radius.
        /// </summary>
        public Line ToLine(string propertyKey)
        {
            object stored;
            // A stored value of any other type is ignored and the circle is generated instead; a
            // null propertyKey skips the lookup.
            if (propertyKey != null && Properties.TryGetValue(propertyKey, out stored) && stored is Line)
                return (Line)stored;
            // Without a centre no geometry can be made, so null is returned.
            if (Center == null)
                return null;
            var line = new Line();
            // i runs from 0 to 72 inclusive, giving 73 points. The last one, at angle 2π, repeats
            // the first and closes the ring.
            for (int i = 0; i <= 72; i++)
            {
                double angle = 2 * Math.PI * i / 72;
                // The first offset is Radius·sin and the second Radius·cos. So i=0 gives (0,
                // Radius) and i=18 (angle π/2) gives (Radius, 0) before FromLocal places them
                // around Center.
                line.Add(SpatialUtilities.FromLocal(Radius * Math.Sin(angle), Radius * Math.Cos(angle), Center));
            }
            return line;
        }
    }
}

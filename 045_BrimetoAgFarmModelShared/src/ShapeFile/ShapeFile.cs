using System;
using System.Linq;

namespace Brimeto.Ag.FarmModel.Shared.ShapeFile
{
    #region [Enums]

    /// <summary>
    /// The values are type codes, not bit flags. For example, 11 (PointZ) is not a combination of
    /// Point and other members, so the flags suggestion is suppressed.
    /// </summary>
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1027:MarkEnumsWithFlags")]
	public enum ShapeType
	{
		/// <summary>
		/// A null shape consists of a shape type only - no other information is contained in the 
		/// main or index file for a null shape. Useful for Shapefiles that have some alphanumeric 
		/// or graphic (without any geographic relevance) attachment to each record such as a 
		/// scanned image.  This type is the default if no feature is intended to be stored for a 
		/// particular entity (useful for a point cover, particularly for things like scanned 
		/// photos or videos that occur at unevenly spaced intervals along a line).
		/// </summary>
		Null = 0,
		/// <summary>
		/// A 2d Cartesian (X,Y) coordinate.  Has to have code to reorder single-part line features 
		/// constructed from ARC/INFO into proper clockwise or counter clockwise polygon representation 
		/// (useful for editing polygons at the shape level).  The part has to be unbroken sequence of 
		/// points with no repeated nodes that represents the polygon, and contain the precise 
		/// starting (and ending) pair.  (continue if you wont automatically close polygons). 
		/// Ideally, each SHP file would record a "topology" function to specify the amount of “burp”
		/// correction necessary during reordering (“burp” is the amount of positional "slop" allowed 
		/// in ArcInfo where two nodes may not be at the exact position, but are within the 
		/// tolerance one “burp” – so that reordering can be done). 
		/// </summary>
		Point = 1,
		/// <summary>
		/// A set of vertices (X,Y) that are "connected".  Each PolyLine has the indicated number 
		/// of parts (to indicate "islands" and "lakes"); LAKES are represented by clockwise polygon 
		/// rings and ISLANDS by counter clockwise.
		/// </summary>
		PolyLine = 3,
		/// <summary>
		/// A set of vertices (X,Y) that form closed rings, each having the indicated number 
		/// of parts. Each point connects the visible part of the polygon (the "inside") to the 
		/// underlying data; only the visible portion of the polygon links database information. 
		/// Polygons lines may not self-intersect.
		/// </summary>
		Polygon = 5,
		/// <summary>
		/// A set of vertices (X,Y), with all vertices unconnected, rather than connected.  Has to 
		/// use "feature code" logic to handle simple X,Y points, rather than polygon or polyline 
		/// logic to handle multiple features.  (so bounding box doubled as single array)
		/// </summary>
		MultiPoint = 8,
		/// <summary>
		/// A three dimensional extension to ShapeType Point, including a (X,Y,Z) as well as a 
		/// measure property.  The shape type and number of vertices are stored in the main file and 
		/// index file (at the beginning). The basic record format in the main file is similar to Null 
		/// and Point except that a Z coordinate is present in the one-and-only point of the record. 
		/// Note that the content length for a PointZ record is equal to the Point record length plus 8. 
		/// A PointZ record includes all of the attribute data (database record) for the point along 
		/// with the x and y coordinates, elevation (Z) coordinate and an M coordinate. Together, the 
		/// x, y and M coordinates form a measure point. An M coordinate value is required to be 
		/// present in the PointZ record by the necessary presence of the M array, even if the value(s) 
		/// for M represent a "no data value" (defined below). Refer to shapefile documentation 
		/// for further detail on all PointZ type records.
		/// </summary>
		PointZ = 11,
		/// <summary>
		/// A polyline (3-D) consists of one or more parts. A part is a connected sequence of two or 
		/// more points. Parts may or may not be connected to one another. Parts may or may not 
		/// intersect one another. Note that dimensionless LINES do not require the m array below.  
		/// A NaN structured double-type value can be used in this environment in place of the m 
		/// value to denote “no data" or “null”.  NaN is described by the World Wide Web Consortium 
		/// (W3C) in its document titled Extensible Markup Language (XML) at: url http://www.w3.org/TR/2004/REC-xml-20040204/
		/// </summary>
		PolyLineZ = 13,
		/// <summary>
		/// A polygon (3-D) consists of a number of rings. A ring is a connected sequence of four or more points 
		/// that form a closed, non-self-intersecting loop. A polygon may contain multiple outer rings. The order of 
		/// vertices or orientation for a ring indicates which side of the ring is the interior of the polygon. The 
		/// neighborhood to the right of an observer walking along the ring in vertex order is the neighborhood inside 
		/// the polygon. Vertices of rings defining holes in polygons are in a counterclockwise direction. Vertices 
		/// for a single, ringed polygon are, therefore, always in clockwise order. The rings of a polygon are 
		/// referred to as its parts. NaN may be used in place of the m value to denote "no data" or "null".
		/// </summary>
		PolygonZ = 15,
		/// <summary>
		/// A MultiPointZ consists of a (X,Y,Z) and an associated attribute. NaN may be used in place 
		/// of the m value to denote "no data" or "null".
		/// </summary>
		MultiPointZ = 18,
		/// <summary>
		/// A PointM consists of a (X,Y), an associated attribute, and a measure value. The “no 
		/// data” value is -10E+38.
		/// </summary>
		PointM = 21,
		/// <summary>
		/// A polyline (4-D) M consists of one or more parts. A part is a connected sequence of 
		/// two or more points. Parts may or may not be connected to one another. Parts may or 
		/// may not intersect one another. Each point has an associated M value. The “no data” 
		/// M value is -10E+38.
		/// </summary>
		PolyLineM = 23,
		/// <summary>
		/// A polygon (4-D) M consists of a number of rings. A ring is a connected sequence of four 
		/// or more points that form a closed, non-self-intersecting loop. A polygon may contain 
		/// multiple outer rings. The order of vertices or orientation for a ring indicates which 
		/// side of the ring is the interior of the polygon. The neighborhood to the right of an 
		/// observer walking along the ring in vertex order is the neighborhood inside the polygon. 
		/// Vertices of rings defining holes in polygons are in a counterclockwise direction. 
		/// Vertices for a single, ringed polygon are therefore always in clockwise order. The rings 
		/// of a polygon are referred to as its parts. Each point has an associated M value. The 
		/// “no data” M value is -10E+38.
		/// </summary>
		PolygonM = 25,
		/// <summary>
		/// A MultiPointM consists of a set of points and an associated attribute and measure values.  
		/// Each point has an associated M (measure) value. The “no data” M value is -10E+38.
		/// </summary>
		MultiPointM = 28,
		/// <summary>
		/// A MultiPatch consists of a number of surface patches. Each surface patch describes a 
		/// surface. The surface patches of a MultiPatch are referred to as its parts, and the type 
		/// of part controls how the order of vertices of an MultiPatch part is interpreted.
		/// </summary>
		MultiPatch = 31,
	}

	/// <summary>
	/// Codes for the type of an attribute table field. The numbers are fixed in this enum and are
	/// not sequential. Code that reads or writes these files must match by value, not by position.
	/// </summary>
	public enum DBaseType
	{
		/// <summary>
		/// Default value.
		/// </summary>
		Unknown = 0,
		/// <summary>
		/// Unknown (0) is the default, so an unset field reads as Unknown, not Character.
		/// </summary>
		Character = 1,
		Numeric = 2,
		Logical = 4,
		Date = 5,
		Float = 6,
		/// <summary>
		/// Integer and Double leave gaps after Float (6). Any new member needs an explicit value,
		/// because an implicit one would follow the previous member's value and could collide.
		/// </summary>
		Integer = 11,
		Double = 13,
	}

	#endregion [Enums]

}

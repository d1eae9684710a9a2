/*
 * Parses degree-minute-second text into decimal degrees and converts coordinates between
 * coordinate systems given as EPSG codes, with an optional Proj4 string for the source system,
 * through DotSpatial. Most public methods first check the "GEOAPI" license feature and return null
 * on failure (0.0 for the DMS parser). Higher-level overloads for fields, featuresets, point lists
 * and single points turn their geometry into coordinate lists. They pass those down to the two
 * methods that fill a flat interleaved XY array for DotSpatial, then wrap the results back. Input
 * that is skipped or fails to convert comes back as the same instance. The Featureset and Field
 * overloads change their input objects in place.
 */
using DotSpatial.Projections;
using NetTopologySuite.Geometries;
using Teltano.FieldData;
using Teltano.Licensing;
using Teltano.Utils;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Teltano.GeoAPI
{
  public static class CS_Convertion
  {
    /// <summary>
    /// Converts coordinate from DMS format to decimal
    /// </summary>
    /// <param name="dmsCoord">Coordinate value / single axis (e.g. 23°19'37\"S) (e.g. 046°43'11\"W)</param>
    /// <returns>Decimal value for informed coordinate</returns>
    public static double DMS2Decimal ( string dmsCoord )
    {
      // Every rejected input returns this 0.0, so a caller can't tell a rejection from a real zero
      // coordinate.
      double result = 0.0;

      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return result;
      }

      // All three markers (degree sign, apostrophe and double quote) must appear somewhere in the
      // text, or nothing is parsed.
      if ( !dmsCoord.Contains ( "°" ) || !dmsCoord.Contains ( "\'" ) || !dmsCoord.Contains ( "\"" ) )
      {
        return result;
      }

      dmsCoord = dmsCoord.Trim ( '\"' );

      // Exactly four space-separated tokens are required: degrees, minutes, seconds and
      // hemisphere, as in "23° 19' 37\" S". Text without the separating spaces splits into fewer
      // tokens and returns 0.0.
      string [ ] coord = dmsCoord.Split ( ' ' );

      if ( coord.Length != 4 )
      {
        return result;
      }

      double deg = Convert.ToDouble ( coord [ 0 ].Trim ( '°' ), System.Globalization.CultureInfo.InvariantCulture );
      double minutes = Convert.ToDouble ( coord [ 1 ].Trim ( '\'' ), System.Globalization.CultureInfo.InvariantCulture );
      double seconds = Convert.ToDouble ( coord [ 2 ].Trim ( '\"' ), System.Globalization.CultureInfo.InvariantCulture );

      string hemisphere = coord [ 3 ];

      // Worked example: 23° 19' 37" gives 23 + 19/60 + 37/3600 = 23 + 0.316667 + 0.010278 =
      // 23.326944.
      result = deg + ( (minutes / 60) + (seconds / 3600) );

      // The hemisphere is compared case-insensitively. S or W negates the value, so the example
      // above becomes -23.326944, while N, E or any other token leaves it positive.
      if ( hemisphere.ToUpper ( ) == "S" || hemisphere.ToUpper ( ) == "W" )
      {
        result *= -1;
      }

      return result;

    }

    /// <summary>
    /// Each inner list holds x, y and optionally z. Only x and y go through the projection, and z
    /// values are copied across unchanged.
    /// </summary>
    public static List<List<double>> Reproject ( this List<List<double>> LCoords, int CSIn, int CSOut, string Proj4Str = null )
    {
      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return null;
      }

      List<List<double>> result = LCoords;

      // An empty list, a non-positive code or identical source and target codes return the input
      // list itself.
      if ( LCoords.Count < 1 || CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return result;
      }

      // Valida se pontos que estão CSIn estão em Geog para evitar exceção.
      if ( CSIn == 4326 )
      {
        if ( !FieldData.CoordinateSystemConversion.IsLatLong ( LCoords [ 0 ] [ 0 ], LCoords [ 0 ] [ 1 ] ) )
        {
          return result;
        }
      }
      else if ( CSOut == 4326 )
      {
        // When the target is 4326, a first point that already looks like lat/long is treated as
        // converted and the list is returned as is. Both checks look only at the first point.
        if ( FieldData.CoordinateSystemConversion.IsLatLong ( LCoords [ 0 ] [ 0 ], LCoords [ 0 ] [ 1 ] ) )
        {
          return result;
        }
      }

      // Interleaved layout x0, y0, x1, y1, ... For example, two points (500000, 7400000) and
      // (500100, 7400100) give [500000, 7400000, 500100, 7400100].
      var srcXY = new double [ LCoords.Count * 2 ];
      double [ ] srcZ = null;
      bool hasZ = false;

      // The first item decides whether z is present. If it has three values, every later item must
      // have a third value too, or item[2] throws outside the try block.
      if ( LCoords [ 0 ].Count == 3 )
      {
        hasZ = true;
        srcZ = new double [ LCoords.Count ];
      }

      int i = 0, j = 0;
      foreach ( var item in LCoords )
      {
        srcXY [ i ] = item [ 0 ];
        srcXY [ i + 1 ] = item [ 1 ];
        if ( hasZ )
        {
          srcZ [ j ] = item [ 2 ];
        }
        i += 2;
        j += 1;
      }

      ProjectionInfo csi;

      // A non-empty Proj4 string replaces CSIn as the source definition. CSIn is still used in the
      // early-return and 4326 checks above.
      if ( !string.IsNullOrEmpty ( Proj4Str ) )
      {
        csi = ProjectionInfo.FromProj4String ( Proj4Str );
      }
      else
      {
        csi = ProjectionInfo.FromEpsgCode ( CSIn );
      }

      ProjectionInfo cso = ProjectionInfo.FromEpsgCode ( CSOut );

      try
      {
        // ReprojectPoints overwrites srcXY in place. The z argument is null, so heights are not
        // transformed, and the last two arguments are start index 0 and the point count.
        DotSpatial.Projections.Reproject.ReprojectPoints ( srcXY, null, csi, cso, 0, LCoords.Count );

        // Output is built only when the first X isn't NaN and has changed. Otherwise, and on any
        // exception swallowed by the empty catch, the original list instance is returned.
        if ( !double.IsNaN ( srcXY [ 0 ] ) && srcXY [ 0 ] != LCoords [ 0 ] [ 0 ] )
        {
          result = new List<List<double>> ( );

          j = 0;
          // i walks the interleaved array two values at a time, while j counts points to pick the
          // matching z value.
          for ( i = 0; i < srcXY.Length; i += 2 )
          {
            if ( hasZ )
            {
              result.Add ( new List<double> { srcXY [ i ], srcXY [ i + 1 ], srcZ [ j ] } );
            }
            else
            {
              result.Add ( new List<double> { srcXY [ i ], srcXY [ i + 1 ] } );
            }
            j += 1;
          }
        }
      }
      catch
      {
      }

      return result;
    }

    public static List<double> Reproject ( this List<double> Coord, int CSIn, int CSOut, string Proj4Str = null )
    {
      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return null;
      }

      List<double> result = Coord;

      if ( Coord.Count < 2 || CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return result;
      }

      // Proj4Str is passed on, so when given it replaces CSIn as the source system.
      List<List<double>> resList = Reproject ( new List<List<double>> { Coord }, CSIn, CSOut, Proj4Str );

      // The element is either Coord itself, when no conversion happened, or a new list.
      result = resList [ 0 ];

      return result;
    }

    /// <summary>
    /// There is no license check here. Each inner call does its own, so a failed check leaves null
    /// entries in the new outer list.
    /// </summary>
    public static List<List<FieldData.Point>> Reproject ( this List<List<FieldData.Point>> LLPoints, int CSIn, int CSOut, string Proj4Str = null )
    {
      List<List<FieldData.Point>> result = LLPoints;

      if ( LLPoints == null || LLPoints?.Count == 0 || CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return result;
      }

      result = new List<List<FieldData.Point>> ( );

      foreach ( List<FieldData.Point> item in LLPoints )
      {
        result.Add ( Reproject ( item, CSIn, CSOut, Proj4Str ) );
      }

      return result;
    }

    /// <summary>
    /// Calls with three arguments bind to this overload, because C# prefers a candidate that needs
    /// no default value filled in. It forwards with no Proj4 string.
    /// </summary>
    public static List<FieldData.Point> Reproject ( this List<FieldData.Point> LPoints, int CSIn, int CSOut )
    {
      return Reproject ( LPoints, CSIn, CSOut, null );
    }

    public static List<FieldData.Point> Reproject ( this List<FieldData.Point> LPoints, int CSIn, int CSOut, string Proj4Str = null )
    {
      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return null;
      }

      List<FieldData.Point> result = LPoints;

      if ( LPoints.Count < 1 || CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return result;
      }

      var hasZ = false;

      // Only the first point's Z decides. When it is set, every point's Z is cast to double, and a
      // later point with a null Z makes the cast throw.
      if ( LPoints[0].Z != null )
      {
        hasZ = true;
      }

      List<List<double>> resCoords = new List<List<double>> ( );

      foreach ( FieldData.Point item in LPoints )
      {
        if ( hasZ )
        {
          resCoords.Add ( new List<double> { item.X, item.Y, (double)item.Z } );
        }
        else
        {
          resCoords.Add ( new List<double> { item.X, item.Y } );
        }
      }

      List<List<double>> resList = Reproject ( resCoords, CSIn, CSOut, Proj4Str );

      // This is a reference comparison. The coordinate-list overload returns the very same inner
      // list when it did not convert, and in that case the original point list is returned.
      if ( resList [ 0 ] != resCoords [ 0 ] )
      {
        result = new List<FieldData.Point> ( );

        foreach ( List<double> item in resList )
        {
          if ( hasZ )
          {
            result.Add ( new FieldData.Point ( item [ 0 ], item [ 1 ], item [ 2 ] ) );
          }
          else
          {
            result.Add ( new FieldData.Point ( item [ 0 ], item [ 1 ] ) );
          }
        }
      }

      return result;
    }

    public static FieldData.Point Reproject ( this FieldData.Point Point, int CSIn, int CSOut )
    {
      return Reproject ( Point, CSIn, CSOut, null );
    }

    public static FieldData.Point Reproject ( this FieldData.Point Point, int CSIn, int CSOut, string Proj4Str = null )
    {
      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return null;
      }

      FieldData.Point result = Point;

      if ( Point == null || CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return result;
      }

      // pointResp[0] is the original Point when nothing was converted, or a new Point otherwise.
      var pointResp = Reproject ( new List<FieldData.Point> { Point }, CSIn, CSOut, Proj4Str );
      result = pointResp [ 0 ];

      return result;
    }

    /// <summary>
    /// Not an extension method, and there is no Proj4 option. Only X and Y are projected, and the
    /// coordinates built on success are two-dimensional.
    /// </summary>
    public static List<Coordinate> Reproject ( List<Coordinate> LCoords, int CSIn, int CSOut )
    {
      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return null;
      }

      List<Coordinate> result = LCoords;

      if ( LCoords == null || LCoords?.Count == 0 || CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return result;
      }

      // Valida se pontos que estão CSIn estão em Geog para evitar exceção.
      if ( CSIn == 4326 )
      {
        if ( !FieldData.CoordinateSystemConversion.IsLatLong ( LCoords [ 0 ] [ 0 ], LCoords [ 0 ] [ 1 ] ) )
        {
          return result;
        }
      }
      else if ( CSOut == 4326 )
      {
        if ( FieldData.CoordinateSystemConversion.IsLatLong ( LCoords [ 0 ] [ 0 ], LCoords [ 0 ] [ 1 ] ) )
        {
          return result;
        }
      }

      double [ ] srcXY = new double [ LCoords.Count * 2 ];
      int i = 0;
      foreach ( Coordinate item in LCoords )
      {
        srcXY [ i ] = item.X;
        srcXY [ i + 1 ] = item.Y;
        i += 2;
      }

      ProjectionInfo cs1 = ProjectionInfo.FromEpsgCode ( CSIn );
      ProjectionInfo cs2 = ProjectionInfo.FromEpsgCode ( CSOut );

      try
      {

        DotSpatial.Projections.Reproject.ReprojectPoints ( srcXY, null, cs1, cs2, 0, LCoords.Count );

        // Unlike the double-list version, there is no NaN check. Success is judged only by the
        // first X having changed.
        if ( srcXY [ 0 ] != LCoords [ 0 ].X )
        {
          result = new List<Coordinate> ( );
          for ( i = 0; i < srcXY.Length; i += 2 )
          {
            result.Add ( new Coordinate ( srcXY [ i ], srcXY [ i + 1 ] ) );
          }
        }
      }
      catch
      {
      }

      return result;
    }

    /// <summary>
    /// Each inner list is projected on its own call, so each one gets its own 4326 check and its
    /// own success test.
    /// </summary>
    public static List<List<Coordinate>> Reproject ( List<List<Coordinate>> LCoords, int CSIn, int CSOut )
    {
      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return null;
      }

      List<List<Coordinate>> result = LCoords;

      if ( LCoords == null || LCoords?.Count == 0 || CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return result;
      }

      result = new List<List<Coordinate>> ( );

      foreach ( List<Coordinate> item in LCoords )
      {
        result.Add ( Reproject ( item, CSIn, CSOut ) );
      }

      return result;
    }

    /// <summary>
    /// Features are changed in place and fsRes is FS itself. The EPSG set below therefore lands on
    /// the caller's featureset, and the same instance is returned.
    /// </summary>
    public static Featureset Reproject ( this Featureset FS, int CSIn, int CSOut, string Proj4Str = null )
    {
      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return null;
      }

      if ( FS.Features.Count == 0 || CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return FS;
      }

      FieldData.Point pntCheck = null;
      Featureset fsRes = FS;

      switch ( FS.GeometryType )
      {
      case GeometryType.Point:

        // Features are cast to the element type that matches GeometryType, so a mismatched feature
        // throws InvalidCastException.
        foreach ( Point feature in FS.Features )
        {
          // pntCheck keeps the first feature's position from before conversion. It is the only
          // sample used to decide the resulting EPSG code.
          if ( pntCheck == null )
          {
            pntCheck = new FieldData.Point ( FS.Features[0].point.X, FS.Features[0].point.Y );
          }
          feature.point = Reproject ( feature.point , CSIn, CSOut, Proj4Str );
        }

        Point firstPoint = FS.Features[0];

        // If the first point is unchanged, the featureset keeps CSIn. For example, a point
        // (500000, 7400000) that becomes a lon/lat pair differs, so EPSG is set to CSOut.
        if ( pntCheck.X == firstPoint.point.X && pntCheck.Y == firstPoint.point.Y )
        {
          fsRes.EPSG = CSIn;
        }
        else
        {
          fsRes.EPSG = CSOut;
        }

        break;

      case GeometryType.Line:

        foreach ( Line feature in FS.Features )
        {
          if ( pntCheck == null )
          {
            pntCheck = new FieldData.Point ( feature.Points[0].X, feature.Points[0].Y );
          }
          feature.Points = Reproject ( feature.Points, CSIn, CSOut, Proj4Str );
        }

        Line firstLine = FS.Features[0];

        if ( pntCheck.X == firstLine.Points[0].X && pntCheck.Y == firstLine.Points[0].Y )
        {
          fsRes.EPSG = CSIn;
        }
        else
        {
          fsRes.EPSG = CSOut;
        }

        break;

      case GeometryType.Polygon:

        foreach ( Polygon feature in FS.Features )
        {
          if ( pntCheck == null )
          {
            pntCheck = new FieldData.Point ( feature.OuterRing[0].X, feature.OuterRing[0].Y );
          }
          feature.OuterRing = Reproject ( feature.OuterRing, CSIn, CSOut, Proj4Str );
          // Inner rings go through separate calls, so each ring can independently succeed or stay
          // unconverted.
          foreach ( Ring innerRing in feature.InnerRings )
          {
            innerRing.Points = Reproject ( innerRing.Points, CSIn, CSOut, Proj4Str );
          }
        }

        Polygon firstPolygon = FS.Features[0];

        if ( pntCheck.X == firstPolygon.OuterRing[0].X && pntCheck.Y == firstPolygon.OuterRing[0].Y )
        {
          fsRes.EPSG = CSIn;
        }
        else
        {
          fsRes.EPSG = CSOut;
        }

        break;

      case GeometryType.MultiPolygon:

        foreach ( MultiPolygon feature in FS.Features )
        {
          foreach ( Polygon polygon in feature.Polygons )
          {
            if ( pntCheck == null )
            {
              // For multipolygons, the sample is the outer ring's first point of the first polygon
              // in the first feature.
              pntCheck = new FieldData.Point ( polygon.OuterRing[0].X, polygon.OuterRing[0].Y );
            }
            polygon.OuterRing = Reproject ( polygon.OuterRing, CSIn, CSOut, Proj4Str );
            foreach ( Ring innerRing in polygon.InnerRings )
            {
              innerRing.Points = Reproject ( innerRing.Points, CSIn, CSOut, Proj4Str );
            }
          }
        }

        MultiPolygon firstMultiPolygon = FS.Features[0];
        Polygon poly = firstMultiPolygon.Polygons[0];

        if ( pntCheck.X == poly.OuterRing[0].X && pntCheck.Y == poly.OuterRing[0].Y )
        {
          fsRes.EPSG = CSIn;
        }
        else
        {
          fsRes.EPSG = CSOut;
        }

        break;

      }

      return fsRes;
    }

    /// <summary>
    /// The returned list is new, but its Featureset objects are the same instances, changed in
    /// place.
    /// </summary>
    public static List<Featureset> Reproject ( this List<Featureset> LFS, int CSIn, int CSOut, string Proj4Str = null )
    {
      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return null;
      }

      if ( CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return LFS;
      }

      List<Featureset> result = new List<Featureset> ( );

      foreach ( Featureset fs in LFS )
      {
        result.Add ( fs.Reproject ( CSIn, CSOut, Proj4Str ) );
      }

      return result;
    }

    /// <summary>
    /// Every geometry collection of the field is replaced in place using the overloads without a
    /// Proj4 string, and the same Field object is returned.
    /// </summary>
    public static Field Reproject ( this Field field, int CSIn, int CSOut )
    {
      if ( !Licensing.ValidateFeature ( "GEOAPI" ) )
      {
        return null;
      }

      if ( CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return field;
      }

      foreach ( Boundary boundary in field.Boundaries )
      {
        boundary.Points = boundary.Points.Reproject ( CSIn, CSOut );
      }

      foreach ( Headland headland in field.Headlands )
      {
        headland.Points = headland.Points.Reproject ( CSIn, CSOut );
      }

      foreach ( ABCurve curve in field.ABCurves )
      {
        curve.Points = curve.Points.Reproject ( CSIn, CSOut );
      }

      foreach ( ABLine aBLine in field.ABLines )
      {
        // The two ends of an AB line are projected separately through the single-point overload.
        aBLine.A = aBLine.A.Reproject ( CSIn, CSOut );
        aBLine.B = aBLine.B.Reproject ( CSIn, CSOut );
      }

      foreach ( AdaptiveCurve adaptiveCurve in field.Adaptives )
      {
        adaptiveCurve.Points = adaptiveCurve.Points.Reproject ( CSIn, CSOut );
      }

      foreach ( Flag flag in field.Flags )
      {
        flag.Point = flag.Point.Reproject ( CSIn, CSOut );
      }

      return field;
    }

    /// <summary>
    /// There is no license check here. A failed check inside each Field overload adds null to the
    /// result instead.
    /// </summary>
    public static List<Field> Reproject ( this List<Field> LFields, int CSIn, int CSOut )
    {
      if ( CSIn < 1 || CSOut < 1 || CSIn == CSOut )
      {
        return LFields;
      }

      List<Field> result = new List<Field> ( );

      foreach ( Field field in LFields )
      {
        result.Add ( field.Reproject ( CSIn, CSOut ) );
      }

      return result;
    }

  }
}

using Teltano.FieldData;
using Point = AgGateway.ADAPT.ApplicationDataModel.Shapes.Point;

namespace READADAPT_CS
{
    public static class PointExtension
    {
        /// <summary>The ADAPT point (longitude X, latitude Y) in UTM metres; Z is kept.</summary>
        public static Point ToUtm(this Point point)
        {
            var utm = CoordinateSystemConversion.ToUtm(point.Y, point.X);
            return new Point { X = utm.X, Y = utm.Y, Z = point.Z };
        }
    }
}

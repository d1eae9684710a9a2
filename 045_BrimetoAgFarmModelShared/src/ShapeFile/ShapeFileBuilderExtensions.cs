/*
 * Big-endian integer helpers for the shapefile header and record fields, which BinaryWriter's own
 * little-endian Write cannot produce.
 */
using System.IO;

namespace Brimeto.Ag.FarmModel.Shared.ShapeFile
{
    public static class ShapeFileBuilderExtensions
    {
        /// <summary>
        /// Most significant byte first: 9994 becomes 00 00 27 0A.
        /// </summary>
        public static void SetBigEndian(this byte[] buffer, int offset, int value)
        {
            buffer[offset + 0] = (byte)(value >> 24);
            buffer[offset + 1] = (byte)(value >> 16);
            buffer[offset + 2] = (byte)(value >> 8);
            buffer[offset + 3] = (byte)(value >> 0);
        }

        public static void WriteBigEndian(this BinaryWriter writer, int value)
        {
            var valueBuffer = new byte[4];
            valueBuffer.SetBigEndian(0, value);
            writer.Write(valueBuffer, 0, 4);
        }
    }
}

// Images of the AgEngine distribution's resources (AGENGINE_DISTRIBUTION.Properties.Resources). The pictures are not in
// the repository: each is a blank placeholder.
using System.Drawing;

namespace AGENGINE_DISTRIBUTION.Properties
{
    internal static class Resources
    {
        static Bitmap Blank(int w, int h) { var b = new Bitmap(w, h); using (var g = Graphics.FromImage(b)) g.Clear(Color.White); return b; }
        internal static Bitmap LINHAS21 => Blank(64, 64);
        internal static Bitmap LINHAS12 => Blank(64, 64);
        internal static Bitmap GRID => Blank(128, 128);
        internal static Bitmap MAPGRID => Blank(128, 128);
    }
}

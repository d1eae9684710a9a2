// Stand-in for Autodesk.AutoCAD.Colors and Autodesk.AutoCAD.Internal of the AutoCAD host.
using System;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.Colors
{
    public enum ColorMethod { ByLayer = 192, ByBlock = 193, ByColor = 194, ByAci = 195, None = 200 }

    public class Color
    {
        public ColorMethod ColorMethod { get; }
        public short ColorIndex { get; }
        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }
        Color(ColorMethod m, short aci, byte r, byte g, byte b) { ColorMethod = m; ColorIndex = aci; Red = r; Green = g; Blue = b; }

        public static Color FromRgb(byte r, byte g, byte b) => new Color(ColorMethod.ByColor, -1, r, g, b);
        public static Color FromColorIndex(ColorMethod m, short index)
        {
            if (m == ColorMethod.ByLayer || index == 256) return new Color(ColorMethod.ByLayer, 256, 255, 255, 255);
            if (m == ColorMethod.ByBlock || index == 0) return new Color(ColorMethod.ByBlock, 0, 0, 0, 0);
            int argb = EntityColor.LookUpRgb((byte)index);
            return new Color(ColorMethod.ByAci, index, (byte)(argb >> 16), (byte)(argb >> 8), (byte)argb);
        }
        public string ColorNameForDisplay => ColorMethod == ColorMethod.ByLayer ? "BYLAYER" : ColorMethod == ColorMethod.ByBlock ? "BYBLOCK"
            : ColorMethod == ColorMethod.ByAci ? ColorIndex.ToString() : Red + "," + Green + "," + Blue;
        public override string ToString() => ColorNameForDisplay;
        // "aci:N", "rgb:r,g,b", "bylayer" (drawing-file form)
        internal string Save() => ColorMethod == ColorMethod.ByColor ? "rgb:" + Red + "," + Green + "," + Blue : "aci:" + ColorIndex;
        internal static Color Load(string s)
        {
            if (string.IsNullOrEmpty(s)) return FromColorIndex(ColorMethod.ByLayer, 256);
            if (s.StartsWith("rgb:")) { var p = s.Substring(4).Split(','); return FromRgb(byte.Parse(p[0]), byte.Parse(p[1]), byte.Parse(p[2])); }
            return FromColorIndex(ColorMethod.ByAci, short.Parse(s.Substring(4)));
        }
    }

    public class Transparency
    {
        public byte Alpha { get; }
        public Transparency(byte alpha) { Alpha = alpha; }
    }

    public class EntityColor
    {
        // AutoCAD Color Index → RGB (the standard ACI palette: 1-9 named colours, 10-249 hue/shade wheel, 250-255 greys).
        public static int LookUpRgb(byte aci)
        {
            int r, g, b;
            switch (aci)
            {
                case 0: r = g = b = 0; break;
                case 1: r = 255; g = 0; b = 0; break;
                case 2: r = 255; g = 255; b = 0; break;
                case 3: r = 0; g = 255; b = 0; break;
                case 4: r = 0; g = 255; b = 255; break;
                case 5: r = 0; g = 0; b = 255; break;
                case 6: r = 255; g = 0; b = 255; break;
                case 7: r = g = b = 255; break;
                case 8: r = g = b = 128; break;
                case 9: r = g = b = 192; break;
                default:
                    if (aci >= 250) { int v = new[] { 51, 91, 132, 173, 214, 255 }[aci - 250]; r = g = b = v; break; }
                    int hue = (aci - 10) / 10, shade = (aci - 10) % 10;
                    double h = hue * 15.0, val = new[] { 1.0, 1.0, 0.8, 0.8, 0.6, 0.6, 0.5, 0.5, 0.3, 0.3 }[shade];
                    double sat = shade % 2 == 0 ? 1.0 : 0.5;
                    double c = val * sat, x = c * (1 - Math.Abs(h / 60 % 2 - 1)), m0 = val - c;
                    double rr, gg, bb;
                    if (h < 60) { rr = c; gg = x; bb = 0; } else if (h < 120) { rr = x; gg = c; bb = 0; } else if (h < 180) { rr = 0; gg = c; bb = x; }
                    else if (h < 240) { rr = 0; gg = x; bb = c; } else if (h < 300) { rr = x; gg = 0; bb = c; } else { rr = c; gg = 0; bb = x; }
                    r = (int)Math.Round((rr + m0) * 255); g = (int)Math.Round((gg + m0) * 255); b = (int)Math.Round((bb + m0) * 255);
                    break;
            }
            return unchecked((int)0xFF000000) | (r << 16) | (g << 8) | b;
        }
    }
}

namespace Autodesk.AutoCAD.Internal
{
    public static class Utils
    {
        // Last entity appended to the current space of the active drawing.
        public static ObjectId EntLast() => Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database.LastEntity;
        /// <summary>
        /// Does nothing in this stub, whereas AutoCAD moves keyboard focus to the drawing window.
        /// </summary>
        public static void SetFocusToDwgView() { }
    }
}

namespace Autodesk.AutoCAD.Windows { internal class NamespaceHolder { } }
namespace Autodesk.AutoCAD.DatabaseServices.Filters { internal class NamespaceHolder { } }
namespace Autodesk.Civil.Base { internal class NamespaceHolder { } }
namespace Autodesk.Civil.Settings { internal class NamespaceHolder { } }

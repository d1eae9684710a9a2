using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace AGE
{
    /// <summary>Answer of the FURROWS dialog (RETURN 0 cancel, 1 guide lines, 2 crop rows only, 3 headland lines).</summary>
    public class FURROWS_RET
    {
        public int CropQtdLin;
        public double CropSpc;
        public bool CropIncluded;
        public double FurrowsSpc;
        public double MinVertSpc;
        public bool Round;
        public int HeadLandsQtdLin;
        public int RETURN;
    }

    /// <summary>Answer of the GRID dialog: cell side D (m), area A (ha), OQDES "0" grid, "1" centres, "2" both.</summary>
    public class GRID_RET
    {
        public double D;
        public double A;
        public string OQDES;
        public int RETURN;
    }

    /// <summary>Answer of the MAPGRID dialog: X and Y spacing and label height.</summary>
    public class MAPGRID_RET
    {
        public double DX;
        public double DY;
        public double HT;
        public int RETURN;
    }

    /// <summary>Answer of the LEGENDA dialog: 1 insert, 0 exit, -1 back.</summary>
    public class LEGENDA_RET
    {
        public int RETURN;
    }

    /// <summary>One class of a thematic map: its label (class code), item and vertex counts and colour.</summary>
    public class THEME_ITEM
    {
        public string Label;
        public double Items;
        public double Vertices;
        public System.Drawing.Color COR;
    }

    /// <summary>Coordinate system chosen by AGENGINE.AGE_CSYS_AUTO.</summary>
    public class COORDINATES
    {
        public static string AE_EPSG_CODE = "";
    }

    /// <summary>
    /// Core of the AgEngine plug-in: its settings (AGE_GETKEY/AGE_SETKEY), line presets and the answers of its dialogs.
    /// </summary>
    public static class AGENGINE
    {
        static readonly CultureInfo INVARIANT = CultureInfo.InvariantCulture;

        /// <summary>Settings file: one "KEY=value" a line.</summary>
        public static string KEYFILE = @"C:\Teltano\AGENGINE\config\AGE_KEYS.txt";
        /// <summary>Folder of the line presets (*.lin), the same as the FURROWS fallback file default.lin.</summary>
        public static string LINDIR = @"c:\norvale\agengine\config\lin";

        /// <summary>Classes of the thematic map the LEGENDA dialog shows.</summary>
        public static class FAIXAS_TEMATICAS
        {
            public static List<THEME_ITEM> THEMEDATA = new List<THEME_ITEM>();
        }

        public static FURROWS_RET _furrowsRet;
        public static GRID_RET _gridRet;
        public static MAPGRID_RET _mapgridRet;
        public static LEGENDA_RET _legendaRet;

        /// <summary>Areas the user's account may export to; null until fetched.</summary>
        public static List<string> AGE_ALLOWED_LIMITS;

        /// <summary>The path with the separators of the system it runs on.</summary>
        static string P(string path)
        {
            return path.Replace('\\', Path.DirectorySeparatorChar);
        }

        static Dictionary<string, string> ReadKeys()
        {
            var d = new Dictionary<string, string>();
            if (File.Exists(P(KEYFILE)))
                foreach (string l in File.ReadAllLines(P(KEYFILE)))
                {
                    int i = l.IndexOf('=');
                    if (i > 0) d[l.Substring(0, i)] = l.Substring(i + 1);
                }
            return d;
        }

        public static string AGE_GETKEY(string key, string dflt)
        {
            string v;
            return ReadKeys().TryGetValue(key, out v) ? v : dflt;
        }

        public static void AGE_SETKEY(string key, string value)
        {
            var d = ReadKeys();
            d[key] = value;
            Directory.CreateDirectory(Path.GetDirectoryName(P(KEYFILE)));
            File.WriteAllLines(P(KEYFILE), d.Select(kv => kv.Key + "=" + kv.Value));
        }

        // Preset line: rbG;rbGC;rbC;spacing;rows;cropSpc;passes;vertSpc;vertFlag;round (as FURROWS reads default.lin).
        static string PresetLine(RadioButton rbG, RadioButton rbGC, RadioButton rbC, NumericUpDown nrEspCurvas, NumericUpDown nrLinhas, NumericUpDown nrEspac, NumericUpDown nrPassadas, NumericUpDown nrVertices, CheckBox chkVertices, CheckBox chkRound)
        {
            return string.Join(";", new[] { rbG.Checked ? "1" : "0", rbGC.Checked ? "1" : "0", rbC.Checked ? "1" : "0",
                nrEspCurvas.Value.ToString("0.0000", INVARIANT), nrLinhas.Value.ToString("0", INVARIANT), nrEspac.Value.ToString("0.0000", INVARIANT),
                nrPassadas.Value.ToString("0", INVARIANT), nrVertices.Value.ToString("0.00", INVARIANT), chkVertices.Checked ? "1" : "0", chkRound.Checked ? "1" : "0" });
        }

        static void ApplyPreset(string line, RadioButton rbG, RadioButton rbGC, RadioButton rbC, NumericUpDown nrEspCurvas, NumericUpDown nrLinhas, NumericUpDown nrEspac, NumericUpDown nrPassadas, NumericUpDown nrVertices, CheckBox chkVertices, CheckBox chkRound)
        {
            string[] f = line.Split(';');
            rbG.Checked = f[0] == "1"; rbGC.Checked = f[1] == "1"; rbC.Checked = f[2] == "1";
            nrEspCurvas.Value = Convert.ToDecimal(f[3], INVARIANT);
            nrLinhas.Value = Convert.ToDecimal(f[4], INVARIANT);
            nrEspac.Value = Convert.ToDecimal(f[5], INVARIANT);
            nrPassadas.Value = Convert.ToDecimal(f[6], INVARIANT);
            nrVertices.Value = Convert.ToDecimal(f[7], INVARIANT);
            chkVertices.Checked = f[8] == "1";
            if (f.Length >= 10) chkRound.Checked = f[9] == "1";
        }

        /// <summary>Asks for a preset file name and writes the dialog's values to it.</summary>
        public static void AE_SAVE_LINES(RadioButton rbG, RadioButton rbGC, RadioButton rbC, NumericUpDown nrEspCurvas, NumericUpDown nrLinhas, NumericUpDown nrEspac, NumericUpDown nrPassadas, NumericUpDown nrVertices, CheckBox chkVertices, CheckBox chkRound)
        {
            Directory.CreateDirectory(P(LINDIR));
            using (var d = new SaveFileDialog { InitialDirectory = P(LINDIR), Filter = "*.lin|*.lin", DefaultExt = "lin" })
            {
                if (d.ShowDialog() != DialogResult.OK) return;
                File.WriteAllText(d.FileName, PresetLine(rbG, rbGC, rbC, nrEspCurvas, nrLinhas, nrEspac, nrPassadas, nrVertices, chkVertices, chkRound) + Environment.NewLine);
            }
        }

        /// <summary>Asks for a preset file and puts its values in the dialog.</summary>
        public static void AE_LOAD_LINES(RadioButton rbG, RadioButton rbGC, RadioButton rbC, NumericUpDown nrEspCurvas, NumericUpDown nrLinhas, NumericUpDown nrEspac, NumericUpDown nrPassadas, NumericUpDown nrVertices, CheckBox chkVertices, CheckBox chkRound)
        {
            using (var d = new OpenFileDialog { InitialDirectory = P(LINDIR), Filter = "*.lin|*.lin" })
            {
                if (d.ShowDialog() != DialogResult.OK) return;
                ApplyPreset(File.ReadAllLines(d.FileName)[0], rbG, rbGC, rbC, nrEspCurvas, nrLinhas, nrEspac, nrPassadas, nrVertices, chkVertices, chkRound);
            }
        }

        /// <summary>Makes the dialog's values the default preset (default.lin).</summary>
        public static void AE_DEFAULT_LINES(RadioButton rbG, RadioButton rbGC, RadioButton rbC, NumericUpDown nrEspCurvas, NumericUpDown nrLinhas, NumericUpDown nrEspac, NumericUpDown nrPassadas, NumericUpDown nrVertices, CheckBox chkVertices, CheckBox chkRound)
        {
            Directory.CreateDirectory(P(LINDIR));
            File.WriteAllText(Path.Combine(P(LINDIR), "default.lin"), PresetLine(rbG, rbGC, rbC, nrEspCurvas, nrLinhas, nrEspac, nrPassadas, nrVertices, chkVertices, chkRound) + Environment.NewLine);
        }

        /// <summary>
        /// Picks the projected system for a WGS84 position: the UTM zone of the longitude, north or south of the equator
        /// (EPSG 326zz / 327zz), put in COORDINATES.AE_EPSG_CODE. False for a position outside latitude/longitude range.
        /// </summary>
        public static bool AGE_CSYS_AUTO(double lat, double lon)
        {
            if (double.IsNaN(lat) || double.IsNaN(lon) || lat < -80 || lat > 84 || lon < -180 || lon > 180) return false;
            int zone = Math.Min(60, (int)Math.Floor((lon + 180) / 6) + 1);
            COORDINATES.AE_EPSG_CODE = ((lat < 0 ? 32700 : 32600) + zone).ToString(INVARIANT);
            return true;
        }
    }
}

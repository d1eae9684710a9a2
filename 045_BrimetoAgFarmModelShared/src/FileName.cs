/*
 * Builds output file paths from a work order. A name template's tokens are filled with the client,
 * farm, field, crop zone and pass names and the first channel that has a product. Spaces are
 * removed and characters unfit for file names become underscores. A numbered suffix is then added
 * until the path names no existing file.
 */
using System;
using System.IO;
using System.Linq;

namespace Brimeto.Ag.FarmModel.Shared
{
    public static class FileName
    {
        public const string DefaultTemplate = "{client}_{farm}_{field}_{cropzone}";

        public static string ApplyTemplate(WorkOrder workOrder, string path, string template, string ext = "shp")
        {
            // A blank or whitespace template falls back to DefaultTemplate, which has no {pass} or
            // {material} token.
            var t = !string.IsNullOrWhiteSpace(template) ? template : DefaultTemplate;
            // A missing field, farm or client makes the value null, and Replace with null removes
            // the token.
            t = t.Replace("{client}", workOrder.Field?.Farm?.Client?.Name);
            t = t.Replace("{farm}", workOrder.Field?.Farm?.Name);
            t = t.Replace("{field}", workOrder.Field?.Name);
            t = t.Replace("{cropzone}", workOrder.RxMap.CropZoneName);
            t = t.Replace("{pass}", workOrder.RxMap.Name);
            t = t.Replace("{material}", workOrder.RxMap.Channels.FirstOrDefault(c => c.Product != null)?.Name);
            t = RemoveSpecialChars(t);

            return MakeUniqueFileName(path, t, ext);
        }

        /// <summary>
        /// If a.shp exists, the loop tries a(1).shp, then a(2).shp and so on. Leading dots are
        /// trimmed, so ".shp" and "shp" give the same result.
        /// </summary>
        public static string MakeUniqueFileName(string path, string name, string ext)
        {
            ext = ext.TrimStart(new[] {'.'});
            var result = Path.Combine(path, name + "." + ext);
            var i = 1;

            while (File.Exists(result))
            {
                result = Path.Combine(path, String.Format("{0}({1}).{2}", name, (i++), ext));
            }
            return result;
        }

        public static string RemoveSpecialChars(string str)
        {
            str = str.Replace(" ", string.Empty);
            str = str.Replace('\'', '_');
            str = str.Replace('`', '_');
            str = str.Replace('\\', '_');
            str = str.Replace('/', '_');
            str = str.Replace(':', '_');
            str = str.Replace('*', '_');
            str = str.Replace('?', '_');
            str = str.Replace('\"', '_');
            str = str.Replace('<', '_');
            str = str.Replace('>', '_');
            str = str.Replace('|', '_');

            return str;
        }
    }
}

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Teltano.Utils
{
    public static class StringExtensions
    {
        /// <summary>
        /// Reads the text's bytes in the ANSI code page again as UTF-8, mending names that were
        /// decoded with the wrong code page; "" for null or empty.
        /// </summary>
        public static string ToUTF8(this string texto)
        {
            if (string.IsNullOrEmpty(texto)) { return ""; }
            return Encoding.UTF8.GetString(Encoding.Default.GetBytes(texto));
        }

        /// <summary>
        /// True when the text contains any of the values.
        /// </summary>
        public static bool ContainsAny(this string text, List<string> values, StringComparison comparison)
        {
            return text != null && values != null && values.Any(v => text.IndexOf(v, comparison) >= 0);
        }

        /// <summary>
        /// A name not yet in names: the text itself, or prefix when it is empty, followed by
        /// " 2", " 3"... when already used. The name is added to names.
        /// </summary>
        public static string GenerateSequenceName(this string text, string prefix, ref List<string> names)
        {
            string baseName = string.IsNullOrWhiteSpace(text) ? prefix : text.Trim();
            string name = baseName;
            for (int i = 2; names.Contains(name, StringComparer.OrdinalIgnoreCase); i++)
                name = baseName + " " + i;
            names.Add(name);
            return name;
        }
    }
}

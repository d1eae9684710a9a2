using System;
using System.IO;
using System.Windows.Forms;

namespace Teltano.CNH
{
    internal static class Utils_Export
    {
        /// <summary>Key handed to the card SDK's factory; the real key is not part of this repo.</summary>
        internal static string _lic_key = "<CNH_SDK_LICENSE_KEY>";

        /// <summary>Copies the files of src into dst (made if missing), and its subfolders too when recursive.</summary>
        internal static void DirectoryCopy(string src, string dst, bool recursive)
        {
            // The caller builds src with '\\' (Windows): the same path where '/' is the separator.
            var dir = new DirectoryInfo(src.Replace('\\', Path.DirectorySeparatorChar));
            Directory.CreateDirectory(dst);
            foreach (var file in dir.GetFiles())
                file.CopyTo(Path.Combine(dst, file.Name), true);
            if (recursive)
                foreach (var sub in dir.GetDirectories())
                    DirectoryCopy(sub.FullName, Path.Combine(dst, sub.Name), true);
        }
    }

    internal static class Msg
    {
        /// <summary>A message box: button names a MessageBoxButtons member ("OK"), icon a MessageBoxIcon member ("Warning", "None").</summary>
        internal static DialogResult Alert(string text, string title, string button, string icon)
        {
            MessageBoxButtons b;
            MessageBoxIcon i;
            Enum.TryParse(button, true, out b);
            Enum.TryParse(icon, true, out i);
            return MessageBox.Show(text, title, b, i);
        }
    }
}

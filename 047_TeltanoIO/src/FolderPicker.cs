using System;
using System.Windows.Forms;

namespace Teltano.IO
{
    /// <summary>Folder dialog: Title is shown, InputPath is the starting folder, ResultPath the pick.</summary>
    public class FolderPicker
    {
        public string Title { get; set; }
        public string InputPath { get; set; }
        public string ResultPath { get; private set; }

        /// <summary>True when a folder was picked; null when the dialog was cancelled.</summary>
        public bool? ShowDialog(IntPtr owner = default(IntPtr), bool throwOnError = false)
        {
            using (FolderBrowserDialog dialog = new FolderBrowserDialog())
            {
                dialog.Description = Title;
                if (!string.IsNullOrEmpty(InputPath)) dialog.SelectedPath = InputPath;
                DialogResult result = owner == IntPtr.Zero ? dialog.ShowDialog() : dialog.ShowDialog(NativeWindow.FromHandle(owner));
                if (result != DialogResult.OK) return null;
                ResultPath = dialog.SelectedPath;
                return true;
            }
        }
    }
}

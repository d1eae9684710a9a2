// Stands in for Ookii.Dialogs.WinForms.VistaFolderBrowserDialog (not served by a registry): the members
// the callers use, handing on to the Windows Forms FolderBrowserDialog.
using System.ComponentModel;
using System.Windows.Forms;

namespace Ookii.Dialogs.WinForms
{
    public class VistaFolderBrowserDialog : Component
    {
        public string Description { get; set; } = "";
        public bool ShowNewFolderButton { get; set; } = true;
        public string SelectedPath { get; set; } = "";
        /// <summary>The Windows Forms dialog has no title of its own: it shows Description either way.</summary>
        public bool UseDescriptionForTitle { get; set; }

        public DialogResult ShowDialog()
        {
            using (FolderBrowserDialog dialog = new FolderBrowserDialog())
            {
                dialog.Description = Description;
                dialog.ShowNewFolderButton = ShowNewFolderButton;
                dialog.SelectedPath = SelectedPath;
                DialogResult result = dialog.ShowDialog();
                if (result == DialogResult.OK) SelectedPath = dialog.SelectedPath;
                return result;
            }
        }
    }
}

/*
 * Shows a folder picker as soon as the form is constructed and ends the process from the
 * constructor, so the form itself is never displayed. A file-open dialog stands in for a folder
 * dialog, and the folder is taken from the chosen path. The static fields copy Program's values
 * when this class is first used, so Main must fill them before creating the form. If a log
 * directory was given, the chosen folder is written there. The exit code is 0 for a selection and
 * 1 for a cancel.
 */
using AGK_Translation_Loader;
using System;
using System.Windows.Forms;
using System.IO;
using System.Text;

namespace FOLDER_BROWSER
{
    public partial class FolderBrowser : Form
    {
        internal static string _browseTitle = Program._browseTitle;
        internal static string _selectedFolder = Program._initialDirectory;
        internal static string _logSelectedPath = Program._logSelectedPath;


        public FolderBrowser()
        {
            InitializeComponent();

            // The constructor never returns, because Environment.Exit ends the process before
            // Application.Run can show the form.
            if (Browse())
            {
                if (!String.IsNullOrEmpty(_logSelectedPath))
                {
                    writeSelectedPath(_selectedFolder);
                }
                Environment.Exit(0);
            }
            else
            {
                Environment.Exit(1);
            }
        }

        /// <summary>
        /// Exibe janela para selecionar pasta.
        /// </summary>
        /// <returns>Retorna selecionado ou cancelado.</returns>
        private bool Browse()
        {
            OpenFileDialog fdlg = new OpenFileDialog();
            // With name and existence checks off, the placeholder file name is accepted in any
            // folder, while CheckPathExists still requires the folder itself to exist.
            fdlg.ValidateNames = false;
            fdlg.CheckFileExists = false;
            fdlg.CheckPathExists = true;
            fdlg.FileName = I18n.TXT("@FolderBrowse");
            fdlg.Title = _browseTitle;
            fdlg.InitialDirectory = _selectedFolder;
            // obtém o PATH selecionado pelo usuário, para retorno.
            if (fdlg.ShowDialog() == System.Windows.Forms.DialogResult.Cancel)
            {
                // Only Cancel counts as no selection; any other dialog result is treated as a
                // choice.
                return false;
            }
            else
            {

                // The folder is the directory part of the returned path; for example, C:\Data\x
                // gives C:\Data.
                _selectedFolder = Path.GetDirectoryName(fdlg.FileName);
                return true;
            }

        }

        private void writeSelectedPath(string path)
        {
            // Overwrites last_path.txt in the log directory using the system default encoding, and
            // writes only the path with no trailing newline.
            using (StreamWriter outputFile = new StreamWriter(@Path.Combine(_logSelectedPath, "last_path.txt"), false,
                    Encoding.Default))
            {
                outputFile.Write(path);
            }
        }

    }
}

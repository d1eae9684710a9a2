/*
 * Shows a local file browser and an SFTP server browser side by side and moves files between them.
 * On the local side, treeLocal holds the Desktop and every drive, and lViewLocal lists a TASKDATA
 * folder plus .shp and .zip files. On the remote side, treeRemote holds folders and lViewRemote
 * holds the regular files from SSH.NET SftpFile listings. Both trees fill lazily: each folder node
 * gets one " " placeholder child so it shows an expand arrow, and the expand and select handlers
 * replace it with a real listing. Downloads go into _selectedFolder, and uploads go under the
 * selected remote node, with shapefiles and folders zipped into the temp folder first. The
 * connection lives in the static SFTP.sftpClient, and LiberaBotoes recomputes which buttons are
 * enabled after each selection or listing change.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using AGK_Translation_Loader;

using Renci.SshNet.Sftp;

using Teltano.IO;
using Renci.SshNet;

namespace Teltano.Selvatro.TAP
{
    public partial class IMPORT_EXPORT : Form
    {
        /// <summary>
        /// Static initializers run once, in textual order, so _arqGra is built from the starting
        /// value of _pathExport; assigning _pathExport later does not change _arqGra.
        /// </summary>
        public static string _pathExport = @"C:\Teltano\AgroCAD\Data";
        public static string _arqGra = _pathExport + @"\ltransfer.TXT";
        /// <summary>
        /// Pipe-separated search patterns. GetFiles splits them and runs one Directory.GetFiles per
        /// pattern, so all .shp files are listed before all .zip files rather than sorted together.
        /// </summary>
        internal static string _extensions = "*.shp|*.zip";
        /// <summary>
        /// Static, so its value stays the same for every instance of this form within the process;
        /// the constructor passes it through Utils.CheckLastUsedFolder and then opens the local
        /// tree down to it.
        /// </summary>
        public static string _lastFolder = "";
        /// <summary>
        /// Platform calls used by GetIconOfFile_Folder. Combining SHGFI_ICON with SHGFI_SMALLICON
        /// (256 | 1 = 257) asks the shell to return a small icon handle in hIcon.
        /// </summary>
        private class Win32 {
          public const uint SHGFI_ICON = 256u;

          public const uint SHGFI_LARGEICON = 0u;

          public const uint SHGFI_SMALLICON = 1u;

          [DllImport("shell32.dll", EntryPoint = "SHGetFileInfo")]
          public static extern IntPtr SHGetFileInfo(string pszPath, uint dwFileAttributes, ref IMPORT_EXPORT.SHFILEINFO psfi, uint cbSizeFileInfo, uint uFlags);

          [DllImport("user32.dll")]
          public static extern bool DestroyIcon(IntPtr hIcon);
        }

        /// <summary>
        /// Passed by ref to SHGetFileInfo, so the field order and the fixed string sizes of 260 and
        /// 80 characters must match the native structure, or the fields after them are read from
        /// the wrong offsets.
        /// </summary>
        public struct SHFILEINFO
        {

          public IntPtr hIcon;

          public IntPtr iIcon;

          public uint dwAttributes;

          [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 260)]
          public string szDisplayName;

          [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 80)]
          public string szTypeName;
        }

        /// <summary>
        /// The local folder that downloads go into. It stays empty until a node is selected in
        /// treeLocal_AfterSelect.
        /// </summary>
        private string _selectedFolder = "";
        int _downloadStatus = 0;

        /// <summary>
        /// These indices must match the order of the keys set on the icons ImageList (0 Previous
        /// through 8 Trash); adding or reordering images there shifts every one of them.
        /// </summary>
        int icon_Back = 0;
        int icon_Next = 1;
        int icon_Document = 2;
        int icon_DocumentOK = 3;
        int icon_FolderAdd = 4;
        int icon_FolderClosed = 5;
        int icon_FolderOpen = 6;
        int icon_Zip = 7;
        int icon_Trash = 8;

        public IMPORT_EXPORT()
        {
            // The designer controls must exist before any of the text, image and column changes
            // below.
            this.InitializeComponent();

            var versionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location);

            this.Text = I18n.TXT("@TAP_APPNAME");
            txtVersao.Text = I18n.TXT("@VERSAO") + ": " + versionInfo.ProductVersion;
            this.btnConnect.Text = I18n.TXT("@TAP_CONECTAR");
            btnConnect.BackColor = System.Drawing.SystemColors.Control;

            this.btnLimpaLogin.Text = I18n.TXT("@TAP_btnLimpaLogin");

            // Local
            lViewLocal.SmallImageList = iconsShell;
            treeLocal.ImageList = iconsShell;

            // Remote
            treeRemote.ImageList = icons;
            lViewRemote.SmallImageList = icons;

            // Images replace the placeholder letters set in the designer, and the text is cleared
            // so only the icon shows.
            btnCreateFolder.Image = icons.Images[icon_FolderAdd];
            btnCreateFolder.Text = "";

            btnDelete.Image = icons.Images[icon_Trash];
            btnDelete.Text = "";

            btnDownload.Image = icons.Images[icon_Back];
            btnDownload.Text = "";

            btnUpload.Image = icons.Images[icon_Next];
            btnUpload.Text = "";

            lViewLocal.Columns[0].Text = lViewRemote.Columns[0].Text = I18n.TXT("@FileList");
            lViewLocal.Columns[1].Text = lViewRemote.Columns[1].Text = I18n.TXT("@FileSize");
            lViewLocal.Columns[2].Text = lViewRemote.Columns[2].Text = I18n.TXT("@FileCreated");

            // 415 + 70 + 140 = 625 pixels, which fits inside the list views' widths of about 646
            // to 648.
            lViewLocal.Columns[0].Width = lViewRemote.Columns[0].Width = 415;
            lViewLocal.Columns[1].Width = lViewRemote.Columns[1].Width = 70;
            lViewLocal.Columns[2].Width = lViewRemote.Columns[2].Width = 140;

            // GetAllDrives must run first, because ExpandToLastUsedFolder finds its starting root
            // by name among the nodes it adds.
            GetAllDrives();
            _lastFolder = Utils.CheckLastUsedFolder(IMPORT_EXPORT._lastFolder);
            ExpandToLastUsedFolder(_lastFolder);

            // Only the exists flag of the returned tuple is used here. It enables clearing the
            // stored login before any connection is tried.
            if (Utils.Credencial_Ler().exists)
            {
                btnLimpaLogin.Enabled = true;
            }

            btnConnect.Enabled = true;
        }

        #region SFTP connections
        /// <summary>
        /// Toggles the connection. When no connection is open, it connects; otherwise it
        /// disconnects. A null sender marks the automatic call from the Load handler, which uses
        /// the stored credentials instead of showing the login dialog.
        /// </summary>
        private void btnConnect_Click(object sender, EventArgs e)
        {
            this.Cursor = Cursors.WaitCursor;

            try
            {
                // Both remote views are emptied on every call, so after a disconnect or a failed
                // connect nothing from the earlier session stays on screen.
                treeRemote.Nodes.Clear();
                lViewRemote.Items.Clear();

                // When sftpClient exists but its sftp member is null, the comparison null == false
                // is false, so control goes to the disconnect branch.
                if (SFTP.sftpClient == null || SFTP.sftpClient?.sftp?.IsConnected == false)
                { // not connected
                    status.Text = I18n.TXT("@TAP_CREDENCIAIS");

                    btnConnect.Text = I18n.TXT("@TAP_CONECTANDO");
                    btnConnect.BackColor = Color.Yellow;
                    btnConnect.Enabled = false;

                    if (sender != null)
                    {
                        // The dialog result is not checked; success is judged only by the
                        // IsConnected test further down.
                        LoginForm loginForm = new LoginForm();
                        loginForm.ShowDialog();
                    }
                    else
                    { // Tenta conectar se nao eh manual
                        (bool exists, string user, string password) = Utils.Credencial_Ler();
                        // With no stored credentials, nothing is attempted, and the IsConnected
                        // test below takes the failure branch.
                        if (exists)
                        {
                            SFTP sftp = new SFTP(Program.TAPHost, Program.TAPPort, user, password);
                            SFTP.sftpClient.Connect();
                        }
                    }

                    if (SFTP.sftpClient?.sftp?.IsConnected == true)
                    { // conectou
                        // Only the root listing is read here; deeper folders are read on demand
                        // when a node is expanded or selected.
                        List<SftpFile> list = SFTP.sftpClient.ListFiles("/");
                        GetRemoteRoot(list);

                        btnConnect.Text = I18n.TXT("@TAP_CONECTADO");
                        btnConnect.BackColor = Color.LightGreen;

                        btnLimpaLogin.Enabled = true;
                    }
                    else
                    { // falha de conexao
                        btnConnect.Text = I18n.TXT("@TAP_CONECTAR");
                        btnConnect.BackColor = SystemColors.Control;
                    }
                }
                else
                { // Tenta desconectar
                    SFTP.sftpClient?.Disconnect();

                    btnConnect.Text = I18n.TXT("@TAP_CONECTAR");
                    btnConnect.BackColor = SystemColors.Control;
                }
            }
            catch (Exception ex)
            {
                btnConnect.Text = I18n.TXT("@TAP_CONECTAR");

                MessageBox.Show(ex.Message, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // Runs on success, failure and exception alike. It re-enables the button and
                // recalculates the other buttons, since the remote views were cleared at the
                // start.
                this.Cursor = Cursors.Default;

                btnConnect.Enabled = true;

                status.Text = "";

                LiberaBotoes();
            }
        }
        #endregion

        #region Download
        /// <summary>
        /// Downloads each selected remote regular file into _selectedFolder. Folders are skipped,
        /// and downloadOk becomes true if at least one download succeeds: with three files selected
        /// and one failing, success is still reported.
        /// </summary>
        private void btnDownload_Click(object sender, EventArgs e)
        {
            if (SFTP.sftpClient == null) { return; }

            try
            {
                this.Cursor = Cursors.WaitCursor;

                bool downloadOk = false;
                foreach (ListViewItem item in lViewRemote.SelectedItems)
                {
                    SftpFile file = (SftpFile)item.Tag;
                    if (file.IsRegularFile)
                    {
                        status.Text = I18n.TXT("@TAP_status_Baixando") + ": " + file.Name;

                        if (SFTP.sftpClient.Download(_selectedFolder, file))
                        {
                            downloadOk = true;
                        }
                    }
                }

                if (downloadOk)
                {
                    status.Text = I18n.TXT("@TAP_status_Concluido");

                    // The local list is rebuilt with the same filters so the new files appear;
                    // GetFiles appends, so the clear has to come first.
                    lViewLocal.Items.Clear();
                    GetFiles(_selectedFolder, IMPORT_EXPORT._extensions);

                    if (MessageBox.Show(I18n.TXT("@TAP_status_Download_Sucess"), this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        // Passing a folder path to Process.Start opens it in the Windows shell.
                        Process.Start(_selectedFolder);
                    }
                }
                else
                {
                    status.Text = I18n.TXT("@TAP_ERRO_TITULO");
                }
            }
            catch (Exception)
            {
                return;
            }
            finally
            {
                this.Cursor = Cursors.Default; // mudar para padrao
            }
        }
        #endregion

        #region Upload
        /// <summary>
        /// Uploads each selected local item into the folder of the selected remote node.
        /// LiberaBotoes only enables this button when a remote node is selected, so
        /// treeRemote.SelectedNode is expected to be set.
        /// </summary>
        private void btnUpload_Click(object sender, EventArgs e)
        {
            if (SFTP.sftpClient == null) { return; }

            try
            {
                this.Cursor = Cursors.WaitCursor;

                bool uploadOk = false;
                string folderName = string.Empty;
                foreach (ListViewItem item in lViewLocal.SelectedItems)
                {
                    SftpFile parent = (SftpFile)treeRemote.SelectedNode.Tag;
                    FileInfo file = new FileInfo(item.Tag.ToString());
                    // The attributes are compared for exact equality, so a file with any extra
                    // flag, such as ReadOnly | Archive, matches neither this branch nor the
                    // Directory branch and is skipped.
                    if (file.Attributes == FileAttributes.Archive || file.Attributes == FileAttributes.Normal)
                    { // File
                        if (file.Exists)
                        {
                            string fileZip = string.Empty;
                            // A shapefile is sent as a zip of itself plus any sibling .shx, .dbf
                            // and .prj with the same base name. For example, C:\x\roads.shp yields
                            // a %TEMP%\roads.zip holding roads.shp and whichever of roads.shx,
                            // roads.dbf and roads.prj exist.
                            if (file.Extension.ToLowerInvariant() == ".shp")
                            { // compacta
                                List<string> shpfilters = new List<string>() { file.FullName };

                                string fileWE = Path.GetFileNameWithoutExtension(file.Name);
                                List<string> dependencies = ".shx|.dbf|.prj"
                                .Split('|')
                                .SelectMany(filter => Directory.GetFiles(file.DirectoryName, fileWE + filter, SearchOption.TopDirectoryOnly)).ToList();
                                shpfilters.AddRange(dependencies);

                                fileZip = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(file.Name) + ".zip");
                                ZIP.CreateZipFile(fileZip, shpfilters);
                            }
                            else if (file.Extension.ToLowerInvariant() == ".zip")
                            { // ja eh zip
                                fileZip = file.FullName;
                            }

                            // For any extension other than .shp or .zip, fileZip is still empty,
                            // File.Exists("") is false, and the item is skipped.
                            if (File.Exists(fileZip))
                            {
                                FileInfo fileInfo = new FileInfo(fileZip);
                                status.Text = I18n.TXT("@TAP_status_Uploading") + ": " + fileInfo.Name;

                                bool upload = false;
                                (upload, folderName) = SFTP.sftpClient.Upload(parent, fileInfo.FullName);
                                if (upload)
                                {
                                    uploadOk = true;
                                }
                            }
                        }
                    }
                    else if (file.Attributes == FileAttributes.Directory)
                    { // gera um zip do diretorio
                        // In practice, the only directory item lViewLocal holds is the TASKDATA
                        // entry that GetFiles adds.
                        string fileZip = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(file.Name) + ".zip");
                        ZIP.CreateZipFile(fileZip, file.FullName, true);

                        if (File.Exists(fileZip))
                        {
                            FileInfo fileInfo = new FileInfo(fileZip);
                            status.Text = I18n.TXT("@TAP_status_Uploading") + ": " + fileInfo.Name;

                            bool upload = false;
                            (upload, folderName) = SFTP.sftpClient.Upload(parent, fileInfo.FullName);
                            if (upload)
                            {
                                uploadOk = true;
                            }
                        }
                    }
                }

                if (uploadOk)
                {
                    status.Text = I18n.TXT("@TAP_status_Concluido");

                    // The node is refreshed so the new content shows. PopulateRemoteFolders names
                    // each child by its full remote path, which is what the keyed lookup
                    // Nodes[folderName] below depends on.
                    PopulateRemoteTree(treeRemote.SelectedNode);
                    treeRemote.SelectedNode.EnsureVisible();
                    if (!string.IsNullOrEmpty(folderName) & (folderName != ((SftpFile)treeRemote.SelectedNode.Tag).FullName))
                    {
                        // Setting SelectedNode raises AfterSelect, which lists the folder that was
                        // moved into.
                        treeRemote.SelectedNode = treeRemote.SelectedNode.Nodes[folderName];
                        treeRemote.SelectedNode.EnsureVisible();
                        treeRemote.Select();
                    }
                }
                else
                {
                    status.Text = I18n.TXT("@TAP_ERRO_TITULO");
                }
            }
            catch (Exception)
            {
                return;
            }
            finally
            {
                this.Cursor = Cursors.Default; // mudar para padrao
            }
        }
        #endregion

        #region Delete
        /// <summary>
        /// With remote files selected, it deletes each one and refreshes the current node.
        /// Otherwise it deletes the selected remote folder and then refreshes its parent.
        /// </summary>
        private void btnDelete_Click(object sender, EventArgs e)
        {
            if (lViewRemote.SelectedItems.Count > 0)
            {
                foreach (ListViewItem item in lViewRemote.SelectedItems)
                {
                    SftpFile file = (SftpFile)item.Tag;
                    SFTP.sftpClient.Delete(file);
                    this.PopulateRemoteTree(treeRemote.SelectedNode);
                }
            }
            else
            {
                SftpFile file = (SftpFile)treeRemote.SelectedNode.Tag;
                SFTP.sftpClient.Delete(file);

                // A root node has no parent, so the node itself is listed again instead.
                if (treeRemote.SelectedNode.Parent is null)
                {
                    this.PopulateRemoteTree(treeRemote.SelectedNode);
                }
                else
                {
                    this.PopulateRemoteTree(treeRemote.SelectedNode.Parent);
                }
            }
        }
        #endregion

        /// <summary>
        /// Once cleared, the button is enabled again only after a later successful connect, or at
        /// construction when stored credentials exist.
        /// </summary>
        private void btnLimpaLogin_Click(object sender, EventArgs e)
        {
            Utils.Credencial_Limpar();
            btnLimpaLogin.Enabled = false;
        }

        private void IMPORT_FormClosing(object sender, FormClosingEventArgs e)
        {
            // The null-conditional call leaves closing silent when no client was ever created.
            SFTP.sftpClient?.Disconnect();
        }

        private void IMPORT_EXPORT_Load(object sender, EventArgs e)
        {
            // The null sender sends btnConnect_Click down its automatic path with stored
            // credentials, without the login dialog.
            btnConnect_Click(null, null);
        }

        /// <summary>
        /// Rules: download needs a remote file and a local folder; upload needs a local item and a
        /// remote folder; delete needs either a remote folder or a remote file; creating a folder
        /// needs a remote folder. The &amp; operands have no side effects, so they give the same
        /// result as &amp;&amp;.
        /// </summary>
        private void LiberaBotoes()
        {
            btnDownload.Enabled = lViewRemote.SelectedItems.Count > 0 & treeLocal.SelectedNode != null;
            btnUpload.Enabled = lViewLocal.SelectedItems.Count > 0 & treeRemote.SelectedNode != null;
            btnDelete.Enabled = treeRemote.SelectedNode != null || lViewRemote.SelectedItems.Count > 0;

            if (treeRemote.SelectedNode != null)
            {
                btnCreateFolder.Enabled = true;
            }
            else
            {
                btnCreateFolder.Enabled = false;
            }
        }

        /// <summary>
        /// Only Cancel aborts; any other dialog result goes ahead and creates form.dirName under
        /// the selected remote folder.
        /// </summary>
        private void btnCreateFolder_Click(object sender, EventArgs e)
        {
            NewDirectory form = new NewDirectory();

            DialogResult k = form.ShowDialog();

            if (k == DialogResult.Cancel)
            {
                return;
            }

            string newFolder = form.dirName;

            string folderName = string.Empty;
            folderName = SFTP.sftpClient.CreateDir((SftpFile)treeRemote.SelectedNode.Tag, newFolder).folderName;

            // Same refresh-then-select steps as after an upload: when CreateDir returns a path
            // other than the current folder, the child named by that path is looked up and
            // selected.
            this.PopulateRemoteTree(treeRemote.SelectedNode);
            treeRemote.SelectedNode.EnsureVisible();
            treeRemote.Select();
            if (!string.IsNullOrEmpty(folderName) & (folderName != ((SftpFile)treeRemote.SelectedNode.Tag).FullName))
            {
                treeRemote.SelectedNode = treeRemote.SelectedNode.Nodes[folderName];
                treeRemote.SelectedNode.EnsureVisible();
                treeRemote.Select();
            }
        }

        #region SFTP

        /// <summary>
        /// Monta árvore de diretórios
        /// </summary>
        /// <param name="list"></param>
        private void GetRemoteRoot(List<SftpFile> list)
        {
            // Only folders become root nodes. The "." and ".." entries are skipped so the tree
            // does not loop back onto itself.
            foreach (SftpFile file in list)
            {
                if (file.IsDirectory)
                {
                    if (file.Name != "." & file.Name != "..")
                    {
                        TreeNode tn = new TreeNode();
                        tn.Text = file.Name;
                        tn.Tag = file;
                        tn.ImageIndex = icon_FolderClosed;
                        tn.SelectedImageIndex = tn.ImageIndex;
                        // The placeholder child gives the node an expand arrow without listing it
                        // yet; PopulateRemoteFolders clears it when the node is filled.
                        tn.Nodes.Add(" ");
                        treeRemote.Nodes.Add(tn);
                    }
                }
            }
        }

        /// <summary>
        /// Monta pastas dos treenodes
        /// </summary>
        /// <param name="tn"></param>
        /// <param name="list"></param>
        /// <param name="expand"></param>
        private void PopulateRemoteFolders(TreeNode tn, List<SftpFile> list, bool expand)
        {
            // Clearing first removes the placeholder and any earlier children, so repeated expands
            // do not add duplicates.
            tn.Nodes.Clear();

            foreach (SftpFile file in list)
            {
                TreeNode tn1 = new TreeNode();
                tn1.Tag = file;
                if (file.IsDirectory)
                {
                    tn1.Text = file.Name;
                    if (file.Name != "." & file.Name != "..")
                    {
                        // Name holds the full remote path and acts as the key for
                        // Nodes[folderName] lookups after an upload or a new folder.
                        tn1.Name = file.FullName;
                        tn1.ImageIndex = icon_FolderClosed;
                        tn1.SelectedImageIndex = tn1.ImageIndex;
                        tn1.Nodes.Add(" ");
                        tn.Nodes.Add(tn1);
                    }
                }
            }

            // BeforeExpand passes false because the node is already expanding; PopulateRemoteTree
            // passes true to open the selected node.
            if (expand)
            {
                tn.Expand();
            }

            tn.EnsureVisible();
        }

        /// <summary>
        /// Monta arquivos no listview
        /// </summary>
        /// <param name="list"></param>
        private void PopulateRemoteFiles(List<SftpFile> list)
        {
            // The list is rebuilt, so any earlier selection is lost, and download is disabled
            // until a file is selected again.
            this.btnDownload.Enabled = false;
            this.lViewRemote.Items.Clear();

            foreach (SftpFile file in list)
            {
                if (file.IsRegularFile)
                {
                    ListViewItem lvi = new ListViewItem(file.Name);
                    lvi.Tag = file;
                    // Format N0 adds group separators and drops decimals, so a length of 1234567
                    // shows as 1,234,567 under an English culture; the alignment of 0 adds no
                    // padding.
                    lvi.SubItems.Add(string.Format("{0,0:N0}", file.Length));

                    if (file.Name.EndsWith(".zip", StringComparison.OrdinalIgnoreCase))
                    {
                        lvi.ImageIndex = icon_Zip;
                    }
                    else
                    {
                        lvi.ImageIndex = icon_Document;
                    }

                    lvi.SubItems.Add(file.LastWriteTimeUtc.ToLocalTime().ToString());
                    this.lViewRemote.Items.Add(lvi);
                }
            }
        }

        /// <summary>
        /// Lists the folder again on every expand, so children reflect the server at that moment.
        /// If listing fails, the node keeps whatever children it had.
        /// </summary>
        private void treeRemote_BeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            try
            {
                this.Cursor = Cursors.WaitCursor;

                SftpFile file = (SftpFile)e.Node.Tag;

                List<SftpFile> list = SFTP.sftpClient.ListFiles(file.FullName);

                PopulateRemoteFolders(e.Node, list, false);
            }
            catch
            {
                return;
            }
            finally
            {
                this.Cursor = Cursors.Default;
            }
        }

        private void treeRemote_AfterSelect(object sender, TreeViewEventArgs e)
        {
            PopulateRemoteTree(e.Node);
        }

        /// <summary>
        /// One ListFiles call feeds both the child folders in the tree and the files in the list,
        /// and the buttons are then recalculated for the new contents.
        /// </summary>
        private void PopulateRemoteTree(TreeNode tn)
        {
            try
            {
                this.Cursor = Cursors.WaitCursor;

                lViewRemote.Items.Clear();

                SftpFile file = (SftpFile)tn.Tag;

                List<SftpFile> list = SFTP.sftpClient.ListFiles(file.FullName);

                PopulateRemoteFolders(tn, list, true);
                PopulateRemoteFiles(list);

                treeRemote.Select();

                LiberaBotoes();
            }
            catch
            {
                return;
            }
            finally
            {
                this.Cursor = Cursors.Default;
            }
        }

        private void listViewRemote_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            // HitTest returns a null Item when the click lands on empty space, which the null
            // check covers.
            ListViewItem item = lViewRemote.HitTest(e.X, e.Y).Item;
            // The list holds only files, which cannot be listed as folders.
            if (item != null && ((SftpFile)item.Tag).IsDirectory)
            {
                SftpFile file = (SftpFile)item.Tag;
                List<SftpFile> list = SFTP.sftpClient.ListFiles(file.FullName);

                PopulateRemoteFiles(list);
            }
        }

        private void listViewRemote_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
        {
            // Setting Selected to false raises this event again with IsSelected false, and that
            // second pass only refreshes the buttons.
            if (e.IsSelected && ((SftpFile)e.Item.Tag).IsDirectory)
            {
                e.Item.Selected = false;
            }
            LiberaBotoes();
        }
        #endregion

        #region ShellTreeview
        private void lViewLocal_ItemSelectionChanged(object sender, ListViewItemSelectionChangedEventArgs e)
        {
            LiberaBotoes();
        }

        /// <summary>
        /// Return an index of the Icon
        /// </summary>
        /// <param name="Path"></param>
        /// <returns></returns>
        private Int32 GetIconOfFile_Folder(string Path)
        {
            SHFILEINFO shSmall = new SHFILEINFO();
            Win32.SHGetFileInfo(Path, 0, ref shSmall, (uint)Marshal.SizeOf(shSmall), Win32.SHGFI_ICON | Win32.SHGFI_SMALLICON);
            Icon i = Icon.FromHandle(shSmall.hIcon);
            iconsShell.Images.Add(i);
            // The image list keeps its own copy, so the shell's handle is released here.
            Win32.DestroyIcon(shSmall.hIcon);
            return iconsShell.Images.Count - 1;
        }

        /// <summary>
        /// Get all local drives
        /// </summary>
        private void GetAllDrives()
        {
            // The Desktop node comes first, followed by one node per drive. The Desktop node has
            // no Name, so ExpandToLastUsedFolder's lookups by path can only match drive nodes.
            string desktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);

            TreeNode tnDesktop = new TreeNode();
            tnDesktop.Text = "Desktop";
            tnDesktop.Tag = desktop;
            tnDesktop.ImageIndex = GetIconOfFile_Folder(desktop);
            tnDesktop.SelectedImageIndex = tnDesktop.ImageIndex;
            tnDesktop.Nodes.Add(" ");

            treeLocal.Nodes.Add(tnDesktop);

            foreach (DriveInfo drive in DriveInfo.GetDrives())
            {
                TreeNode tn = new TreeNode();
                // Name is the drive root, such as "C:\", which equals the FullName of a root
                // DirectoryInfo and lets ExpandToLastUsedFolder find it.
                tn.Name = drive.Name;
                tn.Text = drive.Name;
                tn.Tag = drive.Name;
                tn.ImageIndex = GetIconOfFile_Folder(drive.Name);
                tn.SelectedImageIndex = tn.ImageIndex;
                tn.Nodes.Add(" ");

                treeLocal.Nodes.Add(tn);
            }
        }

        /// <summary>
        /// Get a folders and folder
        /// </summary>
        /// <param name="tn"></param>
        /// <param name="Path"></param>
        /// <param name="expand"></param>
        private void GetFilesAndFolder(TreeNode tn, string Path, bool expand, string filters = "")
        {
            // Adds one node per subfolder of Path, each with a placeholder child so it can be
            // expanded later. Errors such as denied access are shown in a message box, and
            // children added before the error stay in place.
            try
            {
                string[] dirs = Directory.GetDirectories(Path);

                if (string.IsNullOrEmpty(filters))
                {
                    Directory.GetFiles(Path);
                }
                else
                {
                    filters
                    .Split('|')
                    .SelectMany(filter => Directory.GetFiles(Path, filter, System.IO.SearchOption.TopDirectoryOnly)).ToArray();
                }

                foreach (string directory in dirs)
                {
                    DirectoryInfo dirInfo = new DirectoryInfo(directory);

                    TreeNode tn1 = new TreeNode();
                    // The full path as Name makes each child reachable by key from
                    // ExpandToLastUsedFolder.
                    tn1.Name = dirInfo.FullName;
                    tn1.Tag = directory;
                    tn1.Text = dirInfo.Name;
                    tn1.ImageIndex = GetIconOfFile_Folder(directory);
                    tn1.SelectedImageIndex = tn1.ImageIndex;

                    tn1.Nodes.Add(" ");
                    tn.Nodes.Add(tn1);
                }

                if (expand)
                {
                    tn.Expand();
                }

                tn.EnsureVisible();
            }
            catch (System.Exception e)
            {
                MessageBox.Show(e.Message, e.Source, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        /// <summary>
        /// Add a list of files
        /// </summary>
        /// <param name="Path"></param>
        /// <param name="filters"></param>
        private void GetFiles(string Path, string filters = "")
        {
            // A TASKDATA subfolder, when present, is listed first as a single item tagged with its
            // path; upload zips it as a folder.
            string[] dirs = null;
            dirs = Directory.GetDirectories(Path, "TASKDATA", SearchOption.TopDirectoryOnly);
            if (dirs != null && dirs.Length == 1)
            {
                ListViewItem li1 = new ListViewItem();
                li1.Tag = dirs[0];
                li1.Text = "TASKDATA";
                li1.ImageIndex = GetIconOfFile_Folder(dirs[0]);
                lViewLocal.Items.Add(li1);
            }

            string[] files = null;
            if (string.IsNullOrEmpty(filters))
            {
                files = Directory.GetFiles(Path);
            }
            else
            {
                // Each pattern is searched separately in the top directory only, and the results
                // are joined in pattern order.
                files = filters
                .Split('|')
                .SelectMany(filter => Directory.GetFiles(Path, filter, SearchOption.TopDirectoryOnly)).ToArray();
            }

            foreach (string file in files)
            {
                FileInfo fi = new FileInfo(file);

                ListViewItem lvi = new ListViewItem();
                lvi.Tag = file;
                lvi.Text = fi.Name;
                lvi.ImageIndex = GetIconOfFile_Folder(file);
                lvi.SubItems.Add(String.Format("{0,0:N0}", fi.Length));
                lvi.SubItems.Add(fi.LastWriteTimeUtc.ToLocalTime().ToString());

                lViewLocal.Items.Add(lvi);
            }
        }

        /// <summary>
        /// Clears the placeholder and lists the subfolders again on every expand.
        /// </summary>
        private void treeLocal_BeforeExpand(object sender, TreeViewCancelEventArgs e)
        {
            e.Node.Nodes.Clear();
            GetFilesAndFolder(e.Node, e.Node.Tag.ToString(), false);
        }

        /// <summary>
        /// Tag holds a path string on every local node. A node still holding only its placeholder
        /// is filled and expanded first; then its filtered files are listed and it becomes the
        /// download destination.
        /// </summary>
        private void treeLocal_AfterSelect(object sender, TreeViewEventArgs e)
        {
            lViewLocal.Items.Clear();

            if (e.Node.Nodes.Count > 0)
            {
                if (e.Node.Nodes[0].Text == " ")
                {
                    GetFilesAndFolder(e.Node, e.Node.Tag.ToString(), true);
                }
            }

            GetFiles(e.Node.Tag.ToString(), IMPORT_EXPORT._extensions);
            _selectedFolder = Utils.CheckLastUsedFolder(e.Node.Tag.ToString());

            LiberaBotoes();
        }
        #endregion

        /// <summary>
        /// Opens the local tree from a drive root down to lastFolder and selects it. For example,
        /// C:\a\b gives the chain [C:\, C:\a, C:\a\b] after the reverse. Each Expand fills the next
        /// level through BeforeExpand, so the next keyed lookup can find the child.
        /// </summary>
        private void ExpandToLastUsedFolder(string lastFolder)
        {
            if (string.IsNullOrEmpty(lastFolder))
            {
                return;
            }

            List<DirectoryInfo> dirTree = new List<DirectoryInfo>();
            var lastFolderInfo = new DirectoryInfo(lastFolder);
            dirTree.Add(lastFolderInfo);
            for (var dirInfo = lastFolderInfo.Parent; dirInfo != null; dirInfo = dirInfo.Parent)
            {
                dirTree.Add(dirInfo);
            }

            TreeNode node = null;
            dirTree.Reverse();
            foreach (var dir in dirTree)
            {
                try
                {
                    // Folders that no longer exist are skipped, and node stays at the last level
                    // that was found.
                    if (dir.Exists)
                    {
                        if (node == null)
                        {
                            // A missing key returns null, and the Expand call then throws and is
                            // caught. With node null, later levels are looked up among the roots,
                            // match nothing, and the method ends without selecting anything.
                            node = treeLocal.Nodes[dir.FullName];
                            node.Expand();
                            node.EnsureVisible();
                        }
                        else
                        {
                            node = node.Nodes[dir.FullName];
                            node.Expand();
                            node.EnsureVisible();
                        }
                    }
                }
                catch
                {
                    continue;
                }
            }

            if (node != null)
            {
                // Setting SelectedNode raises AfterSelect, which lists the folder's files and sets
                // _selectedFolder.
                treeLocal.SelectedNode = node;
                node.EnsureVisible();
                treeLocal.Select();
            }
        }
    }
}

/*
 * Drives the SFTP import/export dialog against a loopback sshd from the SftpServer fixture,
 * invoking its private handlers by reflection as clicks would. The constructor points the
 * program's host and port at the fixture and gives each test its own local folder and remote
 * folder. It also clears saved credentials and starts a guard timer that closes stray modal
 * windows. Open optionally saves a login, sets the dialog's last folder and shows it. SelectRemote
 * walks the remote tree level by level, and WhenOpen answers dialogs from inside their modal
 * loops. Dispose tears everything down and fails if the guard had to close anything.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Renci.SshNet.Sftp;
using Xunit;

namespace Teltano.Selvatro.TAP.Tests
{
    /// <summary>
    /// The jobs of the dialog, opened as 002 opens it, against a real SFTP server on 127.0.0.1.
    /// Modal windows that the dialog opens (login, new folder, message boxes) are answered by a timer.
    /// </summary>
    public class ImportExportTests : IClassFixture<SftpServer>, IDisposable
    {
        /// <summary>
        /// The dialog's handlers, fields and the Utils methods are private or static, so every
        /// reflection lookup here uses all four flags.
        /// </summary>
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;
        readonly SftpServer server;
        /// <summary>
        /// Eight hex characters of a new GUID keep the folders of separate tests apart.
        /// </summary>
        readonly string local = Path.Combine(Path.GetTempPath(), "tap-local-" + Guid.NewGuid().ToString("N").Substring(0, 8));
        readonly string remote;
        IMPORT_EXPORT form;
        /// <summary>
        /// A Windows Forms timer ticks on the UI thread while a modal loop pumps messages, so it
        /// can reach a window that is blocking the test.
        /// </summary>
        readonly Timer guard = new Timer { Interval = 5000 };
        /// <summary>
        /// Filled by the guard; Dispose asserts that it is empty.
        /// </summary>
        readonly List<string> strayDialogs = new List<string>();

        public ImportExportTests(SftpServer server)
        {
            this.server = server;
            // These are static settings, so they are set before any form is built.
            Program.TAPHost = "127.0.0.1";
            Program.TAPPort = server.Port;
            Directory.CreateDirectory(local);
            // Created here by the process, then handed to the server user by server.Own when Open
            // runs.
            remote = Path.Combine(server.Home, "t" + Guid.NewGuid().ToString("N").Substring(0, 8)); // this test's remote folder
            Directory.CreateDirectory(remote);
            // Each test starts with no saved login, which the first test checks.
            CallUtils("Credencial_Limpar");
            // A modal window that no test answers would hang the run: close it after a while and fail.
            guard.Tick += (s, e) =>
            {
                // ToList copies the list first, since closing a form removes it from OpenForms
                // during enumeration.
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
                {
                    strayDialogs.Add(f.GetType().Name + ": " + f.Text);
                    f.Close();
                }
            };
            // A modal window still open when a five-second tick arrives is treated as unanswered.
            guard.Start();
        }

        public void Dispose()
        {
            guard.Dispose();
            form?.Close();
            form?.Dispose();
            // The SFTP client is static and shared, so it is disconnected here to leave the next
            // test unconnected.
            SFTP.sftpClient?.Disconnect();
            CallUtils("Credencial_Limpar");
            Directory.Delete(local, true);
            // Asserted last so that all cleanup runs before a stray dialog is reported.
            Assert.Empty(strayDialogs);
        }

        /// <summary>
        /// Invokes a static method of the Utils type, found by name in the dialog's assembly, with
        /// the given arguments.
        /// </summary>
        static object CallUtils(string name, params object[] args) =>
            typeof(IMPORT_EXPORT).Assembly.GetType("Teltano.Selvatro.TAP.Utils").GetMethod(name, Any).Invoke(null, args);

        /// <summary>
        /// Credencial_Ler returns an (exists, user, password) tuple, which is unboxed here.
        /// </summary>
        static (bool exists, string user, string password) ReadCredentials() =>
            ((bool, string, string))CallUtils("Credencial_Ler");

        /// <summary>
        /// Reads a private field of the current form, such as a control, by its name.
        /// </summary>
        T Get<T>(string name) => (T)typeof(IMPORT_EXPORT).GetField(name, Any).GetValue(form);

        /// <summary>
        /// Calls the handler directly with the button as sender, so it runs synchronously even when
        /// the button is disabled.
        /// </summary>
        void Click(string button) =>
            typeof(IMPORT_EXPORT).GetMethod(button + "_Click", Any).Invoke(form, new object[] { Get<Button>(button), EventArgs.Empty });

        /// <summary>Answers the next modal window that matches, from inside its modal loop.</summary>
        static void WhenOpen(Func<Form, bool> match, Action<Form> answer)
        {
            // Must be armed before the call that opens the window; ShowDialog pumps messages, so
            // the 100 ms tick still fires inside its modal loop.
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                Form f = Application.OpenForms.Cast<Form>().FirstOrDefault(match);
                if (f == null) return;
                // Stopped before answering so the same window is not answered twice.
                timer.Stop();
                answer(f);
            };
            timer.Start();
        }

        /// <summary>
        /// Searches nested controls too; First throws if no control has the name.
        /// </summary>
        static Control Find(Form f, string name) => f.Controls.Find(name, true).First();

        /// <summary>Opens the dialog the way 002 does, with the local side on the test's folder; saved login connects on Load.</summary>
        void Open(bool savedLogin = true)
        {
            // Gives the files this test laid out to the server user so the dialog may list and
            // delete them.
            server.Own();
            if (savedLogin) CallUtils("Credencial_Salvar", server.User, server.Password);
            // Set before construction so the local list opens on this test's folder.
            IMPORT_EXPORT._lastFolder = local;
            form = new IMPORT_EXPORT();
            form.Show();
            // Lets Load run; with a saved login the connection is made here.
            Application.DoEvents();
        }

        /// <summary>Selects the remote folder path in the remote tree, level by level, as a user clicks it.</summary>
        TreeNode SelectRemote(string path)
        {
            TreeView tree = Get<TreeView>("treeRemote");
            TreeNode node = null;
            string current = "";
            // For /tmp/x/home/t1 the levels are /tmp, /tmp/x, /tmp/x/home and /tmp/x/home/t1. Each
            // is matched on its SftpFile FullName and selected before the next is sought, so its
            // children are there. First throws if a level is missing.
            foreach (string part in path.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                current += "/" + part;
                TreeNodeCollection nodes = node == null ? tree.Nodes : node.Nodes;
                node = nodes.Cast<TreeNode>().First(n => (n.Tag as SftpFile)?.FullName == current);
                tree.SelectedNode = node;
            }
            return node;
        }

        /// <summary>
        /// Texts of the remote list items, in list order.
        /// </summary>
        List<string> RemoteList() => Get<ListView>("lViewRemote").Items.Cast<ListViewItem>().Select(i => i.Text).ToList();

        [Fact]
        public void Credentials_are_asked_saved_read_and_cleared()
        {
            // No saved login, so Load does not connect.
            Open(savedLogin: false);
            Assert.False(ReadCredentials().exists);
            // The clear-login button is disabled while no credentials are saved.
            Assert.False(Get<Button>("btnLimpaLogin").Enabled);

            // Armed before the click; the answer fills the login box and confirms it.
            WhenOpen(f => f is LoginForm, f =>
            {
                Find(f, "txtUser").Text = server.User;
                Find(f, "txtPassword").Text = server.Password;
                ((Button)Find(f, "btnOk")).PerformClick();
            });
            // With no saved login the handler shows the login box, connects, and saves what was
            // entered.
            Click("btnConnect");

            Assert.True(SFTP.sftpClient.sftp.IsConnected);
            Assert.Equal((true, server.User, server.Password), ReadCredentials());
            Assert.True(Get<Button>("btnLimpaLogin").Enabled);
            // The remote tree's top level holds tmp, the first level of the server home's path.
            Assert.Contains("tmp", Get<TreeView>("treeRemote").Nodes.Cast<TreeNode>().Select(n => n.Text));

            Click("btnLimpaLogin");
            Assert.False(ReadCredentials().exists);
            Assert.False(Get<Button>("btnLimpaLogin").Enabled);

            Click("btnConnect"); // connected: a click disconnects
            Assert.False(SFTP.sftpClient.sftp.IsConnected);
            Assert.Empty(Get<TreeView>("treeRemote").Nodes);
        }

        [Fact]
        public void Saved_login_connects_on_load_and_lists_a_remote_folder()
        {
            // 1234 bytes, so the size column shows a number with a group separator.
            File.WriteAllBytes(Path.Combine(remote, "field.zip"), new byte[1234]);
            File.WriteAllText(Path.Combine(remote, "notes.txt"), "x");
            Directory.CreateDirectory(Path.Combine(remote, "sub"));
            Open();

            Assert.True(SFTP.sftpClient.sftp.IsConnected);
            TreeNode home = SelectRemote(remote);

            // Only files go to the list; the folder sub appears as a child node in the tree
            // instead.
            Assert.Equal(new[] { "field.zip", "notes.txt" }, RemoteList().OrderBy(n => n, StringComparer.Ordinal));
            ListViewItem zip = Get<ListView>("lViewRemote").Items.Cast<ListViewItem>().First(i => i.Text == "field.zip");
            // Built with the same N0 format as the dialog, so the check holds under any culture.
            Assert.Equal(string.Format("{0,0:N0}", 1234), zip.SubItems[1].Text);
            Assert.Equal(7, zip.ImageIndex); // icon_Zip
            Assert.Equal(new[] { "sub" }, home.Nodes.Cast<TreeNode>().Select(n => n.Text));

            // A double-click on a file leaves the list as it is.
            typeof(IMPORT_EXPORT).GetMethod("listViewRemote_MouseDoubleClick", Any).Invoke(form, new object[]
                { Get<ListView>("lViewRemote"), new MouseEventArgs(MouseButtons.Left, 2, zip.Bounds.X + 2, zip.Bounds.Y + 2, 0) });
            Assert.Equal(new[] { "field.zip", "notes.txt" }, RemoteList().OrderBy(n => n, StringComparer.Ordinal));
        }

        [Fact]
        public void Upload_zips_a_shapefile_with_its_siblings_and_sends_zips_and_TASKDATA()
        {
            // Four siblings sharing the base name roads.
            foreach (string ext in new[] { ".shp", ".shx", ".dbf", ".prj" })
                File.WriteAllText(Path.Combine(local, "roads" + ext), ext);
            File.WriteAllBytes(Path.Combine(local, "card.zip"), new byte[] { 1, 2, 3 });
            // TASKDATA as the exporters write it (Linux matches the name's case).
            Directory.CreateDirectory(Path.Combine(local, "TASKDATA"));
            File.WriteAllText(Path.Combine(local, "TASKDATA", "TASKDATA.XML"), "<ISO11783_TaskData/>");
            Open();

            ListView lViewLocal = Get<ListView>("lViewLocal");
            // The local list shows the folder, the zip and only the .shp of the shapefile; its
            // siblings do not appear.
            Assert.Equal(new[] { "TASKDATA", "card.zip", "roads.shp" }, lViewLocal.Items.Cast<ListViewItem>().Select(i => i.Text).OrderBy(n => n, StringComparer.Ordinal));

            SelectRemote(remote);
            // Selects every local item for the upload.
            foreach (ListViewItem item in lViewLocal.Items) item.Selected = true;
            Click("btnUpload");

            // Each selection becomes one remote zip: the shapefile with its siblings, the folder,
            // and the existing zip sent unchanged.
            Assert.Equal(new[] { "TASKDATA.zip", "card.zip", "roads.zip" }, RemoteList().OrderBy(n => n, StringComparer.Ordinal));
            using (ZipArchive zip = ZipFile.OpenRead(Path.Combine(remote, "roads.zip")))
                Assert.Equal(new[] { "roads.dbf", "roads.prj", "roads.shp", "roads.shx" }, zip.Entries.Select(e => e.FullName).OrderBy(n => n, StringComparer.Ordinal));
            using (ZipArchive zip = ZipFile.OpenRead(Path.Combine(remote, "TASKDATA.zip")))
                Assert.Equal("TASKDATA/TASKDATA.XML", zip.Entries.Single(e => e.Length > 0).FullName.Replace('\\', '/'));
            Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(Path.Combine(remote, "card.zip")));
        }

        [Fact]
        public void Download_brings_the_selected_remote_files_into_the_local_folder()
        {
            File.WriteAllBytes(Path.Combine(remote, "down.zip"), new byte[] { 9, 8, 7 });
            File.WriteAllText(Path.Combine(remote, "other.txt"), "not selected");
            Open();
            SelectRemote(remote);

            Get<ListView>("lViewRemote").Items.Cast<ListViewItem>().First(i => i.Text == "down.zip").Selected = true;
            // The download button is enabled once a remote file is selected.
            Assert.True(Get<Button>("btnDownload").Enabled);
            bool asked = false;
            // The message box raised during the download is answered No; the test only checks that
            // it was shown.
            WhenOpen(f => f.GetType().Name == "MessageBoxForm", f => { asked = true; f.DialogResult = DialogResult.No; });
            Click("btnDownload");

            Assert.True(asked);
            Assert.Equal(new byte[] { 9, 8, 7 }, File.ReadAllBytes(Path.Combine(local, "down.zip")));
            // The unselected file stays on the server only.
            Assert.False(File.Exists(Path.Combine(local, "other.txt")));
            // The local list is refreshed with the new file.
            Assert.Contains("down.zip", Get<ListView>("lViewLocal").Items.Cast<ListViewItem>().Select(i => i.Text));
        }

        [Fact]
        public void Delete_removes_selected_files_and_else_the_selected_folder()
        {
            string folder = Path.Combine(remote, "old");
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "a.zip"), "a");
            File.WriteAllText(Path.Combine(folder, "b.zip"), "b");
            Directory.CreateDirectory(Path.Combine(folder, "inner"));
            File.WriteAllText(Path.Combine(folder, "inner", "c.zip"), "c");
            Open();
            // The old folder becomes the selected tree node, so its files fill the list.
            SelectRemote(folder);

            Get<ListView>("lViewRemote").Items.Cast<ListViewItem>().First(i => i.Text == "a.zip").Selected = true;
            Click("btnDelete");
            Assert.False(File.Exists(Path.Combine(folder, "a.zip")));
            Assert.True(File.Exists(Path.Combine(folder, "b.zip")));
            // The remote list is refreshed without the deleted file.
            Assert.Equal(new[] { "b.zip" }, RemoteList());

            Click("btnDelete"); // nothing selected in the list: the selected folder goes
            Assert.False(Directory.Exists(folder));
            // The tree's selected node afterwards has no child named old.
            Assert.DoesNotContain("old", Get<TreeView>("treeRemote").SelectedNode.Nodes.Cast<TreeNode>().Select(n => n.Text));
        }

        [Fact]
        public void New_folder_is_made_in_the_selected_remote_folder_and_selected()
        {
            Open();
            SelectRemote(remote);

            // Armed before the click; the answer types the folder name and confirms it.
            WhenOpen(f => f is NewDirectory, f =>
            {
                Find(f, "txtName").Text = "novo";
                ((Button)Find(f, "btnOk")).PerformClick();
            });
            Click("btnCreateFolder");

            Assert.True(Directory.Exists(Path.Combine(remote, "novo")));
            // The new folder is selected, its FullName being the remote path with /novo appended.
            Assert.Equal(remote + "/novo", ((SftpFile)Get<TreeView>("treeRemote").SelectedNode.Tag).FullName);
        }
    }
}

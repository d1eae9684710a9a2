/*
 * Reads a line-based data file and shows its records as a checkable tree, grouped first by client,
 * farm and field, then by object type, and for ADA records also by group. Checking nodes rebuilds
 * a list of checked nodes, and the export button turns the records stored in those nodes' Tag into
 * a Lisp ssget selection expression written beside the input file. The process then ends with an
 * exit code: 1 when the Lisp file was written and 2 otherwise, including the manual-export button,
 * which writes nothing. The tree is built once, in the constructor, and each node's Tag is the
 * only link between the display and the export.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace NEX
{
    public partial class NEX_FORM : Form
    {
        /// <summary>
        /// Exit code handed to Environment.Exit: 1 after a successful export, 2 when nothing was
        /// written.
        /// </summary>
        public int _mode;
        /// <summary>
        /// Copied from Program.dataFile when the form is constructed, so Main must set that value
        /// before creating the form.
        /// </summary>
        public string _dataIn = Program.dataFile;
        /// <summary>
        /// File name only; ExportSSGET places it in the directory of _dataIn.
        /// </summary>
        public string _dataOut = "NEX.lsp";

        /// <summary>
        /// Nodes of every level that are currently checked, rebuilt from scratch after each check
        /// change and read by ExportSSGET.
        /// </summary>
        List<TreeNode> _listChecked = new List<TreeNode>();

        public NEX_FORM()
        {
            InitializeComponent();

            // Texts are set after InitializeComponent so they replace the designer placeholders.
            Text = AGK_Translation_Loader.I18n.TXT("@EXPORTSELECTION");
            ckbSelectAll.Text = AGK_Translation_Loader.I18n.TXT("@SELECTALLNODES");
            btnExpSelected.Text = AGK_Translation_Loader.I18n.TXT("@EXPORTSELECTED");
            btnExpManually.Text = AGK_Translation_Loader.I18n.TXT("@EXPORTMANUALLY");
            ckbExpandCollapseAll.Text = AGK_Translation_Loader.I18n.TXT("@EXPANDCOLLAPSE");

            LoadDataAndPopulateTreeView();
        }

        private void LoadDataAndPopulateTreeView()
        {
            ObjectTypes.TranslateTypes();
            // Records with the same client, farm and field become one top-level node, sorted by
            // those three keys in that order.
            var data3Level = ReadNexDataFile()
                .GroupBy(x => new
                {
                    x.AGKEXP_CLIENT,
                    x.AGKEXP_FARM,
                    x.AGKEXP_FIELD,
                })
                .OrderBy(x => x.Key.AGKEXP_CLIENT)
                .ThenBy(x => x.Key.AGKEXP_FARM)
                .ThenBy(x => x.Key.AGKEXP_FIELD)
                .ToList();

            tree.BeginUpdate();

            foreach (var _3level in data3Level)
            {
                // Top-level label, for example "C1  |  Farm  |  F3" with two spaces around each
                // bar.
                string seachCode = _3level.Key.AGKEXP_CLIENT + "  |  " + _3level.Key.AGKEXP_FARM + "  |  " + _3level.Key.AGKEXP_FIELD;
                TreeNode _3rootNode = tree.Nodes.Add(seachCode);
                _3rootNode.ForeColor = System.Drawing.Color.Red;
                _3rootNode.BackColor = System.Drawing.Color.Yellow;

                // Ordering by "Key == X" puts false before true, so each listed type sorts after
                // the types named in the later ThenBy calls. The final order is: unlisted types,
                // BEX, HBE, BIN, HBI, ADA, CAB, LAB, then FLG last.
                foreach (var category4 in _3level.ToList()
                    .GroupBy(x => x.AGKEXP_TYPE)
                    .OrderBy(x => x.Key == "FLG")
                    .ThenBy(x => x.Key == "LAB")
                    .ThenBy(x => x.Key == "CAB")
                    .ThenBy(x => x.Key == "ADA")
                    .ThenBy(x => x.Key == "HBI")
                    .ThenBy(x => x.Key == "BIN")
                    .ThenBy(x => x.Key == "HBE")
                    .ThenBy(x => x.Key == "BEX")
                    )
                {
                    string shortName = category4.Key;

                    // The count is every record of this type in the field, not the number of
                    // distinct names.
                    TreeNode _1rootNode = _3rootNode.Nodes.Add(ObjectTypes.TranslateType(shortName) + "   (" + category4.Count().ToString() + ")");
                    // Keeps the first record of each DATA_NAME, so repeated names are exported
                    // once through this node's Tag.
                    var datas = category4
                        .GroupBy(x => x.DATA_NAME)
                        .Select(x => x.First())
                        .OrderBy(x => x.DATA_NAME)
                        .ToList();

                    _1rootNode.Tag = datas;

                    // ADA types get one child node per distinct DATA_NAME inside each group.
                    if (category4.Key.ToUpperInvariant() == "ADA")
                    {
                        foreach (var data1 in category4
                           .GroupBy(x => x.AGKEXP_GROUP)
                           .ToList()
                           .OrderBy(x => x.Key)
                           .ToList())
                        {
                            var __data = data1
                           .GroupBy(x => x.DATA_NAME)
                           .Select(x => x.First())
                           .ToList();

                            foreach (var data2 in __data)
                            {
                                // A name equal to the translated @JD_EXP_CURVA text is shown only
                                // when it is the sole name in its group. For example, names
                                // {Curva, A1} add only A1, while {Curva} alone adds Curva.
                                if (!(__data.Count > 1 & data2.DATA_NAME.ToUpperInvariant() == AGK_Translation_Loader.I18n.TXT("@JD_EXP_CURVA").ToUpperInvariant()))
                                {
                                    string textName;
                                    // An empty name is shown with the @JD_EXP_CURVA text instead.
                                    if (!string.IsNullOrEmpty(data2.DATA_NAME))
                                    {
                                        textName = data2.DATA_NAME;
                                    }
                                    else
                                    {
                                        textName = AGK_Translation_Loader.I18n.TXT("@JD_EXP_CURVA");
                                    }

                                    // Each child carries a one-record list. The count shown is all
                                    // records in the group, so every child of one group shows the
                                    // same number.
                                    _1rootNode.Nodes.Add(textName + "   (" + data1.Count().ToString() + ")").Tag = new List<NEX_OBJ>() { data2 };
                                    // Once a child exists, the type node's Tag is cleared so that
                                    // checking both parent and child does not export the same
                                    // records twice. If every name was skipped, the type node
                                    // keeps its list.
                                    _1rootNode.Tag = null;
                                }
                            }
                        }
                    }
                }
            }

            ExpandCollapseAll(tree, true);
            tree.EndUpdate();

            // The tree is left out of keyboard tab focus.
            tree.TabStop = false;
        }

        /// <summary>
        /// Escapes backslash before double quote so the value can sit inside a Lisp string literal.
        /// For example, a"b\c becomes a\"b\\c. Null or empty input is returned unchanged.
        /// </summary>
        private static string LispText(string value)
        {
            if (string.IsNullOrEmpty(value)) return value;

            return value.Replace("\\", "\\\\").Replace("\"", "\\\"");
        }

        /// <summary>
        /// Gathers the records from the Tags of checked nodes. Top-level nodes, and type nodes that
        /// have children, have a null Tag and add nothing.
        /// </summary>
        private int ExportSSGET()
        {
            // Stays 2 unless the file is written; an exception anywhere in the try leaves it at 2.
            int mode = 2;

            try
            {
                List<NEX_OBJ> listExport = new List<NEX_OBJ>();
                foreach (var item in _listChecked)
                {
                    if (item.Tag != null)
                    {
                        listExport.AddRange((List<NEX_OBJ>)item.Tag);
                    }
                }

                if (listExport.Count > 0)
                {
                    List<string> scrLine = new List<string>();

                    scrLine.Add("(setq SEL");

                    // Builds (setq SEL (ssget "X" (append (list NOT-clause (OR ...)) (OR
                    // (fllv))))). The NOT clause keeps out entities whose group 40 equals the
                    // literal given.
                    scrLine.Add("  (ssget \"X\"" + Environment.NewLine + "    (append" + Environment.NewLine + "      (list ");
                    scrLine.Add("        (cons -4 \"<NOT\")(cons 40 50.44)(cons -4 \"NOT>\")" + Environment.NewLine + "        (cons -4 \"<OR\")");

                    foreach (var item in listExport)
                    {
                        // Backquote before # escapes it in ssget wildcard matching, so the
                        // separators match a literal #.
                        string code = item.AGKEXP_CLIENT + "`#" + item.AGKEXP_FARM + "`#" + item.AGKEXP_FIELD + "`#" + item.AGKEXP_GROUP + "`#" + item.AGKEXP_TYPE;
                        string data_name = "*" + item.DATA_NAME;

                        string ajust = string.Empty;

                        switch (item.AGKEXP_TYPE)
                        {
                            case "ADA":
                                // With both a name and a begin part, the record must match its
                                // full code and also have an AGKDATA entry. Because data_name is
                                // set to "*", any AGKDATA string matches.
                                if (!string.IsNullOrEmpty(item.DATA_NAME) & !string.IsNullOrEmpty(item.DATA_BEGIN))
                                {
                                    data_name = "*";
                                    ajust = "          (cons -4 \"<AND\")(list -3 (list \"AGKEXPORT\" (cons 1000 \"" + LispText(code) + "\")))(list -3 (list \"AGKDATA\" (cons 1000 \"" + data_name + "\")))(cons -4 \"AND>\")";
                                }
                                else
                                {
                                    ajust = "          (list -3 (list \"AGKEXPORT\" (cons 1000 \"" + LispText(code) + "\")))";
                                }
                                break;

                            case "FLG":
                                // Flags are not filtered by code: any POINT entity carrying
                                // AGKEXPORT data matches.
                                ajust = "          (cons -4 \"<AND\")(cons 0 \"POINT\")(list -3 (list \"AGKEXPORT\"))(cons -4 \"AND>\")";
                                break;

                            default:
                                // Other types replace the group with *, so entities of any group
                                // in that field and type match.
                                code = item.AGKEXP_CLIENT + "`#" + item.AGKEXP_FARM + "`#" + item.AGKEXP_FIELD + "`#*`#" + item.AGKEXP_TYPE;
                               
                                ajust = "          (list -3 (list \"AGKEXPORT\" (cons 1000 \"" + LispText(code) + "\")))";
                                break;
                        }

                        scrLine.Add(ajust);
                    }

                    // Closes the OR of per-record filters and adds a second OR group built from
                    // whatever (fllv) returns at load time in Lisp.
                    scrLine.Add("        (cons -4 \"OR>\")" + Environment.NewLine + "      )" + Environment.NewLine
                            + "      (append (list (cons -4 \"<OR\"))" + Environment.NewLine
                            + "      (fllv)" + Environment.NewLine
                            + "      (list (cons -4 \"OR>\")))" + Environment.NewLine
                            + "    )" + Environment.NewLine + "  )" + Environment.NewLine + ")");

                    // The output goes into the input file's directory. Encoding.Default writes
                    // with the system's default code page, the same encoding used for reading.
                    var _dataOut_ = Path.GetDirectoryName(_dataIn);
                    File.Delete(Path.Combine(_dataOut_, _dataOut));
                    File.WriteAllLines(Path.Combine(_dataOut_, _dataOut), scrLine, Encoding.Default);
                    mode = 1;
                }
            }
            catch
            {
            }

            return mode;
        }

        /// <summary>
        /// Parses one record per line. A failure in reading, such as a missing file, ends the loop
        /// and returns the records parsed so far, possibly none, which leaves the tree empty.
        /// </summary>
        public List<NEX_OBJ> ReadNexDataFile()
        {
            List<NEX_OBJ> rawData = new List<NEX_OBJ>();

            try
            {
                foreach (var item in File.ReadAllLines(_dataIn, Encoding.Default))
                {
                    rawData.Add(NEX_OBJ.ToNEX(item));
                }
            }
            catch
            {
            }

            return rawData;
        }

        #region EventsTree

        /// <summary>
        /// When a node's Checked value changes in code, the control raises this event again for
        /// that node. Checking a top-level node therefore cascades: its type nodes get case 1, and
        /// their children get case 2. Blue text marks checked items, and black marks unchecked
        /// ones.
        /// </summary>
        private void tree_AfterCheck(object sender, TreeViewEventArgs e)
        {
            var checkedNode = e.Node;
            int nodeInt = checkedNode.Level;

            switch (nodeInt)
            {
                case 0:
                    foreach (TreeNode rb in checkedNode.Nodes)
                    {
                        // A type node with children is ticked, but only its children are
                        // recoloured.
                        if (rb.Nodes.Count > 0)
                        {
                            rb.Checked = e.Node.Checked;

                            foreach (TreeNode item in rb.Nodes)
                            {
                                item.Checked = e.Node.Checked;

                                if (checkedNode.Checked)
                                {
                                    item.ForeColor = System.Drawing.Color.Blue;
                                }
                                else
                                {
                                    item.ForeColor = System.Drawing.Color.Black;
                                }
                            }
                        }
                        else
                        {
                            rb.Checked = e.Node.Checked;

                            if (checkedNode.Checked)
                            {
                                rb.ForeColor = System.Drawing.Color.Blue;
                            }
                            else
                            {
                                rb.ForeColor = System.Drawing.Color.Black;
                            }
                        }
                    }
                    break;

                case 1:
                    // A type node with children passes its state down to them; a leaf type node
                    // just recolours itself.
                    if (checkedNode.Nodes.Count > 0)
                    {

                        foreach (TreeNode item in checkedNode.Nodes)
                        {
                            item.Checked = e.Node.Checked;

                            if (checkedNode.Checked)
                            {
                                item.ForeColor = System.Drawing.Color.Blue;
                            }
                            else
                            {
                                item.ForeColor = System.Drawing.Color.Black;
                                
                            }
                        }
                    }
                    else
                    {
                        if (checkedNode.Checked)
                        {
                            e.Node.ForeColor = System.Drawing.Color.Blue;
                        }
                        else
                        {
                            e.Node.ForeColor = System.Drawing.Color.Black;
                        }
                    }
                    break;

                case 2:

                    if (checkedNode.Checked)
                    {
                        e.Node.ForeColor = System.Drawing.Color.Blue;
                    }
                    else
                    {
                        e.Node.ForeColor = System.Drawing.Color.Black;
                    }
                    break;
            }

            // The list is rebuilt by a full scan on every change, including each nested change
            // raised during a cascade.
            _listChecked = new List<TreeNode>();
            FindCheckedNodes(_listChecked, tree.Nodes);

            if (_listChecked.Count > 0)
            {
                btnExpSelected.Enabled = true;
            }
            else
            {
                btnExpSelected.Enabled = false;
                // Clearing Select All when nothing is checked raises its CheckedChanged, which
                // runs UncheckAllNodes over a tree that is already unchecked.
                ckbSelectAll.Checked = false;
            }
        }

        private void ckbExpandCollapseAll_CheckedChanged(object sender, EventArgs e)
        {
            ExpandCollapseAll(tree, ckbExpandCollapseAll.Checked);
        }

        private void ExpandCollapseAll(TreeView treeView, bool check)
        {
            if (check)
            {
                treeView.ExpandAll();
            }
            else
            {
                treeView.CollapseAll();
            }

            // Scrolls back to the first node after expanding or collapsing; it is skipped for an
            // empty tree.
            if (treeView.Nodes.Count > 0)
            {
                treeView.Nodes[0].EnsureVisible();
            }
        }

        private void ckbSelectAll_CheckedChanged(object sender, EventArgs e)
        {
            if (ckbSelectAll.Checked)
            {
                CheckAllNodes(tree.Nodes);
            }
            else
            {
                UncheckAllNodes(tree.Nodes);
            }
        }

        private void tree_AfterSelect(object sender, TreeViewEventArgs e)
        {
            // Clearing the selection at once means no node stays highlighted; only the check boxes
            // show state.
            tree.SelectedNode = null;
        }

        public void CheckAllNodes(TreeNodeCollection nodes)
        {
            foreach (TreeNode rootNode in nodes)
            {
                //Mark the searchNode and all of its child nodes as checked
                rootNode.Checked = true;
                // Setting the root first fires the AfterCheck cascade; CheckChildren then sets
                // every descendant explicitly.
                CheckChildren(rootNode, true);
            }
        }

        public void UncheckAllNodes(TreeNodeCollection nodes)
        {
            foreach (TreeNode rootNode in nodes)
            {
                rootNode.Checked = false;
                CheckChildren(rootNode, false);
            }
        }

        private void CheckChildren(TreeNode rootNode, bool isChecked)
        {
            foreach (TreeNode node in rootNode.Nodes)
            {
                // Recurses before setting the node itself, so the deepest nodes change first.
                CheckChildren(node, isChecked);
                node.Checked = isChecked;
            }
        }

        private void FindCheckedNodes(List<TreeNode> checked_nodes, TreeNodeCollection nodes)
        {
            //  Loop through nodes on this level.
            foreach (TreeNode node in nodes)
            {
                //  If this one is checked, add it to the list.
                if (node.Checked) checked_nodes.Add(node);

                //  Recursively search child nodes.
                FindCheckedNodes(checked_nodes, node.Nodes);
            }
        }
        #endregion

        private void btnExpSelected_Click(object sender, EventArgs e)
        {
            // The exit code comes from ExportSSGET: 1 when the file was written, 2 when nothing
            // was checked with data or writing failed.
            _mode = ExportSSGET();
            Environment.Exit(_mode);
        }

        private void btnExpManually_Click(object sender, EventArgs e)
        {
            // Ends with 2 without writing any file.
            _mode = 2;
            Environment.Exit(_mode);
        }

        private void NEX_FORM_FormClosing(object sender, FormClosingEventArgs e)
        {
            _mode.ToString();
        }
    }
}

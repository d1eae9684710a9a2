/*
 * Drives a dialog that a command has opened, chosen by scenario name. Work sets controls reached
 * through Field, invokes handlers by name through Click, and prints results to the console for the
 * test to compare. Groups prints the group list and is called before and after actions, so the
 * printed lines show what each action changed. The cases share no state and each works only on the
 * form passed in. A name with no case, including null, leaves the dialog untouched and says so.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using static MELROVAN.Tests.Driver;

namespace MELROVAN.Tests
{
    // What the tests do with a dialog a command opened, by ACAD_SCENARIO name; results are printed for the test to read.
    static class Scenarios
    {
        /// <summary>
        /// Prints one line per row of lvGrupos whose fourth column (SubItems[3]) is not empty.
        /// Enumerable.Range(3, 7) yields indices 3 through 9, so seven columns are joined with "|".
        /// Skipped rows still advance i, so the output can read GROUP 0 and then GROUP 2. Every row
        /// needs at least four subitems for the check, and every printed row needs ten, or the
        /// indexer throws.
        /// </summary>
        static void Groups(Form f)
        {
            var lv = Field<ListView>(f, "lvGrupos");
            for (int i = 0; i < lv.Items.Count; i++)
                if (lv.Items[i].SubItems[3].Text != "")
                    Console.WriteLine("GROUP " + i + ": " + string.Join("|", Enumerable.Range(3, 7).Select(k => lv.Items[i].SubItems[k].Text)));
        }

        /// <summary>
        /// Within each case the order is deliberate: control values are set before the Click that
        /// is meant to see them, and prints come after the action they report.
        /// </summary>
        public static void Work(string scenario, Form form)
        {
            switch (scenario)
            {
                case "class-layer":
                    {
                        // CFT typed into the combos, group row 1 selected, layer TALHOES put into it
                        Field<ComboBox>(form, "cbCLI").Text = "CLI1";
                        Field<ComboBox>(form, "cbFAZ").Text = "FAZ1";
                        Field<ComboBox>(form, "cbTAL").Text = "TAL1";
                        Field<ComboBox>(form, "cbGLE").Text = "G1";
                        var lv = Field<ListView>(form, "lvGrupos");
                        lv.Items[1].Selected = true;
                        // Lets queued window messages be processed after the row selection and
                        // before the layer combo's items and Enabled flag are printed.
                        Application.DoEvents();
                        var cb = Field<ComboBox>(form, "cbLayers");
                        // Items are joined through their ToString, giving output such as "LAYERS
                        // A,B enabled=True".
                        Console.WriteLine("LAYERS " + string.Join(",", cb.Items.Cast<object>()) + " enabled=" + cb.Enabled);
                        cb.SelectedItem = "TALHOES";
                        Click(form, "btnLayers_Click");
                        Groups(form);
                        break;
                    }
                case "class-remove":
                    {
                        // The group list is printed before and after the removal, split by the
                        // AFTER line, so the test can compare the two blocks.
                        Groups(form);
                        Field<ListView>(form, "lvGrupos").Items[1].Selected = true;
                        Click(form, "button2_Click");
                        Console.WriteLine("AFTER");
                        Groups(form);
                        break;
                    }
                case "class-theme":
                    {
                        // thematic map by type, then its legend table
                        Click(form, "button6_Click");
                        var leg = Field<ListView>(form, "lvLeg");
                        foreach (ListViewItem it in leg.Items)
                            Console.WriteLine("LEGEND " + string.Join("|", it.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text)));
                        Click(form, "btnLegenda_Click");
                        break;
                    }
                case "class-limits":
                    {
                        // limits tab: count limit on, 2 objects a group, then split into groups
                        Field<CheckBox>(form, "chkLimQtd").Checked = true;
                        // NumericUpDown.Value throws ArgumentOutOfRangeException if 2 lies outside
                        // the control's Minimum..Maximum range.
                        Field<NumericUpDown>(form, "nrLimQtd").Value = 2;
                        Click(form, "btnClaDiv_Click_1");
                        Groups(form);
                        break;
                    }
                case "form2":
                    {
                        Field<TextBox>(form, "txtStep").Text = "45";
                        Field<TextBox>(form, "txtSpacing").Text = "20";
                        Click(form, "button1_Click");
                        var grid = Field<DataGridView>(form, "dataGridLines");
                        // The count is printed first so the test knows how many ROW lines follow.
                        Console.WriteLine("ROWS " + grid.Rows.Count);
                        foreach (DataGridViewRow r in grid.Rows)
                            Console.WriteLine("ROW " + string.Join("|", r.Cells.Cast<DataGridViewCell>().Select(c => Convert.ToString(c.Value))));
                        // Clearing first leaves the first row as the only selected row when
                        // button2_Click runs.
                        grid.ClearSelection();
                        grid.Rows[0].Selected = true;
                        Click(form, "button2_Click");
                        break;
                    }
                case "form2-one-range":
                    {
                        // one slope threshold: two range columns, up to 3 % and above it
                        Field<TextBox>(form, "textSlopeR").Text = "3";
                        Field<TextBox>(form, "txtStep").Text = "90";
                        Click(form, "button1_Click");
                        foreach (DataGridViewRow r in Field<DataGridView>(form, "dataGridLines").Rows)
                            Console.WriteLine("ROW " + string.Join("|", r.Cells.Cast<DataGridViewCell>().Select(c => Convert.ToString(c.Value))));
                        break;
                    }
                case "form2-outputs":
                    {
                        // sweep, keep the parameters as the default, then the table and the polar graph
                        Field<TextBox>(form, "txtStep").Text = "30";
                        Click(form, "button1_Click");
                        Click(form, "btnPadrao_Click");
                        Click(form, "btnTable_Click");
                        Click(form, "btnGraph_Click");
                        break;
                    }
                case "class-type":
                    {
                        // object type FLAG (cbTipo position 8) given to the picked points
                        Field<ComboBox>(form, "cbTipo").SelectedIndex = 8;
                        Click(form, "button4_Click");
                        break;
                    }
                case "class-rename-layer":
                    {
                        // every classified object onto a layer named after its plot (answered Yes)
                        Click(form, "button8_Click_1");
                        break;
                    }
                case "class-cft":
                    {
                        // a new client typed and left, then a farm, then the client archived
                        var cli = Field<ComboBox>(form, "cbCLI");
                        cli.Text = "novo";
                        Click(form, "cbCLI_Leave");
                        Field<ComboBox>(form, "cbFAZ").Text = "sede";
                        Click(form, "cbFAZ_Leave");
                        // The list is printed before and after pctdelCLI_Click, so the two CLIENTS
                        // lines show what the handler removed.
                        Console.WriteLine("CLIENTS " + string.Join(",", cli.Items.Cast<object>()));
                        cli.SelectedItem = "VELHO";
                        Click(form, "pctdelCLI_Click");
                        Console.WriteLine("CLIENTS " + string.Join(",", cli.Items.Cast<object>()));
                        // limits kept as AGE settings
                        Field<CheckBox>(form, "chkLimVer").Checked = true;
                        // As with any NumericUpDown, 777 must lie within Minimum..Maximum or the
                        // setter throws.
                        Field<NumericUpDown>(form, "nrLimVer").Value = 777;
                        break;
                    }
                case "class-recognise":
                    {
                        Click(form, "btnReconhecer_Click");
                        Groups(form);
                        break;
                    }
                default:
                    // Any scenario string with no case above, null included, reaches here.
                    Console.WriteLine("(dialog closed untouched)");
                    break;
            }
        }
    }
}

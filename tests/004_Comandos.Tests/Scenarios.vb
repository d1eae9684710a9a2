Imports System.Windows.Forms

' Works a dialog through its own controls. A step is a list of actions separated by ";":
'   Name=value   types a text, ticks a check box (True/False), sets a number or picks a combo item (its index);
'   rows=0,2,5   selects those rows of the form's grid;
'   ?Name        prints the rows of the grid Name ("ROWS n", then one line per row);
'   !Name        clicks the button Name;
'   close        closes the dialog as its title-bar button does.
Module Scenarios
    Friend Function Ctl(f As Form, name As String) As Object
        Dim p = f.GetType().GetProperty(name, Driver.Any)
        If p IsNot Nothing Then Return p.GetValue(f)
        Return f.GetType().GetField(name, Driver.Any).GetValue(f)
    End Function

    Sub Work(scenario As String, f As Form)
        For Each a In scenario.Split(";"c)
            a = a.Trim()
            If a.Length = 0 Then Continue For
            Console.WriteLine("STEP " & a)
            If a = "close" Then
                f.Close()
            ElseIf a.StartsWith("!") Then
                Dim b As Button = Ctl(f, a.Substring(1))
                b.PerformClick()
            ElseIf a.StartsWith("?") Then
                Dim g As DataGridView = Ctl(f, a.Substring(1))
                Dim n = g.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToList()
                Console.WriteLine("ROWS " & n.Count)
                For Each r In n
                    Console.WriteLine("ROW " & String.Join(";", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.Value))))
                Next
            Else
                Dim k = a.Substring(0, a.IndexOf("="c)), v = a.Substring(a.IndexOf("="c) + 1)
                If k = "rows" Then
                    Dim g = f.Controls.OfType(Of DataGridView)().First()
                    g.ClearSelection()
                    For Each i In v.Split(","c)
                        g.Rows(CInt(i)).Selected = True
                    Next
                    Continue For
                End If
                Dim c = Ctl(f, k)
                If TypeOf c Is CheckBox Then
                    CType(c, CheckBox).Checked = Boolean.Parse(v)
                ElseIf TypeOf c Is NumericUpDown Then
                    CType(c, NumericUpDown).Value = Decimal.Parse(v, Globalization.CultureInfo.InvariantCulture)
                ElseIf TypeOf c Is TrackBar Then
                    CType(c, TrackBar).Value = CInt(v)
                ElseIf TypeOf c Is ComboBox Then
                    CType(c, ComboBox).SelectedIndex = CInt(v)
                Else
                    CType(c, Control).Text = v
                End If
            End If
            Application.DoEvents()
        Next
    End Sub
End Module

Imports System.Reflection
Imports System.Windows.Forms

' Runs in a process of its own: starts ComparaSup as a user would (its My application start), and once
' Form1 is open picks the planned field CMP_PLAN and the executed field CMP_EXE in the two lists, as a user
' does, then clicks CMP_CLICK ("Analisar", Button4, by default). Message boxes are answered with OK; a file
' dialog gets CMP_SAVE typed as the file name and is answered with its default button. The program ends
' itself with End where its handler says so.
Module Driver
    <STAThread>
    Sub Main()
        Dim timer As New Timer With {.Interval = 300}
        Dim clicked As Boolean = False
        AddHandler timer.Tick,
            Sub()
                ' The window opened last is the one on top.
                For Each other As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) Not TypeOf f Is ComparaSup.Form1).Reverse().ToList()
                    Console.WriteLine("WINDOW " & other.Text)
                    For Each box In Descendants(other).OfType(Of ComboBox)().Where(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                        box.Text = Environment.GetEnvironmentVariable("CMP_SAVE")
                    Next
                    If other.AcceptButton IsNot Nothing Then
                        other.BeginInvoke(New Action(AddressOf other.AcceptButton.PerformClick))
                    Else
                        other.BeginInvoke(New Action(AddressOf other.Close))
                    End If
                    Return
                Next
                If clicked Then Return
                For Each form As Form In Application.OpenForms
                    ' The form is in the list before its Load has filled the field lists.
                    If TypeOf form Is ComparaSup.Form1 AndAlso form.Visible AndAlso (Environment.GetEnvironmentVariable("CMP_PLAN") Is Nothing OrElse Ctl(Of ListBox)(form, "cmp_plan").Items.Count > 0) Then
                        clicked = True
                        Console.WriteLine("FIELDS " & String.Join(",", Ctl(Of ListBox)(form, "cmp_plan").Items.Cast(Of String)()))
                        If Environment.GetEnvironmentVariable("CMP_PLAN") IsNot Nothing Then
                            Ctl(Of ListBox)(form, "cmp_plan").SelectedItem = Environment.GetEnvironmentVariable("CMP_PLAN")
                            Ctl(Of ListBox)(form, "cmp_exe").SelectedItem = Environment.GetEnvironmentVariable("CMP_EXE")
                        End If
                        ' Clicked after this tick returns: Mono does not tick a timer again while its handler runs.
                        ' A handler that does not end the program itself leaves it to be closed as a user would.
                        Dim button = Ctl(Of Button)(form, If(Environment.GetEnvironmentVariable("CMP_CLICK"), "Button4"))
                        form.BeginInvoke(New Action(Sub()
                                                        Try
                                                            button.PerformClick()
                                                        Catch ex As Exception
                                                            Console.WriteLine("ERROR " & ex.GetType().Name & ": " & ex.Message)
                                                        End Try
                                                        Console.WriteLine("DONE")
                                                        form.Close()
                                                    End Sub))
                        Return
                    End If
                Next
            End Sub
        timer.Start()
        AddHandler Application.ThreadException, Sub(sender, e) Console.WriteLine("ERROR " & e.Exception.GetType().Name & ": " & e.Exception.Message)
        Try
            GetType(ComparaSup.Form1).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})
        Catch ex As TargetInvocationException
            Console.WriteLine("ERROR " & ex.InnerException.GetType().Name & ": " & ex.InnerException.Message)
        End Try
    End Sub

    Private Iterator Function Descendants(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each d In Descendants(c)
                Yield d
            Next
        Next
    End Function

    Private Function Ctl(Of T)(form As Form, name As String) As T
        Return CType(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(form), T)
    End Function
End Module

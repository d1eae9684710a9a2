Imports System.Reflection
Imports System.Windows.Forms

' Runs in a process of its own: starts ComparaSup as a user would (its My application start), and once
' Form1 is open picks the planned field CMP_PLAN and the executed field CMP_EXE in the two lists, as a user
' does, then clicks "Analisar" (Button4). The program ends itself with End when the images are made.
Module Driver
    <STAThread>
    Sub Main()
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                For Each form As Form In Application.OpenForms
                    ' The form is in the list before its Load has filled the field lists.
                    If TypeOf form Is ComparaSup.Form1 AndAlso form.Visible AndAlso Ctl(Of ListBox)(form, "cmp_plan").Items.Count > 0 Then
                        timer.Stop()
                        Console.WriteLine("FIELDS " & String.Join(",", Ctl(Of ListBox)(form, "cmp_plan").Items.Cast(Of String)()))
                        Ctl(Of ListBox)(form, "cmp_plan").SelectedItem = Environment.GetEnvironmentVariable("CMP_PLAN")
                        Ctl(Of ListBox)(form, "cmp_exe").SelectedItem = Environment.GetEnvironmentVariable("CMP_EXE")
                        Ctl(Of Button)(form, "Button4").PerformClick()
                        Return
                    End If
                Next
            End Sub
        timer.Start()
        Try
            GetType(ComparaSup.Form1).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}})
        Catch ex As TargetInvocationException
            Console.WriteLine("ERROR " & ex.InnerException.GetType().Name & ": " & ex.InnerException.Message)
        End Try
    End Sub

    Private Function Ctl(Of T)(form As Form, name As String) As T
        Return CType(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(form), T)
    End Function
End Module

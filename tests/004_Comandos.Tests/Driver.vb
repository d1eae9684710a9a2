Imports System.Reflection
Imports System.Windows.Forms
Imports AcadStandIn

' Runs in a process of its own: the stand-in host's Main with the test's arguments. Message boxes are printed and
' answered OK (questions Yes); each dialog a command opens is worked through its own controls by the next step of the
' scenario in ACAD_SCENARIO (steps separated by "|").
Module Driver
    Friend Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    Private steps As New Queue(Of String)
    Private ReadOnly worked As New HashSet(Of Form)

    <STAThread>
    Function Main(args As String()) As Integer
        For Each s In If(Environment.GetEnvironmentVariable("ACAD_SCENARIO"), "").Split("|"c)
            If s.Length > 0 Then steps.Enqueue(s)
        Next
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If f.GetType().Name = "MessageBoxForm" Then
                                           Console.WriteLine("MESSAGE " & f.Text & ": " & Convert.ToString(f.GetType().GetField("msgbox_text", Any)?.GetValue(f)))
                                           f.DialogResult = If(f.Controls.OfType(Of Button)().Count() > 1, DialogResult.Yes, DialogResult.OK)
                                       ElseIf f.Modal AndAlso Not worked.Contains(f) Then
                                           ' a dialog the plug-in shows itself with ShowDialog
                                           worked.Add(f)
                                           Console.WriteLine("DIALOG " & f.GetType().Name & " (modal)")
                                           Scenarios.Work(NextStep(), f)
                                       End If
                                   Next
                               End Sub
        timer.Start()
        AcadHost.DialogHandler = Function(form, modal)
                                     Console.WriteLine("DIALOG " & form.GetType().Name & If(modal, " (modal)", " (modeless)"))
                                     worked.Add(form)
                                     form.Show()
                                     Application.DoEvents()
                                     Scenarios.Work(NextStep(), form)
                                     Application.DoEvents()
                                     If Not form.IsDisposed Then form.Close()
                                     Return form.DialogResult
                                 End Function
        Return AcadHost.Main(args)
    End Function

    Private Function NextStep() As String
        Return If(steps.Count > 0, steps.Dequeue(), "")
    End Function

    Friend Function Field(o As Object, name As String) As Object
        Return o.GetType().GetField(name, Any).GetValue(o)
    End Function
End Module

' Start of the program: Form1 is the main form.
Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ComparaSup.Form1
        End Sub
    End Class
End Namespace

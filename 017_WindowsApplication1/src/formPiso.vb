''' <summary>
''' Progress window; its Button1_Click runs End, which terminates the entire application.
''' </summary>
Public Class formPiso

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


        End

    End Sub
End Class

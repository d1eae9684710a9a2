''' <summary>
''' Progress window whose Label1 and Barra formPrinc updates; Button1_Click ends the application.
''' </summary>
Public Class formPiso

    Private Sub Button1_Click(sender As Object, e As EventArgs)

        End

    End Sub
End Class

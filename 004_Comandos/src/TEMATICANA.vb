Imports System
Imports System.IO

Public Class TEMATICANA
    Private Sub TEMATICANA_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Any failure here is written to the console and shown in a message box; the form still opens.
            Using sr As New StreamReader("f:\EXEMPLO-CYM_160120.CSV")
                Dim line As String = sr.ReadLine
                Dim words As String() = line.Split(New Char() {","c})
                While line <> Nothing
                    line = sr.ReadLine
                End While

            End Using
        Catch ex As Exception
            Console.WriteLine("Erro de leitura")
            Console.WriteLine(ex.Message)
            System.Windows.Forms.MessageBox.Show("Erro de leitura" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Escape without modifier keys cancels and closes the dialog; every key, Escape included,
    ''' still reaches the base handler.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        'permite fechar o formulário no meio da execução
        If Control.ModifierKeys = 0 AndAlso keyData = Keys.Escape Then
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        End If
        Return MyBase.ProcessDialogKey(keyData)
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

    End Sub
End Class

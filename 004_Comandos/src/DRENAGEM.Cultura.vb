Partial Public Class DRENAGEM
    ' Culture of the texts TXT reads from the Idioma resources: the plug-in's own (Comandos.myCultureInfo).
    Private Shared ReadOnly Property myCultureInfo As System.Globalization.CultureInfo
        Get
            Return Comandos.myCultureInfo
        End Get
    End Property
End Class

Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  Uma classe de recurso de tipo de alta segurança, para pesquisar cadeias de caracteres localizadas etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Idioma
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New()
        End Sub
        
        '''<summary>
        '''  Retorna a instância de ResourceManager armazenada em cache usada por essa classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Comandos.Idioma", GetType(Idioma).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Substitui a propriedade CurrentUICulture do thread atual para todas as
        '''  pesquisas de recursos que usam essa classe de recurso de tipo de alta segurança.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property cmd_DRENAGEM() As String
            Get
                Return ResourceManager.GetString("cmd_DRENAGEM", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_Label1() As String
            Get
                Return ResourceManager.GetString("cmd_Label1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_Label4() As String
            Get
                Return ResourceManager.GetString("cmd_Label4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_Label5() As String
            Get
                Return ResourceManager.GetString("cmd_Label5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_Label6() As String
            Get
                Return ResourceManager.GetString("cmd_Label6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_sair() As String
            Get
                Return ResourceManager.GetString("cmd_sair", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_SIMULAR() As String
            Get
                Return ResourceManager.GetString("cmd_SIMULAR", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string1() As String
            Get
                Return ResourceManager.GetString("cmd_string1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string10() As String
            Get
                Return ResourceManager.GetString("cmd_string10", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string11() As String
            Get
                Return ResourceManager.GetString("cmd_string11", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string12() As String
            Get
                Return ResourceManager.GetString("cmd_string12", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string13() As String
            Get
                Return ResourceManager.GetString("cmd_string13", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string14() As String
            Get
                Return ResourceManager.GetString("cmd_string14", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string15() As String
            Get
                Return ResourceManager.GetString("cmd_string15", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string16() As String
            Get
                Return ResourceManager.GetString("cmd_string16", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string17() As String
            Get
                Return ResourceManager.GetString("cmd_string17", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string18() As String
            Get
                Return ResourceManager.GetString("cmd_string18", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string19() As String
            Get
                Return ResourceManager.GetString("cmd_string19", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string2() As String
            Get
                Return ResourceManager.GetString("cmd_string2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string20() As String
            Get
                Return ResourceManager.GetString("cmd_string20", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string21() As String
            Get
                Return ResourceManager.GetString("cmd_string21", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string22() As String
            Get
                Return ResourceManager.GetString("cmd_string22", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string23() As String
            Get
                Return ResourceManager.GetString("cmd_string23", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string24() As String
            Get
                Return ResourceManager.GetString("cmd_string24", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string25() As String
            Get
                Return ResourceManager.GetString("cmd_string25", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string26() As String
            Get
                Return ResourceManager.GetString("cmd_string26", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string27() As String
            Get
                Return ResourceManager.GetString("cmd_string27", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string28() As String
            Get
                Return ResourceManager.GetString("cmd_string28", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string29() As String
            Get
                Return ResourceManager.GetString("cmd_string29", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string3() As String
            Get
                Return ResourceManager.GetString("cmd_string3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string30() As String
            Get
                Return ResourceManager.GetString("cmd_string30", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string31() As String
            Get
                Return ResourceManager.GetString("cmd_string31", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string32() As String
            Get
                Return ResourceManager.GetString("cmd_string32", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string33() As String
            Get
                Return ResourceManager.GetString("cmd_string33", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string34() As String
            Get
                Return ResourceManager.GetString("cmd_string34", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string35() As String
            Get
                Return ResourceManager.GetString("cmd_string35", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string36() As String
            Get
                Return ResourceManager.GetString("cmd_string36", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string37() As String
            Get
                Return ResourceManager.GetString("cmd_string37", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string38() As String
            Get
                Return ResourceManager.GetString("cmd_string38", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string39() As String
            Get
                Return ResourceManager.GetString("cmd_string39", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string4() As String
            Get
                Return ResourceManager.GetString("cmd_string4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string40() As String
            Get
                Return ResourceManager.GetString("cmd_string40", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string41() As String
            Get
                Return ResourceManager.GetString("cmd_string41", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string42() As String
            Get
                Return ResourceManager.GetString("cmd_string42", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string43() As String
            Get
                Return ResourceManager.GetString("cmd_string43", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string44() As String
            Get
                Return ResourceManager.GetString("cmd_string44", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string45() As String
            Get
                Return ResourceManager.GetString("cmd_string45", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string46() As String
            Get
                Return ResourceManager.GetString("cmd_string46", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string47() As String
            Get
                Return ResourceManager.GetString("cmd_string47", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string48() As String
            Get
                Return ResourceManager.GetString("cmd_string48", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string49() As String
            Get
                Return ResourceManager.GetString("cmd_string49", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string5() As String
            Get
                Return ResourceManager.GetString("cmd_string5", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string50() As String
            Get
                Return ResourceManager.GetString("cmd_string50", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string51() As String
            Get
                Return ResourceManager.GetString("cmd_string51", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string52() As String
            Get
                Return ResourceManager.GetString("cmd_string52", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string53() As String
            Get
                Return ResourceManager.GetString("cmd_string53", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string54() As String
            Get
                Return ResourceManager.GetString("cmd_string54", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string55() As String
            Get
                Return ResourceManager.GetString("cmd_string55", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string56() As String
            Get
                Return ResourceManager.GetString("cmd_string56", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string57() As String
            Get
                Return ResourceManager.GetString("cmd_string57", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string58() As String
            Get
                Return ResourceManager.GetString("cmd_string58", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string59() As String
            Get
                Return ResourceManager.GetString("cmd_string59", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string6() As String
            Get
                Return ResourceManager.GetString("cmd_string6", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string60() As String
            Get
                Return ResourceManager.GetString("cmd_string60", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string61() As String
            Get
                Return ResourceManager.GetString("cmd_string61", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string62() As String
            Get
                Return ResourceManager.GetString("cmd_string62", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string63() As String
            Get
                Return ResourceManager.GetString("cmd_string63", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string64() As String
            Get
                Return ResourceManager.GetString("cmd_string64", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string65() As String
            Get
                Return ResourceManager.GetString("cmd_string65", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string66() As String
            Get
                Return ResourceManager.GetString("cmd_string66", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string67() As String
            Get
                Return ResourceManager.GetString("cmd_string67", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string68() As String
            Get
                Return ResourceManager.GetString("cmd_string68", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string69() As String
            Get
                Return ResourceManager.GetString("cmd_string69", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string7() As String
            Get
                Return ResourceManager.GetString("cmd_string7", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string70() As String
            Get
                Return ResourceManager.GetString("cmd_string70", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string71() As String
            Get
                Return ResourceManager.GetString("cmd_string71", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string72() As String
            Get
                Return ResourceManager.GetString("cmd_string72", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string73() As String
            Get
                Return ResourceManager.GetString("cmd_string73", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string74() As String
            Get
                Return ResourceManager.GetString("cmd_string74", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string75() As String
            Get
                Return ResourceManager.GetString("cmd_string75", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string76() As String
            Get
                Return ResourceManager.GetString("cmd_string76", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string77() As String
            Get
                Return ResourceManager.GetString("cmd_string77", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string78() As String
            Get
                Return ResourceManager.GetString("cmd_string78", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string79() As String
            Get
                Return ResourceManager.GetString("cmd_string79", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string8() As String
            Get
                Return ResourceManager.GetString("cmd_string8", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property cmd_string9() As String
            Get
                Return ResourceManager.GetString("cmd_string9", resourceCulture)
            End Get
        End Property
    End Class
End Namespace

namespace ImportaDados {
    /// <summary>
    ///   Uma classe de recurso de tipo de alta segurança para pesquisar cadeias de caracteres localizadas etc.
    /// </summary>
    // Essa classe foi gerada automaticamente pela classe StronglyTypedResourceBuilder
    // através de uma ferramenta como ResGen ou Visual Studio.
    // Para adicionar ou remover um membro, edite o arquivo .ResX e execute ResGen novamente com a
    // opção /str, ou recrie o projeto do VS.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Idioma {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Idioma() {
        }
        
        /// <summary>
        ///   Retorna a instância de ResourceManager armazenada em cache usada por essa classe.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ImportaDados.Idioma", typeof(Idioma).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Substitui a propriedade CurrentUICulture do thread atual para todas as
        ///   pesquisas de recursos que usam essa classe de recurso de tipo de alta segurança.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Aguarde..!!.
        /// </summary>
        internal static string AGUARDE {
            get {
                return ResourceManager.GetString("AGUARDE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Importar Dados Agricolas.
        /// </summary>
        internal static string APPNAME {
            get {
                return ResourceManager.GetString("APPNAME", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a CLIENTE.
        /// </summary>
        internal static string ATT_CLIENTE {
            get {
                return ResourceManager.GetString("ATT_CLIENTE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Clima_0-2.
        /// </summary>
        internal static string ATT_Clima {
            get {
                return ResourceManager.GetString("ATT_Clima", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Consumo_0-0.
        /// </summary>
        internal static string ATT_Consumo {
            get {
                return ResourceManager.GetString("ATT_Consumo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Delta_99-99.
        /// </summary>
        internal static string ATT_Delta {
            get {
                return ResourceManager.GetString("ATT_Delta", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Dir_Vento_3-0.
        /// </summary>
        internal static string ATT_Dir_Vento {
            get {
                return ResourceManager.GetString("ATT_Dir_Vento", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Direcao_7-0.
        /// </summary>
        internal static string ATT_Direcao {
            get {
                return ResourceManager.GetString("ATT_Direcao", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Elevacao_4-1.
        /// </summary>
        internal static string ATT_Elevacao {
            get {
                return ResourceManager.GetString("ATT_Elevacao", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Erro_HGPS_4-2.
        /// </summary>
        internal static string ATT_Erro_HGPS {
            get {
                return ResourceManager.GetString("ATT_Erro_HGPS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Erro_VGPS_4-2.
        /// </summary>
        internal static string ATT_Erro_VGPS {
            get {
                return ResourceManager.GetString("ATT_Erro_VGPS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a FAZENDA.
        /// </summary>
        internal static string ATT_FAZENDA {
            get {
                return ResourceManager.GetString("ATT_FAZENDA", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a FLAG_21-0.
        /// </summary>
        internal static string ATT_FLAG {
            get {
                return ResourceManager.GetString("ATT_FLAG", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Hora_19.
        /// </summary>
        internal static string ATT_Hora {
            get {
                return ResourceManager.GetString("ATT_Hora", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a larg_imp_3-2.
        /// </summary>
        internal static string ATT_Larg_Impl {
            get {
                return ResourceManager.GetString("ATT_Larg_Impl", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a NOME.
        /// </summary>
        internal static string ATT_NOME {
            get {
                return ResourceManager.GetString("ATT_NOME", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a PASSAVEL_0-1.
        /// </summary>
        internal static string ATT_PASSAVEL {
            get {
                return ResourceManager.GetString("ATT_PASSAVEL", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Peso_Umido_0-2.
        /// </summary>
        internal static string ATT_Peso_Umido {
            get {
                return ResourceManager.GetString("ATT_Peso_Umido", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Rendimento_0-0.
        /// </summary>
        internal static string ATT_Rendimento {
            get {
                return ResourceManager.GetString("ATT_Rendimento", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a TALHAO.
        /// </summary>
        internal static string ATT_TALHAO {
            get {
                return ResourceManager.GetString("ATT_TALHAO", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Temp_Ar_3-0.
        /// </summary>
        internal static string ATT_Temp_Ar {
            get {
                return ResourceManager.GetString("ATT_Temp_Ar", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Temp_Solo_4-1.
        /// </summary>
        internal static string ATT_Temp_Solo {
            get {
                return ResourceManager.GetString("ATT_Temp_Solo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a TIPO.
        /// </summary>
        internal static string ATT_TIPO {
            get {
                return ResourceManager.GetString("ATT_TIPO", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Tipo_Sinal_11.
        /// </summary>
        internal static string ATT_Tipo_Sinal {
            get {
                return ResourceManager.GetString("ATT_Tipo_Sinal", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Umid_Ar_3-0.
        /// </summary>
        internal static string ATT_Umid_Ar {
            get {
                return ResourceManager.GetString("ATT_Umid_Ar", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Umid_Col_0-2.
        /// </summary>
        internal static string ATT_Umid_Col {
            get {
                return ResourceManager.GetString("ATT_Umid_Col", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Umid_Solo_4-1.
        /// </summary>
        internal static string ATT_Umid_Solo {
            get {
                return ResourceManager.GetString("ATT_Umid_Solo", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Vel_Veic_0-1.
        /// </summary>
        internal static string ATT_Vel_Veic {
            get {
                return ResourceManager.GetString("ATT_Vel_Veic", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Vel_Vento_4-2.
        /// </summary>
        internal static string ATT_Vel_Vento {
            get {
                return ResourceManager.GetString("ATT_Vel_Vento", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Para importar um arquivo Cabecalho.SWM ou um arquivo ADA&apos;&apos;
        ///selecione no Menu [Arquivo] a opção &apos;&apos;Importar&apos;&apos;..
        /// </summary>
        internal static string btnAbrir_click {
            get {
                return ResourceManager.GetString("btnAbrir_click", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Ir para aplicações.
        /// </summary>
        internal static string btnAplicacoes {
            get {
                return ResourceManager.GetString("btnAplicacoes", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Importar.
        /// </summary>
        internal static string btnImport {
            get {
                return ResourceManager.GetString("btnImport", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Sair.
        /// </summary>
        internal static string btnSair {
            get {
                return ResourceManager.GetString("btnSair", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Interromper.
        /// </summary>
        internal static string btnStop {
            get {
                return ResourceManager.GetString("btnStop", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Adiciona FLAGS.
        /// </summary>
        internal static string ckbFlags {
            get {
                return ResourceManager.GetString("ckbFlags", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à Erro Objeto.
        /// </summary>
        internal static string Erro_1 {
            get {
                return ResourceManager.GetString("Erro_1", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à Objeto não gerado.
        /// </summary>
        internal static string Erro_10 {
            get {
                return ResourceManager.GetString("Erro_10", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à Erro Objeto.
        /// </summary>
        internal static string Erro_11 {
            get {
                return ResourceManager.GetString("Erro_11", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à Objeto não gerado.
        /// </summary>
        internal static string Erro_12 {
            get {
                return ResourceManager.GetString("Erro_12", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à Erro Objeto.
        /// </summary>
        internal static string Erro_13 {
            get {
                return ResourceManager.GetString("Erro_13", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à Objeto não gerado.
        /// </summary>
        internal static string Erro_14 {
            get {
                return ResourceManager.GetString("Erro_14", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 2-Path não existe.
        /// </summary>
        internal static string Erro_2 {
            get {
                return ResourceManager.GetString("Erro_2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 3-Download dos dados falhou.
        /// </summary>
        internal static string Erro_3 {
            get {
                return ResourceManager.GetString("Erro_3", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 4-Renderiza - Erro.
        /// </summary>
        internal static string Erro_4 {
            get {
                return ResourceManager.GetString("Erro_4", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 5-Erro ao Save file.
        /// </summary>
        internal static string Erro_5 {
            get {
                return ResourceManager.GetString("Erro_5", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 6-Erro ao Export polygon.
        /// </summary>
        internal static string Erro_6 {
            get {
                return ResourceManager.GetString("Erro_6", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 7-Erro ao Export3 polygon.
        /// </summary>
        internal static string Erro_7 {
            get {
                return ResourceManager.GetString("Erro_7", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 8-Erro ao Export2 polygon.
        /// </summary>
        internal static string Erro_8 {
            get {
                return ResourceManager.GetString("Erro_8", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 9-Geração dos shapefiles falhou.
        /// </summary>
        internal static string Erro_9 {
            get {
                return ResourceManager.GetString("Erro_9", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 20-Erro na Geração de POLYGON.
        /// </summary>
        internal static string Erro_Boundary1 {
            get {
                return ResourceManager.GetString("Erro_Boundary1", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 21-Erro na Geração de POLYGON.
        /// </summary>
        internal static string Erro_Boundary2 {
            get {
                return ResourceManager.GetString("Erro_Boundary2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 0-Arquivo CAB inválido.
        /// </summary>
        internal static string Erro_CAB1 {
            get {
                return ResourceManager.GetString("Erro_CAB1", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 1-Arquivo Cabecalho.SWM inválido.
        /// </summary>
        internal static string Erro_CAB2 {
            get {
                return ResourceManager.GetString("Erro_CAB2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 2-Arquivo Cabecalho.SWM inválido.
        /// </summary>
        internal static string Erro_CAB3 {
            get {
                return ResourceManager.GetString("Erro_CAB3", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 25-Erro GPS at line.
        /// </summary>
        internal static string Erro_LAB1 {
            get {
                return ResourceManager.GetString("Erro_LAB1", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 26-Erro LABELS at line.
        /// </summary>
        internal static string Erro_LAB2 {
            get {
                return ResourceManager.GetString("Erro_LAB2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 0-Arquivo lab inválido.
        /// </summary>
        internal static string Erro_LAB3 {
            get {
                return ResourceManager.GetString("Erro_LAB3", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Configurações do Arquivo.
        /// </summary>
        internal static string gb1 {
            get {
                return ResourceManager.GetString("gb1", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Adicionar FLAGS.
        /// </summary>
        internal static string gb2 {
            get {
                return ResourceManager.GetString("gb2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Opções.
        /// </summary>
        internal static string gb3 {
            get {
                return ResourceManager.GetString("gb3", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportações.
        /// </summary>
        internal static string gb4 {
            get {
                return ResourceManager.GetString("gb4", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Status da Execução.
        /// </summary>
        internal static string gb5 {
            get {
                return ResourceManager.GetString("gb5", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Erros.
        /// </summary>
        internal static string gb6 {
            get {
                return ResourceManager.GetString("gb6", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Download.
        /// </summary>
        internal static string gb7 {
            get {
                return ResourceManager.GetString("gb7", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Importar da pasta:.
        /// </summary>
        internal static string lbFolder {
            get {
                return ResourceManager.GetString("lbFolder", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Limite.
        /// </summary>
        internal static string lbLimite {
            get {
                return ResourceManager.GetString("lbLimite", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Perfil do Arquivo.
        /// </summary>
        internal static string lbPerfil {
            get {
                return ResourceManager.GetString("lbPerfil", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Unidade.
        /// </summary>
        internal static string lbUnidade {
            get {
                return ResourceManager.GetString("lbUnidade", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Operação interrompida pelo usuário..
        /// </summary>
        internal static string Operacao_Interrompida {
            get {
                return ResourceManager.GetString("Operacao_Interrompida", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando ADA.
        /// </summary>
        internal static string pbrImport_ADA {
            get {
                return ResourceManager.GetString("pbrImport_ADA", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando 1 ADA.
        /// </summary>
        internal static string pbrImport_ADA2 {
            get {
                return ResourceManager.GetString("pbrImport_ADA2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando 2 ADA.
        /// </summary>
        internal static string pbrImport_ADA3 {
            get {
                return ResourceManager.GetString("pbrImport_ADA3", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando CAB.
        /// </summary>
        internal static string pbrImport_CAB {
            get {
                return ResourceManager.GetString("pbrImport_CAB", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando curvas.
        /// </summary>
        internal static string pbrImport_CURVAS {
            get {
                return ResourceManager.GetString("pbrImport_CURVAS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando FLAGs.
        /// </summary>
        internal static string pbrImport_FLAGS {
            get {
                return ResourceManager.GetString("pbrImport_FLAGS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando 1 FLAGs.
        /// </summary>
        internal static string pbrImport_FLAGS2 {
            get {
                return ResourceManager.GetString("pbrImport_FLAGS2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando 2 FLAGs.
        /// </summary>
        internal static string pbrImport_FLAGS3 {
            get {
                return ResourceManager.GetString("pbrImport_FLAGS3", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando LAB.
        /// </summary>
        internal static string pbrImport_LAB {
            get {
                return ResourceManager.GetString("pbrImport_LAB", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando 2 LAB.
        /// </summary>
        internal static string pbrImport_LAB2 {
            get {
                return ResourceManager.GetString("pbrImport_LAB2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando LIM.
        /// </summary>
        internal static string pbrImport_LIMITES {
            get {
                return ResourceManager.GetString("pbrImport_LIMITES", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando 2 LIM.
        /// </summary>
        internal static string pbrImport_LIMITES2 {
            get {
                return ResourceManager.GetString("pbrImport_LIMITES2", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando linhas.
        /// </summary>
        internal static string pbrImport_LINHAS {
            get {
                return ResourceManager.GetString("pbrImport_LINHAS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando PONTOS.
        /// </summary>
        internal static string pbrImport_PONTOS {
            get {
                return ResourceManager.GetString("pbrImport_PONTOS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Processando SWM.
        /// </summary>
        internal static string pbrImport_SWM {
            get {
                return ResourceManager.GetString("pbrImport_SWM", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Verificando arquivos a serem processados.
        /// </summary>
        internal static string pbrImport_Verificando {
            get {
                return ResourceManager.GetString("pbrImport_Verificando", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Curva AB.
        /// </summary>
        internal static string rdbABCurve {
            get {
                return ResourceManager.GetString("rdbABCurve", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar como Linhas.
        /// </summary>
        internal static string rdbABLine {
            get {
                return ResourceManager.GetString("rdbABLine", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Importa SINAIS SWEEP.
        /// </summary>
        internal static string rdbCompleto {
            get {
                return ResourceManager.GetString("rdbCompleto", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar limites com CTL.
        /// </summary>
        internal static string rdbCTL {
            get {
                return ResourceManager.GetString("rdbCTL", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar Guided Swath curves.
        /// </summary>
        internal static string rdbGS {
            get {
                return ResourceManager.GetString("rdbGS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar sinais de guiagem.
        /// </summary>
        internal static string rdbGuidance {
            get {
                return ResourceManager.GetString("rdbGuidance", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar imperatriz.
        /// </summary>
        internal static string rdbImp {
            get {
                return ResourceManager.GetString("rdbImp", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar como 
        ///   linha com indicações de bifurcação e erros.
        /// </summary>
        internal static string rdbLinha {
            get {
                return ResourceManager.GetString("rdbLinha", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar como
        ///   polígonos.
        /// </summary>
        internal static string rdbPoligono {
            get {
                return ResourceManager.GetString("rdbPoligono", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar os sinais GPS dos pontos.
        /// </summary>
        internal static string rdbPonto {
            get {
                return ResourceManager.GetString("rdbPonto", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Gera sinais SWM.
        /// </summary>
        internal static string rdbSWM {
            get {
                return ResourceManager.GetString("rdbSWM", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar vetor trator.
        /// </summary>
        internal static string rdbTrator {
            get {
                return ResourceManager.GetString("rdbTrator", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Exportar curvas de nível.
        /// </summary>
        internal static string rdbZ {
            get {
                return ResourceManager.GetString("rdbZ", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 7 - GPS Digitized.
        /// </summary>
        internal static string SINAL_Digitized {
            get {
                return ResourceManager.GetString("SINAL_Digitized", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 1 - GPS no diff.
        /// </summary>
        internal static string SINAL_NoDiff {
            get {
                return ResourceManager.GetString("SINAL_NoDiff", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 10 - Unknown Signal.
        /// </summary>
        internal static string SINAL_Unknow {
            get {
                return ResourceManager.GetString("SINAL_Unknow", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 0 - Unknown.
        /// </summary>
        internal static string SINAL_UnknownDiff {
            get {
                return ResourceManager.GetString("SINAL_UnknownDiff", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante à 2 - GPS WAAS/EGNOS.
        /// </summary>
        internal static string SINAL_WAAS {
            get {
                return ResourceManager.GetString("SINAL_WAAS", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a SOBRE.
        /// </summary>
        internal static string SOBRE {
            get {
                return ResourceManager.GetString("SOBRE", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Consulta uma cadeia de caracteres localizada semelhante a Versão.
        /// </summary>
        internal static string VERSAO {
            get {
                return ResourceManager.GetString("VERSAO", resourceCulture);
            }
        }
    }
}

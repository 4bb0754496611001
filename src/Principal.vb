Imports WelnoLia.LordaVex

Module Principal

    Public UtilizadorSql, PassWordSql As String

    ''' <summary>
    ''' Bounds in VB are inclusive, so the holiday arrays below have 51 rows of 2 columns.
    ''' </summary>
    Public Const MAX_FERIADOS As Integer = 50       'Número máximo de feriados

#Region "Variáveis para os Feriados"
    Public Feriados(MAX_FERIADOS, 1) As Object
    Public FeriadosDescricao(MAX_FERIADOS, 1) As String
    Public intTotFeriados As Integer
#End Region

#Region "Variáveis para os Relogios"
    ''' <summary>
    ''' One row per clock, rows 0 to 20. Column 0 holds the clock number, 1 the IP address, 2 the
    ''' model and 3 the baud rate, filled by position from the ";"-separated /NUMRELOGIO=, /IP=,
    ''' /RELOGIO= and /BAUDRATE= lists.
    ''' </summary>
    Public Relogios(20, 3) As String
#End Region

    Public BaseAccessCronos As String = ""                 'Directoria do Access
    Public BaseSqlCronos As String = ""                    'Directoria do Servidor SQL
    Public BaseSqlRelogiosPush As String = ""              'Directoria do Servidor SQL Para gerir Relogios Push
    Public BaseSql As String = ""                          'Directoria do Servidor SQL
    Public strServidor As String                           'Nome do servidor SQL
    Public OdbcSql As String                               'Nome da Biblioteca ODBC SQL
    Public strServidorPorta As String                      'Porta predefinida para a ligação ao SQL Server (ex. 1433) na Definição do Servidor (Propriedades da Rede)
    Public strModulo                                       'Módulo
    Public DirectoriaAplicacao As String                   'Directoria da Aplicação
    Public Aplicacao As String                             'Aplicação (Cronos, Presenças)
    Public FicheiroTXT As String                           'Nome do ficheiro a importar
    Public DirectoriaArquivo As String                     'Directoria de Arquivo dos ficheiros TXT
    Public CronosWeb As String                             'IP do Servidor Web do Cronos
    Public CronosWebLogin As String                        'Endereço de login do Servidor Web do Cronos
    Public CodigoLogin As Integer = 0                      'Código de login
    ''' <summary>
    ''' Slots 0 to 10. Main reads them in order until it finds the first empty or non-positive
    ''' entry.
    ''' </summary>
    Public Operacoes(10) As String                         'Array com as operações [0-leituras relógio,1-reprocessamento movimentos...]
    Public RegistoPonto As String                          'Registos de ponto para regravar (N.Rel,N.Emp,Data,Tipo,Codigo,(processado)
    Public Ifprotec As String                              'Numero de IFPROTEC
    Public strIdentificador As String = ""                 'Identificador do utilizador
    Public strPalavraPasse As String = ""                  'Palavra-passe do utilizador
    Public intBaud_Rate As Long                            'Define a velocidade da comunicação
    Public strEndereco As String                           'Endereço do canal COM a utilizar
    Public numRelogio As Byte                              'Número de relógios ligados
    Public nCom As Integer                                 'Número Porta ligação Relogio COM
    Public dtDataUltimaRecolha As Date                     'Data da última recolha
    Public MsgOk As Integer                                'Mostra Mensagens de erro
    Public MsgLog As Integer                               'Mostra Mensagens de log
    Public intReset As Integer                             'Reset a tabela movimentos do Access (0=Não, 1=Sim)
    Public strModeloRelogio As String                      'ZK
    Public dblEliminarAposRecolha As Boolean               'Eliminar dados da memória do relógio após recolha
    Public IntOperacao As Integer                          'Número da operação a efectuar
    Public lngParametro As Long                            'Número do parametro a alterar
    Public lngParametroValor As Long                       'Número do parametro a alterar
    Public strParametroValor As String                     'Parametro
    Public dblOnLine As Boolean                            'Comunicação online com relógio
    Public strFormatoHora As String                        'Formato das horas
    Public intIdRelogio As Integer                         'ID do relógio on-line
    Public dtIntervaloPontosRepetidos As Date              'Data que define o período de pontos repetidos.
    Public lngUtilizadorActual As Long                     'Utilizador actual
    Public NumeroDigitos As Integer                        'Número de digitos do utilizador
    Public strMSAccessPath As String                       'Prefixo usado nas pesquisas do Access consoante a versão do MSAccess. Ex.: 2010 usar "" vazio ou "Provider="
    Public strLocalizacaoFidedigna As String               'Localização Fidedigna
    Public dtDataProximaRef As Date                        'Data da próxima referência
    Public strEmail As String                              'Endereços de email a que se deve enviar o resultado da tarefa
    Public strNomeRelatorio As String                      'Nome do relatório a criar e a enviar por email
    Public strFiltroRelatorio As String                    'Filtro do relatório a criar
    Public FichSeparador As String                         'Separador do ficheiros TXT
    Public FichNumeroEmpregado As String                   'Posição no Ficheiro TXT do Numero Empregado
    Public FichDataHora As String                          'Posição no Ficheiro TXT da Data Hora
    Public FichHora As String                              'Posição no Ficheiro TXT da Hora
    Public FichDataHoraFormato As String                   'Formato da Hora no Ficheiro TXT da Data Hora
    Public FichNumeroRelogio As String                     'Posição no Ficheiro TXT do Número do Relógio
    Public FichEmissor As String                           'Posição no Ficheiro TXT do Emissor
    Public FichOrdemTrabalho As String                     'Posição no Ficheiro TXT da Ordem de Trabalho
    Public FichOficina As String                           'Posição no Ficheiro TXT da Oficina
    Public FichFase As String                              'Posição no Ficheiro TXT da Fase
    Public FichNome As String                              'Posição no Ficheiro TXT do Nome do Empregado
    Public FichTipoUtilizador As String                    'Posição no Ficheiro TXT do Tipo de Utilizador
    Public FichActivo As String                            'Posição no Ficheiro TXT do Estado Activo
    Public FichCodigoCartao As String                      'Posição no Ficheiro TXT do Código do Cartão
    Public FicheiroImportacao As String                    'Ficheiro de Importação
    Public FichTabela1Campos As String                     'Posição no Ficheiro TXT Campos a importar do ficheiro de Esquema 1
    Public FichTabela2Campos As String                     'Posição no Ficheiro TXT Campos a importar do ficheiro de Esquema 2
    Public FichTabela3Campos As String                     'Posição no Ficheiro TXT Campos a importar do ficheiro de Esquema 3
    Public FicheiroMdb As String                           'Ficheiro de Access
    Public FicheiroExportacao As String                    'Ficheiro de Exportação
    Public lngHorarioAcesso As Long                        'Horário de Acesso por omissão do Cronos
    Public HoraFormato As String                           'Formato da hora
    Public FicheiroTXTDestino As String                    'Nome do ficheiro a importar com seqûencia da fase e numero de ordem de trabalho
    Public intInterfaceExportacao As Integer               'Número da Interface no Cronos de Exportação
    Public dblCentroCustoData As Boolean                   'Considerar o Centro de Custo com o valor da data
    Public lngNumeroEmpregado As Long                      'Número de Empregado
    Public lngTotalEmpregados As Long                      'Número Total de Empregados
    Public strFiltroEntrada As String                      'Filtro de dados
    Public lngEvento As Long                               'Número do Evento
    Public Const OBJ_PESSOAL As Integer = 40                  'Objecto a recolher do Pessero MDB
    Public Const OBJ_DIGITAIS As Integer = 41                 'Objecto a recolher do Digitais do MDB
    Public Const PrmEventoRecPon As Integer = 11               'Evento Recolha do ponto
    Public Const PrmEventoProcPon As Integer = 12              'Evento Processamento do ponto
    Public Const PrmEventoProcObras As Integer = 13            'Evento Processamento obras
    Public Const PrmEventoPE As Integer = 14                   'Evento Ponto previsto
    Public Const PrmEventoRecMar As Integer = 15               'Evento Reprocessamento dos dias dos empregados
    Public Const PrmEventoVerHI_HF As Integer = 17             'Evento Verificação hora início/fim do dia
    Public Const PrmEventoFaltasPontoWeb As Integer = 18       'Evento Faltas do ponto Web
    Public Const PrmEventoExecMde As Integer = 19              'Evento Execução do Cronos MDE
    Public Const PrmOperaPEvREmGr As Integer = 30              'Operação Processamento do ponto
    Public Const PrmOperaPEvREmGrAuto As Integer = 31          'Operação Processamento obras
    Public Const PrmOperaPEvExecGr As Integer = 33             'Operação Execução de eventos em grupo
    Public Obvolor As String = ""                              'Endereço do serviço Obvolor
    Public Enum gTipoJustificacao                              'Tipo de justificação
        Abono = 2
    End Enum
    Public Enum Semana                                         'Dias da semana a considerar
        Todas = -1
    End Enum

    Sub Main()
        Dim I As Integer
        Dim ArrayParamTxT(20) As String
        Dim strModificaParametros As String
        Dim strArgumentos As String
        Dim intLinha As Integer                  'Número da linha do programa
        Dim strFicheiroTxTCronos As String

        intLinha = 1
        DirectoriaAplicacao = ""                            ' Directoria da aplicação
        FicheiroTXT = ""                                 'Nome do ficheiro TXT
        FicheiroImportacao = ""                          ' Nome do ficheiro de Importação
        FicheiroExportacao = ""                           ' Nome do ficheiro de Exportação
        MsgOk = -1                                   ' Aparece mensagens de erro
        MsgLog = 0
        ' Only the time part counts: 00:05 sets a five-minute window in which a repeated punch is
        ' not inserted again.
        dtIntervaloPontosRepetidos = #12:05:00 AM#   'Define um período de tolerância para não inserir pontos repetidos
        dblCentroCustoData = False                          'Não considera o centro de custo com o valor da data
        FichSeparador = ""
        FichNumeroEmpregado = ""
        FichDataHora = ""
        FichDataHoraFormato = ""
        FichNumeroRelogio = ""
        FichEmissor = ""
        FichOrdemTrabalho = ""
        FichOficina = ""
        FichFase = ""
        FichNome = ""
        FichTipoUtilizador = ""
        FichActivo = ""
        FichCodigoCartao = ""
        FicheiroImportacao = ""
        FichTabela1Campos = ""
        FichTabela2Campos = ""
        FichTabela3Campos = ""
        FicheiroExportacao = ""
        HoraFormato = "HH:mm"

        'Separa os parametros da linha de comando
        FuncoesWeb.ConverteString(Trim(Command()), ArrayParamTxT, " /")

        'Verifica se existe o ficheiro Parametros2.ini
        If ArrayParamTxT(0) <> "" And UCase(ArrayParamTxT(0)) = "/PARAMETROS2.INI" Then

            'Cria registo
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " " & CurDir() & "\Parametros2.Ini)")

            'Lê as variáveis de ambiente
            LerFicheiroParametros(CurDir() & "\Parametros2.Ini", ArrayParamTxT)

                'Verifica se existe o ficheiro Parametros.Ini
        ElseIf (ArrayParamTxT(0) <> "" And UCase(ArrayParamTxT(0)) = "PARAMETROS.INI") Or (UCase(Dir(CurDir() & "\Parametros.Ini")) = "PARAMETROS.INI" And ArrayParamTxT(0) = "") Then

            'Cria registo
            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " " & CurDir() & "\Parametros.Ini)")

            'Lê as variáveis de ambiente
            LerFicheiroParametros(CurDir() & "\Parametros.Ini", ArrayParamTxT)
        End If

        strModificaParametros = ""

        'Lê as funções a executar
        lerParametros(ArrayParamTxT, strModificaParametros, Operacoes)

        'Cria o Ficheiro de Log
        If DirectoriaAplicacao <> "" Then
        End If

        ' DirectoriaAplicacao is only known after the first parse. With /PARAMETROS.INI (leading
        ' slash) the file is read from that directory, its lines are appended, and everything is
        ' parsed a second time. ChDir also makes relative paths such as ".\Backup.txt" resolve
        ' under the application directory when the task scheduler starts the program elsewhere.
        If DirectoriaAplicacao <> "" Then

            'Cria registo
            If MsgOk > 0 Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Main(" & DirectoriaAplicacao & ")")

            'Insere CurDir() para caso o agendador de tarefas não tenha o local certo
            ChDir(DirectoriaAplicacao)

        End If

        'Caso tenha indicado no comando alterar parametros entao
        If ArrayParamTxT(0) <> "" And UCase(ArrayParamTxT(0)) = "/PARAMETROS.INI" And DirectoriaAplicacao <> "" Then

            'Cria registo
            If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Main(Parametros.Ini)")

            'Lê as variáveis de ambiente
            LerFicheiroParametros(DirectoriaAplicacao & "\Parametros.Ini", ArrayParamTxT)

            'Lê as funções a executar
            lerParametros(ArrayParamTxT, strModificaParametros, Operacoes)

        End If

        ' -1 meant that no /MSGOK= was given. Until this point every "MsgOk > 0" log stays off;
        ' after it the run is quiet unless a value was set.
        If MsgOk = -1 Then MsgOk = 0

        strArgumentos = ""
        'Cria o ficheiro de log com os Parametros a serem aplicados
        For I = 0 To 12
            If ArrayParamTxT(I) <> "" And ArrayParamTxT(I) <> "/" Then strArgumentos = strArgumentos & I & "=" & OcultarPalavraPasse(ArrayParamTxT(I)) & vbNewLine
        Next

        'Converte o numero da linha
        intLinha = 2

        'Caso Msg OK =2 aparece mensagem de login
        If MsgOk = 2 Then MsgBox("Parametros: " & vbNewLine & strArgumentos)

        'Verifica se deve criar o registo de Log
        If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Main(strParametros=" & strArgumentos & ")")

        'Caso não haja operações
        If Operacoes(0) = "" Then Operacoes(0) = "0"

        'Converte o nome do ficheiro
        strFicheiroTxTCronos = FicheiroTXT

        'Converte o numero da linha
        intLinha = 3

        'Ciclo de excução de acordo com o numero de operações
        I = 0

        'Verifica se deve criar o registo de Log
        If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " Main(Operacoes=" & Operacoes(I) & ")")

        ' Operations run in the order listed and stop at the first empty, zero or non-numeric
        ' entry. With no /OPERACAO= the slot holds "0", so nothing runs.
        Do While Val(Operacoes(I)) > 0

            'Converte o numero da linha
            intLinha = 4

            'Converte o numero da Operação
            IntOperacao = Val(Operacoes(I))


            'Guarda o nome do programa
            FicheiroTXT = strFicheiroTxTCronos

            'Cria o ficheiro txt conforme o nome do Programa
            If InStr(1, FicheiroTXT, "*") <> 0 And IntOperacao <> 20 Then
                ' Each pass starts again from the saved name, so a change made for one operation
                ' does not carry into the next. Only operation 1 turns "*" into "Registos" (e.g.
                ' "C:\Dados\*.txt" becomes "C:\Dados\Registos.txt"). Operation 20 keeps the
                ' pattern, and any other operation gets no file.
                If IntOperacao = 1 Then
                    FicheiroTXT = FicheiroTXT.Replace("*", "Registos")
                Else
                    FicheiroTXT = ""
                End If
            End If

            'Converte o numero da linha
            intLinha = 5

            'Chama as configurações a efectuar
            Main2(ArrayParamTxT, strModificaParametros)

            'Próxima operação
            I = I + 1

        Loop

    End Sub

    ''' <summary>
    ''' Runs the single operation held in IntOperacao. A runtime error jumps to GestaoErros, which
    ''' reports it and resumes at the next statement, so the operation carries on. intLinha records
    ''' how far it got for the error text.
    ''' </summary>
    Function Main2(parametros As String(), strTxtIni As String) As String

        Dim Forms As System.Windows.Forms.Form
        Dim intLinha As Integer                  'Número da linha do programa
        Dim strObjectoWeb As String
        Dim strMsg As String
        Dim strLocalizacaoFidedigna As String

        On Error GoTo GestaoErros

        intLinha = 1
        Main2 = ""

        'Verifica se existe o ficheiro Parametros.Ini
        If DirectoriaAplicacao = "" Then DirectoriaAplicacao = CurDir()

        'Verifica se deve criar o registo de Log
        If MsgOk > 0 And DirectoriaAplicacao <> "" And IntOperacao <> 23 Then
        End If

        'Verifica se o número é climite ,para o relógio ZK
        If NumeroDigitos = 0 Then NumeroDigitos = 5

        'Verifica se o cliente esta cadastrado
        If IntOperacao = 21 Then

            strLocalizacaoFidedigna = FuncoesWeb.NomeComputador()

            strMsg = Funcoes.InserirPessoalLogin_(strIdentificador, strLocalizacaoFidedigna, CronosWeb & "_S")

            ' The error is only logged; the login page below is opened anyway.
            If InStr(strMsg, "Erro") > 0 Then

                'Caso tenha ocorrido um erro cria-se o ficheiro
                Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Erros.txt", "WelnoLia, " & Now & " " & strMsg)

            End If

            'Dados Web para executar o login
            strObjectoWeb = CronosWeb & IIf(Right(CronosWeb, 1) = "/", "", "/") & "loginpage.aspx?Identificador=" & strIdentificador & IIf(strPalavraPasse = "", "", ";") & strPalavraPasse & "&Localizacao=" & strLocalizacaoFidedigna

            'Cria o objecto Shell
            Dim objShell
            ' wscript.shell Run hands the URL to the default handler, so the page opens in the
            ' user's browser. The identifier and password go in the query string, joined by ";",
            ' and the ";" is left out when the password is empty.
            objShell = CreateObject("wscript.shell")

            'Abre o endereço de login
            Call objShell.run(strObjectoWeb)

        ElseIf IntOperacao = PrmOperaPEvREmGr Then

            'Mostra o form das Configurações
            Forms = New frmLogExecucao
            'Inicia a leitura INICIALMENTE AS FERIAS REALIZADAS
            Call Processamento.ProcessamentoPonto(False, 0, 0, #12:00:00 AM#, Now, 0, "")
            'Mostra o form das Configurações
            Forms.Show()
            ' Operation 30 ends here, so the later branch for 30 to 33 only handles 31, 32 and 33.
            Exit Function


        ElseIf IntOperacao = 25 And CronosWeb <> "" And RegistoPonto <> "" Then

            'Inicializa as variáveis
            Dim intNumeroRelogio As Integer
            Dim dtDataHora As Date
            Dim lngTipoRegisto As Long
            Dim lngCodigo As Long
            Dim intCodOperacao As Integer
            Dim strNumeroSerie As String
            Dim intTipoRelogio As Integer
            Dim strTextoRegisto As String
            Dim strNaoIdentificados As String
            Dim strNumeroSerieSql As String

            'Inicia a variável
            strNumeroSerie = ""
            strNumeroSerieSql = ""

            'Separa os parametros do comando
            intNumeroRelogio = RegistoPonto.Split(",")(0).Trim
            ' RegistoPonto is comma-separated: 0 clock, 1 employee, 2 date-time, 3 type, 4 code, 6
            ' serial number. Fields 0 to 4 are read by index. Only a record with at least seven
            ' fields lets the serial number choose or register the clock.
            If UBound(RegistoPonto.Split(",")) >= 6 Then

                strNumeroSerie = RegistoPonto.Split(",")(6).Trim
                ' Single quotes are doubled so the serial number can sit inside a quoted SQL
                ' literal.
                strNumeroSerieSql = strNumeroSerie.Replace("'", "''")

                'Lê do ficheiro a sincronização para o relógio
                strMsg = FuncoesWeb.LerCamposTabelaWeb("sisConfiguracaoRelogios", "TipoRelogio", "sisConfiguracaoRelogios.NumeroSerie='" & strNumeroSerieSql & "'", CronosWeb)

                'Caso seja vazio entao preenche o tipo de relógio
                If strMsg = "" Then

                    'Lê do ficheiro a sincronização para o relógio
                    strMsg = FuncoesWeb.LerCamposTabelaWeb("sisConfiguracaoRelogios", "Max(TipoRelogio)", "1=1", CronosWeb)

                    'Retira os ";"
                    strMsg = Replace(strMsg, ";", "")

                    'Acrescenta 1 ao tipo de relógio
                    intTipoRelogio = Val(strMsg) + 1                           'Obtem o tipo de relógio

                    ' An unknown serial number is registered with TipoRelogio one above the
                    ' current maximum (a reply of "3;" gives 4), with Relogio 1 and the serial
                    ' number as its description.
                    intLinha = 4

                    'Executa a gravação do Numero de relógio
                    strMsg = FuncoesWeb.GravarDadosTabelaWeb("sisConfiguracaoRelogios", "TipoRelogio, Relogio, NumeroSerie, Descricao", intTipoRelogio & ", 1, '" & strNumeroSerieSql & "', '" & strNumeroSerieSql & "'", CronosWeb)

                End If

                'Lê do ficheiro a sincronização para o relógio
                strMsg = FuncoesWeb.LerCamposTabelaWeb("sisConfiguracaoRelogios", "Relogio", "sisConfiguracaoRelogios.NumeroSerie='" & strNumeroSerieSql & "'", CronosWeb)
                intLinha = 5
                If strMsg <> "" Then strMsg = strMsg.Replace(";", "")
                ' Web replies end in ";", which is removed. Val of an empty or unfound reply is 0.
                intNumeroRelogio = Val(strMsg)

            End If
            ' Clock number 0, whether missing, non-numeric or not found, is recorded as clock 100.
            If intNumeroRelogio = 0 Then intNumeroRelogio = 100
            ' Val turns a non-numeric employee field into 0.
            lngNumeroEmpregado = Val(RegistoPonto.Split(",")(1).Trim)                   'Número de empregado
            dtDataHora = FuncoesWeb.FormataStrData(RegistoPonto.Split(",")(2).Trim, "#")   'Coloca a data em formato inglês
            lngTipoRegisto = Val(RegistoPonto.Split(",")(3).Trim)                   'Tipo de registo
            lngCodigo = Val(RegistoPonto.Split(",")(4).Trim)                      'Código do registo (ex. 25)
            ' Every punch sent from here is recorded as an entry.
            intCodOperacao = 0                                      'Entrada

            'Insere um ponto no servidor Web
            strTextoRegisto = intNumeroRelogio & "," & lngNumeroEmpregado & "," & Format(dtDataHora, "dd-MM-yyyy HH:mm:ss") & "," & lngTipoRegisto & "," & lngCodigo & ", " & intCodOperacao & ", " & strNumeroSerie

            'Grava o ponto no servidor web
            strMsg = FuncoesWeb.inserirPontoWeb(lngNumeroEmpregado, dtDataHora, intNumeroRelogio, lngTipoRegisto)

            'Verifica se o numero do empregado não é definido e valor não é 0
            If Mid(strMsg, 1, 7) = "Erro: 2" Then

                'Lê no icheiro o valor para ler numeros não identificados
                strNaoIdentificados = FuncoesWeb.LerCamposTabelaWeb("sisConfiguracaoGeral", "LerNumerosNaoIdentificados", "Codigo=1", CronosWeb)

                ' The setting is accepted either as the text "True" or as "-1", the two forms a
                ' boolean may come back in. When it is set, an unknown employee is created as
                ' "<number> não definido", admitted on the punch date, and the punch is sent once
                ' more.
                strNaoIdentificados = strNaoIdentificados.Replace(";", "")

                'Verifica se pede para que os números não identificados sejam gravados
                If Mid(strNaoIdentificados, 1, 4) = "True" Or Mid(strNaoIdentificados, 1, 2) = "-1" Then

                    'Insere o empregado caso não exista
                    strMsg = FuncoesWeb.GravarDadosTabelaWeb("Pessoal", "NumeroEmpregado, Nome, Admissao", lngNumeroEmpregado & ", '" & lngNumeroEmpregado & " não definido', '" & Format(dtDataHora, "yyyy-MM-dd") & "'", CronosWeb)

                    'Insere o ponto no servidor web
                    strMsg = FuncoesWeb.inserirPontoWeb(lngNumeroEmpregado, dtDataHora, intNumeroRelogio, lngTipoRegisto)

                End If

            End If

            'Verifica se ocorreu erro na transferencia dos dados
            If InStr(strMsg, "Erro") Then

                'Caso tenha ocorrido um erro cria-se o ficheiro
                Call FuncoesWeb.GravaLinha(".\Backup.txt", strTextoRegisto & ", " & strMsg)

            Else

                'Verifica se foi indicado o ficheiro de registos 
                If FicheiroTXT <> "" Then

                    'Acrescenta no fim os dados de transferencia
                    Call FuncoesWeb.GravaLinha(FicheiroTXT, strTextoRegisto)

                End If

            End If

            'Verifica se deve sincronizar as horas do relógio
            If FuncoesWeb.LerFicheiroTxt(DirectoriaAplicacao & "\Sincronizar.Txt", strNumeroSerie & " Sincronizar Hora") = "" Then

                'Lê do ficheiro a sincronização para o relógio
                strMsg = FuncoesWeb.LerCamposTabelaWeb("sisConfiguracaoRelogios", "SincronizarHora", "sisConfiguracaoRelogios.NumeroSerie='" & strNumeroSerieSql & "'", CronosWeb)

                ' The LerFicheiroTxt check above adds one line per serial number to
                ' Sincronizar.Txt, so a clock is flagged once rather than on every punch.
                If strMsg <> "" Then

                    strMsg = strMsg.Replace(";", "")
                    'Caso o valor verificado do ficheiro seja diferente
                    If Val(strMsg) <> 0 Then
                        'Insere no ficheiro o numero de relógio que quer sincronizar
                        FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\Sincronizar.Txt", strNumeroSerie & " Sincronizar Hora")
                    End If

                End If

            End If

            ' Data sync and model caching are keyed by serial number, so they are skipped for
            ' records without one.
            If strNumeroSerie <> "" Then

                'Verifica se deve sincronizar os dados no relógio
                If FuncoesWeb.LerFicheiroTxt(DirectoriaAplicacao & "\Sincronizar.Txt", strNumeroSerie & " Sincronizar Dados") = "" Then

                    'Lê do ficheiro a sincronização para os relógios
                    strMsg = FuncoesWeb.LerCamposTabelaWeb("ConversaoNumCartaoNumEmp", "NumeroEmpregado", "SincronizarDados=-1 and NumeroEmpregado>=1", CronosWeb)

                    ' The reply is the employee number of a row flagged -1; any non-zero value
                    ' means at least one employee still needs syncing.
                    If strMsg <> "" Then

                        strMsg = strMsg.Replace(";", "")
                        'Caso o valor verificado do ficheiro seja diferente Porque existe uma relação
                        If Val(strMsg) <> 0 Then
                            'Insere no ficheiro o numero de relógio que quer sincronizar
                            FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\Sincronizar.Txt", strNumeroSerie & " Sincronizar Dados")
                        End If

                    End If

                End If
                ' The model is cached per serial number in Dados.Txt, so the web service is asked
                ' only until a "Modelo=" line exists.
                If FuncoesWeb.LerFicheiroTxt(DirectoriaAplicacao & "\Dados.Txt", strNumeroSerie & " Modelo=") = "" Then

                    'Lê do ficheiro a sincronização para os relógios
                    strMsg = FuncoesWeb.LerCamposTabelaWeb("sisConfiguracaoRelogios", "ModeloPush", "sisConfiguracaoRelogios.NumeroSerie='" & strNumeroSerieSql & "'", CronosWeb)

                    If strMsg <> "" Then

                        ' Blank lines (double line feeds) are removed along with ";" so the model
                        ' fits on one line of the file.
                        strMsg = strMsg.Replace(";", "").Replace(vbLf & vbLf, "")
                        'Caso o valor verificado do ficheiro seja diferente insere o modelo no ficheiro
                        FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\Dados.Txt", strNumeroSerie & " Modelo=" & strMsg)

                    End If

                End If

            End If

            ' Operation 25 ends here and never reaches the clock dispatch below.
            Exit Function

        End If
        'Verifica se pede para mostrar o form de log ao utilizador
        If MsgOk > 0 And DirectoriaAplicacao <> "" And IntOperacao <> 23 Then
        End If

        'Define o tipo de configuração
        If IntOperacao = PrmOperaPEvREmGr Or IntOperacao = PrmOperaPEvREmGrAuto Or IntOperacao = 32 Or IntOperacao = PrmOperaPEvExecGr Then

            'Mostra o form das Configurações
            Forms = New frmLogExecucao
            Forms.Show()
            Exit Function

        End If

        ' Operations 50, 51 and 53 do nothing here and fall through to the model dispatch below.
        If IntOperacao = 50 Then

        ElseIf IntOperacao = 51 Or IntOperacao = 53 Then

            'Ler o ficheiro TXT e coloca as horas laboradas Morada também já não é mandado

        ElseIf IntOperacao = 52 Then

            'Cria o ficheiro de execução em curso
            If DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia.Ini", "Execucao em curso Operação 52 " & Now())

            'Se a base de dados Access ou SQL estiver definida, reprocessa os dias dos empregados
            If BaseAccessCronos <> "" Or BaseSqlCronos <> "" And strServidor <> "" Then

                'Reescreve os modelos de presenças
                If BaseSqlCronos <> "" And Funcoes.TemCampo("DiasProcEmpregado", "Horario1") Then
                    ' The enclosing test is true with BaseAccessCronos alone, because And binds
                    ' tighter than Or. The SQL routine runs only when a SQL base is set and
                    ' DiasProcEmpregado has the Horario1 column; otherwise the Access routine
                    ' runs.
                    Call Processamento.DiasProcessamentoEmpregadoSql(0, 0, #12:00:00 AM#, #12:00:00 AM#, True, 0, lngEvento, 0)
                Else
                    Call Processamento.DiasProcessamentoEmpregado(0, 0, #12:00:00 AM#, #12:00:00 AM#, True, 0, lngEvento, 0)
                End If

            End If

            'Apaga o ficheiro de Execução do programa
            If Dir(DirectoriaAplicacao & "\WelnoLia.Ini") = "WelnoLia.Ini" Then Kill(DirectoriaAplicacao & "\WelnoLia.Ini")

            ' WelnoLia.Ini marks a run in progress. It is written before and deleted after
            ' reprocessing, so a file left behind shows that a run did not finish.
            Exit Function

        ElseIf IntOperacao = 54 Then
            MsgBox("Utilizador: " & lerUtilizador(lngNumeroEmpregado, CronosWeb))

        End If

        'Define o formato da hora
        intLinha = 2
        strFormatoHora = ("HH:mm:ss")

        'Verifica se existe uma base de dados Access, se sim lê o horário de acesso por omissão
        If BaseAccessCronos <> "" And strModeloRelogio <> "LERCOM" Then

        End If

        'Valida se indicou um ficheiro TXT para ler a variável BaseAccess
        If (BaseAccessCronos <> "" Or FicheiroTXT <> "") And IntOperacao = 0 Then
            ' Main never passes 0, since its loop needs a positive number. A direct call with 0
            ' becomes 1 when an Access base or TXT file is set, and 2 otherwise.
            IntOperacao = 1
        ElseIf IntOperacao = 0 Then
            IntOperacao = 2
        End If



        'Verifica se o tipo de operação é a descarga do PC para os relógios*************************************************
        dblOnLine = IntOperacao = 14 Or IntOperacao = 15


        'Converte o modelo se for o antigo
        If strModeloRelogio = "SDK" Then
            ' Old SDK names are mapped to ZK names before dispatch. These comparisons are
            ' case-sensitive; only ZK_PUSH and LERCOM are compared after UCase.
            strModeloRelogio = "ZK"
        End If

        If strModeloRelogio = "SDK_P" Then
            strModeloRelogio = "ZK_P"
        End If

        If strModeloRelogio = "SDK_C" Then
            strModeloRelogio = "ZK_C"
        End If

        intLinha = 3

        ' For push clocks, operation 1 starts the listener and returns without the form-based
        ' collection.
        If IntOperacao = 1 And UCase(strModeloRelogio) = "ZK_PUSH" Then

            'Inicializa as variáveis de leitura do PONTOS GRAVADOS NO RELÓGIO PARA A BD ACCESS
            Call TcpServerExample.InitPush()
            Exit Function
        End If

        If IntOperacao = 20 Or IntOperacao = 23 Then

            'Mostra o form de leitura dos ficheiros TXT
            Forms = New frmLerTxt
            ' There is no Exit Function here, so control goes on to the end of the dispatch.
            Forms.Show()


        ElseIf IntOperacao = 24 And intInterfaceExportacao > 0 Then

            'Inicializa as variáveis de Exportação
            Call Exportacao_Dados.ExportarPontoObras(intInterfaceExportacao)

        ElseIf strModeloRelogio = "ZK" Or strModeloRelogio = "ZK_C" Or strModeloRelogio = "ZK_P" Or strModeloRelogio = "ZK_Face" Or strModeloRelogio = "ZK_EFace10" Then

            ' 19200 is used when no /BAUDRATE= was given.
            If intBaud_Rate = 0 Then intBaud_Rate = 19200

            'Como o módulo do relógio*****************************************************************************************
            Forms = New frmRelogiosZK

            'Caso tenha de ler a informações do relógio executa o form como modal
            If IntOperacao = 14 Or IntOperacao = 15 Then
                ' ShowDialog blocks until the form closes, so operations 14 and 15 finish before
                ' Main moves on. Show returns at once.
                Forms.ShowDialog()
            Else
                Forms.Show()
            End If

            Exit Function

        ElseIf strModeloRelogio = "HENRY" Then


        ElseIf UCase(strModeloRelogio) = "LERCOM" Or IntOperacao = 21 Then

            'Caso o utilizador não indique o modo de utilização
            Exit Function
        ElseIf IntOperacao = OBJ_PESSOAL Then 'Recolhe dados do Pessoal
            ' OBJ_PESSOAL is 40.
            Call RecolhaDados.LerFicheirosMdb(MsgOk)

        ElseIf IntOperacao = 60 Then
            Forms = New frmLigarBDSql
            Forms.ShowDialog()

        ElseIf IntOperacao = 61 Or parametros(0) = "" Or strMSAccessPath <> "" Then

        End If

        Exit Function

GestaoErros:

        'Verifica se pede para mostrar os erros ao utilizador
        If MsgOk = 2 Then

            ' MsgOk = 2 shows the error in a box. Any other value only logs it, and only when the
            ' application directory is known.
            MsgBox("Erro imprevisto: Principal(Linha:" & intLinha & ") - " & Err.Description, vbCritical, "Erro")

        Else

            If DirectoriaAplicacao <> "" Then

                Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Erros.txt", "WelnoLia, " & Now & " Principal(Linha:" & intLinha & ") - " & Err.Description)

            End If

        End If

        ' Execution goes on at the statement after the one that failed.
        Resume Next

    End Function

    'Devolve os parametros da função
    Function lerParametros(parametros As String(), ByRef strTxtIni As String, ByRef Operacoes As String()) As String

        Dim i, II As Integer
        Dim x(50) As String

        lerParametros = ""
        i = 0

        'Verifica se deve criar o registo de Log
        If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " lerParametros(" & i & ")" & OcultarPalavraPasse(parametros(i)) & ")")

        ' Options match on a case-insensitive prefix, and the first matching branch wins. Reading
        ' stops at the first empty entry.
        While i <= UBound(parametros) AndAlso parametros(i) <> ""

            If UCase(Mid(parametros(i), 1, 10)) = "/OPERACAO=" Then

                ' "/OPERACAO=1;52;25" gives Operacoes "1", "52", "25". Main then runs operation 1,
                ' then 52, then 25.
                Funcoes.ConverteString(Trim(Mid(parametros(i), 11)), x, ";")

                'Caso seja indicado só a execução de uma função, entao só corre essa
                IntOperacao = x(0)

                II = 0
                Do Until x(II) = ""
                    ' Entries past the new list are not cleared. On the second parse, slots left
                    ' from a longer earlier list stay in Operacoes.
                    Operacoes(II) = x(II)
                    II = II + 1
                Loop

            ElseIf UCase(Mid(parametros(i), 1, 5)) = "/COM=" Then
                nCom = Val(Mid(parametros(i), 6))

            ElseIf Val(parametros(i)) > 0 And parametros(i) <> "2010" Then

                ' A bare positive number is taken as the COM port. Options beginning with "/" give
                ' Val = 0 and do not match. A bare "2010" goes on to the "2010" branch further down.
                nCom = Val(parametros(i))

            ElseIf UCase(Mid(parametros(i), 1, 15)) = "/NUMERODIGITOS=" Then

                NumeroDigitos = Val(Mid(parametros(i), 16))

            ElseIf UCase(Mid(parametros(i), 1, 4)) = "/IP=" Then

                Funcoes.ConverteString(Trim(Mid(parametros(i), 5)), x, ";")
                ' The first address is also kept in strEndereco for single-clock use.
                strEndereco = x(0)
                II = 0
                Do Until x(II) = ""
                    Relogios(II, 1) = x(II)
                    II = II + 1
                Loop

            ElseIf UCase(Mid(parametros(i), 1, 4)) = "/USB" Then
                strEndereco = "Usb"

            ElseIf UCase(Mid(parametros(i), 1, 12)) = "/NUMRELOGIO=" Then

                Funcoes.ConverteString(Trim(Mid(parametros(i), 13)), x, ";")
                ' The first number is converted to Byte; a non-numeric value or one above 255
                ' raises a conversion error.
                numRelogio = x(0)
                II = 0
                Do Until x(II) = ""
                    Relogios(II, 0) = x(II)
                    II = II + 1
                Loop

            ElseIf UCase(Mid(parametros(i), 1, 15)) = "/NUMERORELOGIO=" Then

                Funcoes.ConverteString(Trim(Mid(parametros(i), 16)), x, ";")
                numRelogio = x(0)
                II = 0
                Do Until x(II) = ""
                    Relogios(II, 0) = x(II)
                    II = II + 1
                Loop

            ElseIf UCase(Mid(parametros(i), 1, 13)) = "/FICHEIROTXT=" Then

                FicheiroTXT = Trim(Mid(parametros(i), 14))

            ElseIf UCase(Mid(parametros(i), 1, 19)) = "/DIRECTORIAARQUIVO=" Then

                DirectoriaArquivo = Trim(Mid(parametros(i), 20))

            ElseIf UCase(Mid(parametros(i), 1, 20)) = "/FICHEIROTXTDESTINO=" Then

                FicheiroTXTDestino = Trim(Mid(parametros(i), 21))

            ElseIf UCase(Mid(parametros(i), 1, 15)) = "/FICHSEPARADOR=" Then

                FichSeparador = Trim(Mid(parametros(i), 16))

            ElseIf UCase(Mid(parametros(i), 1, 21)) = "/FICHNUMEROEMPREGADO=" Then

                FichNumeroEmpregado = Trim(Mid(parametros(i), 22))

            ElseIf UCase(Mid(parametros(i), 1, 14)) = "/FICHDATAHORA=" Then

                FichDataHora = Trim(Mid(parametros(i), 15))

            ElseIf UCase(Mid(parametros(i), 1, 10)) = "/FICHHORA=" Then

                FichHora = Trim(Mid(parametros(i), 11))

            ElseIf UCase(Mid(parametros(i), 1, 21)) = "/FICHDATAHORAFORMATO=" Then

                FichDataHoraFormato = Trim(Mid(parametros(i), 22))

            ElseIf UCase(Mid(parametros(i), 1, 13)) = "/HORAFORMATO=" Then

                HoraFormato = Trim(Mid(parametros(i), 14))

            ElseIf UCase(Mid(parametros(i), 1, 19)) = "/FICHNUMERORELOGIO=" Then

                FichNumeroRelogio = Trim(Mid(parametros(i), 20))

            ElseIf UCase(Mid(parametros(i), 1, 13)) = "/FICHEMISSOR=" Then

                FichEmissor = Trim(Mid(parametros(i), 14))

            ElseIf UCase(Mid(parametros(i), 1, 19)) = "/FICHORDEMTRABALHO=" Then

                FichOrdemTrabalho = Trim(Mid(parametros(i), 20))

            ElseIf UCase(Mid(parametros(i), 1, 13)) = "/FICHOFICINA=" Then

                FichOficina = Trim(Mid(parametros(i), 14))

            ElseIf UCase(Mid(parametros(i), 1, 10)) = "/FICHFASE=" Then

                FichFase = Trim(Mid(parametros(i), 11))

            ElseIf UCase(Mid(parametros(i), 1, 10)) = "/FICHNOME=" Then

                FichNome = Trim(Mid(parametros(i), 11))

            ElseIf UCase(Mid(parametros(i), 1, 20)) = "/FICHTIPOUTILIZADOR=" Then

                FichTipoUtilizador = Trim(Mid(parametros(i), 21))

            ElseIf UCase(Mid(parametros(i), 1, 12)) = "/FICHACTIVO=" Then

                FichActivo = Trim(Mid(parametros(i), 13))

            ElseIf UCase(Mid(parametros(i), 1, 18)) = "/FICHCODIGOCARTAO=" Then

                FichCodigoCartao = Trim(Mid(parametros(i), 19))

            ElseIf UCase(Mid(parametros(i), 1, 18)) = "/BASEACCESSCRONOS=" Then

                BaseAccessCronos = Trim(Mid(parametros(i), 19))

            ElseIf UCase(Mid(parametros(i), 1, 12)) = "/BASEACCESS=" Then

                BaseAccessCronos = Trim(Mid(parametros(i), 13))

            ElseIf UCase(Mid(parametros(i), 1, 11)) = "/CRONOSWEB=" Then

                CronosWeb = Trim(Mid(parametros(i), 12))

            ElseIf UCase(Mid(parametros(i), 1, 16)) = "/CRONOSWEBLOGIN=" Then

                CronosWebLogin = Trim(Mid(parametros(i), 17))

            ElseIf UCase(Mid(parametros(i), 1, 13)) = "/CODIGOLOGIN=" Then

                CodigoLogin = Trim(Mid(parametros(i), 14))

            ElseIf UCase(Mid(parametros(i), 1, 27)) = "/CRONOSWEBREENCAMINHAMENTO=" Then

                'Nova funcionalidade fica em stand by

            ElseIf UCase(Mid(parametros(i), 1, 10)) = "/SERVIDOR=" Then

                strServidor = Mid(parametros(i), 11)

            ElseIf UCase(Mid(parametros(i), 1, 15)) = "/SERVIDORPORTA=" Then

                strServidorPorta = Mid(parametros(i), 16)

            ElseIf UCase(Mid(parametros(i), 1, 15)) = "/BASESQLCRONOS=" Then

                BaseSqlCronos = Mid(parametros(i), 16)

                BaseSqlCronos = BaseSqlCronos.Replace(vbNewLine, "")

                'Define o nome da OdbcSQL
                If OdbcSql = "" Then OdbcSql = "Cronos"

                'Define o utilizador e password da base sql para as leituras nas configurações
                UtilizadorSql = "cronos"
                ' This fixed SQL user and password overwrite any /UTILIZADORSQL= or /PASSWORDSQL=
                ' that came earlier in the list. Only ones that come later take effect.
                PassWordSql = "<SQL_PASSWORD>"

            ElseIf UCase(Mid(parametros(i), 1, 21)) = "/BASESQLRELOGIOSPUSH=" Then

                'Guarda o caminho da base da Access de gestão
                BaseSqlRelogiosPush = Mid(parametros(i), 22)

                'Remove se existir a Chave CrLF
                BaseSqlRelogiosPush = BaseSqlRelogiosPush.Replace(vbNewLine, "")

                'Define o utilizador e password da base sql para as leituras nas configurações
                UtilizadorSql = "cronos"
                ' Same overwrite rule as for /BASESQLCRONOS=.
                PassWordSql = "<SQL_PASSWORD>"

            ElseIf UCase(Mid(parametros(i), 1, 9)) = "/ODBCSQL=" Then

                OdbcSql = Mid(parametros(i), 10)

            ElseIf UCase(Mid(parametros(i), 1, 7)) = "/MSGOK=" Then

                ' 0 is quiet, any positive value writes the log, and 2 also shows message boxes.
                MsgOk = Val(Mid(parametros(i), 8))

            ElseIf UCase(Mid(parametros(i), 1, 8)) = "/MSGLOG=" Then

                MsgLog = Val(Mid(parametros(i), 9))

            ElseIf UCase(Mid(parametros(i), 1, 9)) = "/RELOGIO=" Then

                Funcoes.ConverteString(Trim(Mid(parametros(i), 10)), x, ";")
                strModeloRelogio = x(0)

                II = 0
                Do Until x(II) = ""
                    Relogios(II, 2) = x(II)
                    II = II + 1
                Loop

            ElseIf UCase(Mid(parametros(i), 1, 8)) = "/APAGAR=" Then

                ' Any non-zero number turns on deletion after collection.
                dblEliminarAposRecolha = Not Val(Mid(parametros(i), 9)) = 0

            ElseIf UCase(Mid(parametros(i), 1, 21)) = "/DIRECTORIAAPLICACAO=" Then

                DirectoriaAplicacao = Trim(Mid(parametros(i), 22))

            ElseIf UCase(Mid(parametros(i), 1, 11)) = "/APLICACAO=" Then

                Aplicacao = Trim(Mid(parametros(i), 12))

            ElseIf UCase(Mid(parametros(i), 1, 11)) = "/PARAMETRO=" Then

                Funcoes.ConverteString(Mid(parametros(i), 12), x, ";")
                lngParametro = x(0)
                ' The value after ";" is optional, and lngParametroValor keeps its previous value
                ' when it is missing.
                If x(1) <> "" Then lngParametroValor = x(1)

            ElseIf UCase(Mid(parametros(i), 1, 10)) = "/BAUDRATE=" Then

                ' The Val result is replaced at once by the first ";"-separated value. Each value
                ' also fills column 3 of Relogios for the clock at the same position.
                intBaud_Rate = Val(Mid(parametros(i), 11))
                Funcoes.ConverteString(Trim(Mid(parametros(i), 11)), x, ";")
                intBaud_Rate = x(0)
                II = 0
                Do Until x(II) = ""
                    Relogios(II, 3) = x(II)
                    II = II + 1
                Loop

            ElseIf UCase(Mid(parametros(i), 1, 11)) = "/IDRELOGIO=" Then

                intIdRelogio = Val(Mid(parametros(i), 12))

            ElseIf UCase(Mid(parametros(i), 1, 26)) = "/INTERVALOPONTOSREPETIDOS=" Then

                dtIntervaloPontosRepetidos = Trim(Mid(parametros(i), 27))

            ElseIf UCase(Mid(parametros(i), 1, 12)) = "/UTILIZADOR=" Then

                lngUtilizadorActual = Trim(Mid(parametros(i), 13))

            ElseIf UCase(Mid(parametros(i), 1, 15)) = "/IDENTIFICADOR=" Then

                strIdentificador = Trim(Mid(parametros(i), 16))

            ElseIf UCase(Mid(parametros(i), 1, 14)) = "/PALAVRAPASSE=" Then

                strPalavraPasse = Trim(Mid(parametros(i), 15))

            ElseIf UCase(Mid(parametros(i), 1, 12)) = "/DATAINICIO=" Then

                dtDataUltimaRecolha = Trim(Mid(parametros(i), 13))

            ElseIf UCase(Mid(parametros(i), 1, 11)) = "/DIRACCESS=" Then

                strMSAccessPath = Mid(parametros(i), 12)
                ' The trailing backslash lets RunCronosMde append "MSACCESS.EXE" directly.
                If Right(strMSAccessPath, 1) <> "\" Then strMSAccessPath = strMSAccessPath & "\"

            ElseIf UCase(Mid(parametros(i), 1, 18)) = "/DIRECTORIAACCESS=" Then

                strMSAccessPath = Mid(parametros(i), 19)
                If Right(strMSAccessPath, 1) <> "\" Then strMSAccessPath = strMSAccessPath & "\"

            ElseIf i = 0 And InStr(1, parametros(i), "Office") <> 0 Then

                'Converte o modo antigo de definir a directoria do Access
                strMSAccessPath = Mid(parametros(i), 2)
                ' Older command lines gave the Access directory as their first argument. The first
                ' character is dropped and the rest is used as the path.
                If Right(strMSAccessPath, 1) <> "\" Then strMSAccessPath = strMSAccessPath & "\"

            ElseIf i = 0 And InStr(1, parametros(i), "Office") <> 0 Then

                'Converte o modo antigo de definir a directoria do Access
                strMSAccessPath = Mid(parametros(i), 2)
                If Right(strMSAccessPath, 1) <> "\" Then strMSAccessPath = strMSAccessPath & "\"

            ElseIf parametros(i) = "/2010" Or parametros(i) = "2010" Then
                ' The marker "2010" is not a directory. RunCronosMde gives it the Office 2010
                ' directory.
                strMSAccessPath = "2010"

            ElseIf UCase(Mid(parametros(i), 1, 7)) = "/EMAIL=" Then

                strEmail = Mid(parametros(i), 8)

            ElseIf UCase(Mid(parametros(i), 1, 11)) = "/RELATORIO=" Then

                strNomeRelatorio = Mid(parametros(i), 12)

            ElseIf UCase(Mid(parametros(i), 1, 8)) = "/FILTRO=" Then

                strFiltroEntrada = Mid(parametros(i), 9)

            ElseIf UCase(Mid(parametros(i), 1, 8)) = "/TXTINI=" Then

                strTxtIni = Mid(parametros(i), 9)

            ElseIf UCase(Mid(parametros(i), 1, 17)) = "/NUMEROEMPREGADO=" Then

                lngNumeroEmpregado = Mid(parametros(i), 18)

            ElseIf UCase(Mid(parametros(i), 1, 8)) = "/EVENTO=" Then

                lngEvento = Mid(parametros(i), 9)

            ElseIf UCase(Mid(parametros(i), 1, 15)) = "/HORARIOACESSO=" Then

                lngHorarioAcesso = Val(Mid(parametros(i), 16))


            ElseIf UCase(Mid(parametros(i), 1, 13)) = "/FICHEIROMDB=" Then

                FicheiroMdb = Mid(parametros(i), 14)

            ElseIf UCase(Mid(parametros(i), 1, 7)) = "/RESET=" Then

                intReset = Mid(parametros(i), 8)

            ElseIf UCase(Mid(parametros(i), 1, 20)) = "/FICHEIROIMPORTACAO=" Then

                FicheiroImportacao = Trim(Mid(parametros(i), 21))

            ElseIf UCase(Mid(parametros(i), 1, 19)) = "/FICHTABELA1CAMPOS=" Then

                FichTabela1Campos = Trim(Mid(parametros(i), 20))

            ElseIf UCase(Mid(parametros(i), 1, 19)) = "/FICHTABELA2CAMPOS=" Then

                FichTabela2Campos = Trim(Mid(parametros(i), 20))

            ElseIf UCase(Mid(parametros(i), 1, 19)) = "/FICHTABELA3CAMPOS=" Then

                FichTabela3Campos = Trim(Mid(parametros(i), 20))

            ElseIf UCase(Mid(parametros(i), 1, 9)) = "/BASESQL=" Then

                BaseSql = Mid(parametros(i), 10)

            ElseIf UCase(Mid(parametros(i), 1, 15)) = "/UTILIZADORSQL=" Then

                UtilizadorSql = Mid(parametros(i), 16)

            ElseIf UCase(Mid(parametros(i), 1, 13)) = "/PASSWORDSQL=" Then

                PassWordSql = Mid(parametros(i), 14)

            ElseIf UCase(Mid(parametros(i), 1, 10)) = "/IFPROTEC=" Then

                Ifprotec = Trim(Mid(parametros(i), 11))

            ElseIf UCase(Mid(parametros(i), 1, 21)) = "/INTERFACEEXPORTACAO=" Then

                intInterfaceExportacao = Trim(Mid(parametros(i), 22))

            ElseIf UCase(Mid(parametros(i), 1, 20)) = "/FICHEIROEXPORTACAO=" Then

                FicheiroExportacao = Trim(Mid(parametros(i), 21))

            ElseIf UCase(Mid(parametros(i), 1, 14)) = "/REGISTOPONTO=" Then

                RegistoPonto = Trim(Mid(parametros(i), 15))

            End If

            i = i + 1
        End While


        'Coloca nos registos que as configurações várias estão a iniciar
        If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " lerParametros(Fim)")

    End Function

    'Oculta o valor das palavras-passe nos registos de log
    Private Function OcultarPalavraPasse(ByVal strParametro As String) As String

        ' Only these two options are masked. The prefix test ignores case, and the rest of the
        ' text is returned unchanged.
        If UCase(Mid(strParametro, 1, 13)) = "/PASSWORDSQL=" Then Return "/PASSWORDSQL=*****"
        If UCase(Mid(strParametro, 1, 14)) = "/PALAVRAPASSE=" Then Return "/PALAVRAPASSE=*****"

        Return strParametro

    End Function


    ''' <summary>
    ''' Starts the Access runtime on Cronos.mde with the workgroup file Cronos.mdw. It returns the
    ''' process ID given by Shell.
    ''' </summary>
    Function RunCronosMde(ByVal strParametros As String) As Integer

        Dim strFicheiro As String
        Dim StrFicheiroPath As String
        Dim strTest As String
        Dim strRegisto(12) As String
        Dim strPath As String

        'Verifica se deve ir para o gestor de erros
        On Error GoTo SaidaComErro

        strTest = "<ACCESS_PASSWORD>"

        'Verifica se a directoria do Access foi definida, se não for tenta utilizar a do Office 2010
        strPath = strMSAccessPath
        If strPath = "2010" Then strPath = "C:\Program Files (x86)\Microsoft Office\Office14\"

        'Se a directoria estiver em branco coloca a directoria de Office 2003
        If strPath = "" Then
            ' Used when no directory was given.
            strPath = "C:\Program Files (x86)\Microsoft Office\Office10\"
        End If
        strPath = strPath & "MSACCESS.EXE"

        StrFicheiroPath = Chr(34) & DirectoriaAplicacao & "\Cronos.mde" & Chr(34)
        strFicheiro = Chr(34) & DirectoriaAplicacao & "\Cronos.mdw" & Chr(34)

        If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " RunCronosMde(" & strParametros & ")")

        'Caso tenha sido indicado o email, definir o email no mde
        If strParametros <> "" Then
            Dim intParam As Integer

            'Separa os parametros
            FuncoesWeb.ConverteString(Trim(strParametros), strRegisto, " /")

            'Verifica todos os parametros e define as Variaveis Globais
            intParam = 0
            ' Stops at the first empty entry or after 13 entries. Only /EMAIL= and /RELATORIO= are
            ' read.
            While strRegisto(intParam) <> "" And intParam <= 12
                If UCase(Mid(strRegisto(intParam), 1, 7)) = "/EMAIL=" Then
                    strEmail = Mid(strRegisto(intParam), 8)
                ElseIf UCase(Mid(strRegisto(intParam), 1, 11)) = "/RELATORIO=" Then
                    strNomeRelatorio = Mid(strRegisto(intParam), 12)
                End If
                intParam = intParam + 1
            End While

            If strEmail <> "" Then
                ' The report and address reach the database through its /cmd argument, and only
                ' when an email address is given.
                StrFicheiroPath = StrFicheiroPath & " /cmd EMAIL=" & strEmail & "; RELATORIO=" & strNomeRelatorio
            End If

        End If

        ' Window style 2 starts Access minimised with focus.
        RunCronosMde = Shell(Chr(34) & strPath & Chr(34) & " /user CronosInterno /pwd " & strTest & " /Wrkgrp " & strFicheiro & " /Runtime " & StrFicheiroPath, 2)

        If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " RunCronosMde(" & strPath & ", " & StrFicheiroPath & ")")

        Exit Function

SaidaComErro:

        'Verifica se pede para mostrar os erros ao utilizador
        If MsgOk = 0 Then

            'Caso contrário cria o ficheiro de Log
            If DirectoriaAplicacao <> "" Then

                'Cria o ficheiro
                Call FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\ErrosWS.txt", "WelnoLia, RunCronos(" & strPath & ") " & StrFicheiroPath & " " & Now() & " " & Err.Description)

            End If
        Else
            ' With MsgOk non-zero, any failure here is shown as this runtime message and is not
            ' logged.
            MsgBox("Instalar o access RunTime.")
        End If

        Exit Function

    End Function

    'Lê o ficheiro de parametros e acrescenta-os ao array dos parametros
    Public Function LerFicheiroParametros(strFicheiroINI As String, ByRef xarray() As String)

        Dim i As Integer
        Dim strLinha As String
        Dim intPosicao As Integer    'Posição no array dos parametros
        Dim intTamanho As Integer    'Tamanho do nome da variável na linha
        Dim strVariavel As String

        'Verifica se deve colocar o registo de Log
        If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " LerFicheiroParametros(" & strFicheiroINI & ")")


        'Verifica se deve ir para o gestor de erros
        On Error GoTo SaidaComErro

        LerFicheiroParametros = ""
        If strFicheiroINI = "" Then
            Exit Function
        End If

        'cria um identificador de ficheiro i
        i = FreeFile()

        'Abre o Ficheiro para leitura
        Call FileOpen(i, strFicheiroINI, OpenMode.Input)

        If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " LerFicheiroParametros(" & EOF(i) & ")")

        'Enquanto existir linhas sem ler leia essas linhas
        If Not EOF(i) Then
            'Pesquisa o array para saber para qual dimensão começar a preencher o array
            intPosicao = 0
            ' New entries go after the last filled slot, so command-line options come first and
            ' INI options follow. lerParametros applies them in that order, and a later duplicate
            ' wins.
            While intPosicao <= UBound(xarray) AndAlso xarray(intPosicao) <> ""
                intPosicao = intPosicao + 1
            End While
        End If

        While Not EOF(i)
            strLinha = LineInput(i)
            strVariavel = ""
            ' For strings, > "" is true for any non-empty line.
            If strLinha > "" Then
                'Pesquisa a directoria access
                If InStr(1, UCase(strLinha), "DIRECTORIAACCESS") <> 0 Or InStr(1, UCase(strLinha), "DIRACCESS") <> 0 Then
                    ' Access directory lines are kept whole because a path can contain spaces.
                    ' Every other line is cut at its first space, so "MSGOK=1 mostra log" becomes
                    ' "/MSGOK=1".
                    intTamanho = Len(strLinha)
                Else
                    intTamanho = InStr(1, strLinha, " ")
                End If

                If intTamanho = 0 Then
                    intTamanho = Len(strLinha)
                Else
                    intTamanho = intTamanho - 1
                End If


                ' A key of one character, or a line that starts with a space, leaves strVariavel
                ' empty, and the next test then stores a lone "/". That is why Main skips "/"
                ' entries when it builds the log of arguments.
                If intTamanho > 1 Then
                    strVariavel = Mid(strLinha, 1, intTamanho)
                End If

                ' A key with nothing after "=" is dropped, so it cannot blank out a value set
                ' earlier on the command line.
                If Right(strVariavel, 1) <> "=" Then
                    If intPosicao > UBound(xarray) Then ReDim Preserve xarray(intPosicao)
                    xarray(intPosicao) = "/" & strVariavel

                    If MsgOk > 0 And DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Log.txt", "WelnoLia, " & Now & " LerFicheiroParametros(" & intPosicao & ")(" & OcultarPalavraPasse(xarray(intPosicao)) & ")")

                    intPosicao = intPosicao + 1
                End If
            End If
        End While

        Call FileClose(i)

        Exit Function

SaidaComErro:
        If i > 0 Then FileClose(i)

        'Cria o gestor do Ficheiro de Erros
        If DirectoriaAplicacao <> "" Then FuncoesWeb.GravaLinha(DirectoriaAplicacao & "\WelnoLia_Erros.txt", "WelnoLia, " & Now & " LerFicheiroParametros(" & Err.Description & ")")

        'Verifica se pede para mostrar os erros ao utilizador
        If MsgOk = 2 Then

            MsgBox("Erro imprevisto na leitura do ficheiro: " & strFicheiroINI & " - " & Err.Description, MsgBoxStyle.Critical, "Erro")

        End If

    End Function

    Public Function ImportarFicheiro() As Boolean

        Dim sSrc As String
        Dim sDst As String
        sSrc = "c:\tests\source.txt"
        sDst = "c:\tests\newfile.txt"

        ImportarFicheiro = True

    End Function

    ''' <summary>
    ''' Calls the Utilizador method of the service's SOAP endpoint through the MSSOAP COM client,
    ''' which must be installed. "/cronosservice.asmx?wsdl" is appended to CronosWeb as given.
    ''' </summary>
    Function lerUtilizador(ByVal lngNumeroEmpregado As Long, CronosWeb As String) As String
        Dim strURL As String
        Dim oSoapClient As Object

        strURL = CronosWeb & "/cronosservice.asmx?wsdl"

        'Create SoapClient instance
        oSoapClient = CreateObject("MSSOAP.SoapClient30")
        Call oSoapClient.mssoapinit(strURL)

        'Obtém o Utilizador
        lerUtilizador = oSoapClient.Utilizador(lngNumeroEmpregado)

    End Function


End Module

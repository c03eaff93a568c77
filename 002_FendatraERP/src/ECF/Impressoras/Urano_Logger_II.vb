' Drives a fiscal printer through the functions declared from DLLG2.dll, and uses Leitura.dll and
' ATO17.dll to dump the printer memories to files. Every printer operation goes through
' ExecutaComando, which clears the driver's parameter list, adds the non-empty parameters, sends
' the command with retries and then checks the driver error code. ExecutaLeitura builds on it to
' read one named register as cleaned-up text. All calls share the handle stored by
' Fendatra_IniciaComunicacao, so that method must run before any other command. Money and quantity
' strings are converted assuming a comma decimal separator, and many results come back as cent
' strings with separators removed.
Imports System.Text
Imports System.IO

Namespace ECF.Impressoras

    Partial Friend Class Urano_Logger_II
        Implements IImpressora

#Region "Campos"

        ''' <summary>
        ''' Log flag passed to every FuncoesAuxiliares.gravaLog call, so one switch turns logging on
        ''' or off for each driver call made by this class.
        ''' </summary>
        Private _gravaLog As Boolean

        ' %ESTADO_INICIAL = "estado=0"
        ' %ESTADO_EMITINDO_ITEM = "estado=2"
        ' %ESTADO_DAV = "estado=100"
        ' %ESTADO_NAOFISCAL = "estado=520"
        ' estado 5 - CCF - Comprovante de Crédito e Dédito 
        ' estado 25 recebendo pagamento 
        Private _arquivoDeEstado As String

        ''' <summary>
        ''' Port name given to DLLG2_IniciaDriver and, in the memory-dump methods, to
        ''' DLLReadLeMemorias; read through PortaSerial, which supplies COM1 while it is Nothing.
        ''' </summary>
        Private _portaSerial As String

        ''' <summary>
        ''' Handle retornado pelo Fendatra_IniciaComunicacao.
        ''' </summary>
        ''' <remarks>Substituida por variável inteira que faz
        ''' cast implícito para IntPtr pois as definições de dll foram
        ''' feitas em VB.NET 2010, que não suportam as declarações dentro
        ''' de arquivos .NET 4.0</remarks>
        Private _handle As Integer

        ''' <summary>
        ''' Backs fImpressaoLinha, which exposes it through IImpressora.impressaoLinhaI; no command
        ''' in this class reads it.
        ''' </summary>
        Private _impressaoLinha As Boolean

        ''' <summary>
        ''' Created and filled on first access to MensagensErro and kept for the life of the object.
        ''' </summary>
        Private _mensagensErro As Dictionary(Of Integer, String)

        ''' <summary>
        ''' Return code for success in the Integer-returning interface methods; also compared with
        ''' the driver error code, where 0 means no error.
        ''' </summary>
        Private Const SUCESSO As Integer = 0
        ''' <summary>
        ''' Return code for failure; several status methods also return 2 when the printer flags
        ''' could not be read, so callers must not treat every non-zero value as the same case.
        ''' </summary>
        Private Const FRACASSO As Integer = 1
        ''' <summary>
        ''' Maximum line width used by FormataTextoImpressora: longer lines read back from the
        ''' printer are cut into pieces of at most this many characters.
        ''' </summary>
        Private Const BUFFERMIN As Integer = 48
        Private Const BUFFERMAX As Integer = 490

        ''' <summary>
        ''' Appended as the last line of the promotional text in Fendatra_FechaCupom.
        ''' </summary>
        Private _nomeAplicativo As String

#End Region

#Region "Métodos da DLLG2"

        ''' <summary>
        ''' Declare statements marshal String arguments as ANSI by default. The functions that take
        ''' a buffer and its size are called with an empty string and size 0, and their result is
        ''' taken from the returned String; DLLG2_Retorno instead takes a StringBuilder as a
        ''' writable buffer.
        ''' </summary>
        Private Declare Function DLLG2_Versao Lib "DLLG2.dll" (ByVal Versao As String, ByVal TamVersao As Integer) As String
        Private Declare Function DLLG2_IniciaDriver Lib "DLLG2.dll" (ByVal Canal As String) As Integer
        Private Declare Function DLLG2_ConfiguraDriver Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal Speed As Integer) As Integer
        Private Declare Function DLLG2_ObtemCodErro Lib "DLLG2.dll" (ByVal Handle As Integer) As Integer
        Private Declare Function DLLG2_ObtemNomeErro Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal NomeErro As String, ByVal TamNomeErro As Integer) As String
        Private Declare Function DLLG2_ObtemCircunstancia Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal Circunstancia As String, ByVal TamNomeCircunstancia As Integer) As String
        Private Declare Function DLLG2_ObtemRetornos Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal Retornos As String, ByVal TamRetorno As Integer) As String
        Private Declare Sub DLLG2_DefineTimeout Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal TempoMaximo As Integer)
        Private Declare Function DLLG2_LeTimeout Lib "DLLG2.dll" (ByVal Handle As Integer) As Integer
        Private Declare Function DLLG2_ExecutaComando Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal Comando As String) As Integer
        Private Declare Function DLLG2_EncerraDriver Lib "DLLG2.dll" (ByVal Handle As Integer) As Integer
        Private Declare Sub DLLG2_SetaArquivoLog Lib "DLLG2.dll" (ByVal NomeArquivo As String)
        Private Declare Function DLLG2_ObtemNomeLog Lib "DLLG2.dll" (ByVal NomeArquivo As String, ByVal TamNomeArquivo As Integer) As String
        Private Declare Sub DLLG2_LimpaParams Lib "DLLG2.dll" (ByVal Handle As Integer)
        Private Declare Function DLLG2_ListaParams Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal LstParams As String, ByVal TamLstParams As Integer) As String
        Private Declare Sub DLLG2_AdicionaParam Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal NomeParam As String, ByVal ValorParam As String, ByVal TipoParam As Integer)
        Private Declare Function DLLG2_TotalRetornos Lib "DLLG2.dll" (ByVal Handle As Integer) As Integer
        Private Declare Function DLLG2_Retorno Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal Indice As Integer, ByVal NomeRetorno As String, ByVal TamNomeRetorno As Integer, ByVal ValorRetorno As StringBuilder, ByVal TamValorRetorno As Integer) As Integer
        Private Declare Function DLLG2_LeRegistrador Lib "DLLG2.dll" (ByVal Handle As Integer, ByVal NomeRegistrador As String, ByVal NomeComando As String, ByVal TamNomeComando As Integer) As Integer
        ''' <summary>
        ''' DLLReadLeMemorias and DLLATO17GeraArquivo work on files and a port name, not on the
        ''' DLLG2 handle, so the memory-dump methods close the driver before calling them and reopen
        ''' it afterwards.
        ''' </summary>
        Private Declare Function DLLReadLeMemorias Lib "Leitura.dll" (ByVal szPortaSerial As String, ByVal szNomeArquivo As String, ByVal szSerieECF As String, ByVal bAguardaConcluirLeitura As String) As Integer
        Private Declare Function DLLATO17GeraArquivo Lib "ATO17.dll" (ByVal szArquivoBinario As String, ByVal szArquivoTexto As String, ByVal szPeriodoIni As String, ByVal szPeriodoFIM As String, ByVal TipoPeriodo As String, ByVal szUsuario As String, ByVal szTipoLeitura As String) As Integer

#End Region

#Region "Getters/Setters"

        ''' <summary>
        ''' Falls back to COM1 when no port has been set, so Fendatra_IniciaComunicacao(Nothing)
        ''' opens COM1.
        ''' </summary>
        Private Property PortaSerial As String
            Get
                If IsNothing(_portaSerial) Then _portaSerial = "COM1"
                Return _portaSerial
            End Get
            Set(value As String)
                _portaSerial = value
            End Set
        End Property

        ''' <summary>
        ''' Passed as the last-but-one argument to every gravaLog call in the class.
        ''' </summary>
        Private Property gravaLogI As Boolean Implements IImpressora.gravaLogI
            Get
                If IsNothing(_gravaLog) Then _gravaLog = False
                Return _gravaLog
            End Get
            Set(value As Boolean)
                _gravaLog = value
            End Set
        End Property

        ''' <summary>
        ''' When this is Nothing or empty (the VB &lt;&gt; operator treats both alike),
        ''' Fendatra_FechaCupom skips every state-file update.
        ''' </summary>
        Private Property arquivoDeEstadoI As String Implements IImpressora.arquivoDeEstadoI
            Get
                Return _arquivoDeEstado
            End Get
            Set(value As String)
                _arquivoDeEstado = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes the Integer field as IntPtr: reading widens it, writing narrows it back.
        ''' Fendatra_IniciaComunicacao stores the value returned by DLLG2_IniciaDriver here and
        ''' tests it through ToInt32.
        ''' </summary>
        Private Property Handle As IntPtr
            Get
                Return _handle
            End Get
            Set(value As IntPtr)
                _handle = value
            End Set
        End Property

        ''' <summary>
        ''' Timeout applied right after connecting and restored after every report that raises it to
        ''' 30, 60 or 300.
        ''' </summary>
        Private ReadOnly Property DefaultTimeout As Integer
            Get
                Return 10
            End Get
        End Property

        ''' <summary>
        ''' Implements IImpressora.impressaoLinhaI under a different name; it only reads and writes
        ''' _impressaoLinha.
        ''' </summary>
        Private Property fImpressaoLinha As Boolean Implements IImpressora.impressaoLinhaI
            Get
                If IsNothing(_impressaoLinha) Then _impressaoLinha = False
                Return _impressaoLinha
            End Get
            Set(value As Boolean)
                _impressaoLinha = value
            End Set
        End Property

        ''' <summary>
        ''' Lookup table from driver error code to a readable message, grouped by the thousands
        ''' digit of the code. It is only used by GetMensagemErro, whose text goes into the log, so
        ''' a missing code changes the log message but not the command result.
        ''' </summary>
        Private ReadOnly Property MensagensErro As Dictionary(Of Integer, String)
            Get
                If IsNothing(_mensagensErro) Then
                    _mensagensErro = New Dictionary(Of Integer, String)

                    _mensagensErro.Add(0, "Não houve erro algum.")
                    _mensagensErro.Add(1, "Não foi possível alocar mais memória.")
                    _mensagensErro.Add(2, "Memória RAM foi corrompida.")

                    _mensagensErro.Add(1000, "Memória Fiscal foi desconectada.")
                    _mensagensErro.Add(1001, "Erro de leitura na Memória Fiscal.")
                    _mensagensErro.Add(1002, "Memória está setada apenas para leitura.")
                    _mensagensErro.Add(1003, "Registro fora dos padrões (erro interno).")
                    _mensagensErro.Add(1004, "Memória Fiscal está lotada.")
                    _mensagensErro.Add(1005, "Número máximo de cartuchos excedidos.")
                    _mensagensErro.Add(1006, "Tentativa de gravar novo modelo de ECF.")
                    _mensagensErro.Add(1007, "Tentativa de gravação de qualquer dado antes da inicialização da Memória Fiscal.")
                    _mensagensErro.Add(1008, "Número máximo de usuários foi atingido.")
                    _mensagensErro.Add(1009, "Número máximo de intervenções foi atingido.")
                    _mensagensErro.Add(1010, "Número máximo de versões foi atingido.")
                    _mensagensErro.Add(1011, "Número máximo de reduções foi atingido.")
                    _mensagensErro.Add(1012, "Erro na gravação de registro na memória fiscal.")

                    _mensagensErro.Add(2000, "Erro de leitura no dispositivo físico.")
                    _mensagensErro.Add(2001, "Erro de leitura no dispositivo.")
                    _mensagensErro.Add(2002, "Dispositivo de transações foi desconectado.")

                    _mensagensErro.Add(3000, "Tipo de registro a ser gravado inválido.")
                    _mensagensErro.Add(3001, "Registro de transações está esgotado.")
                    _mensagensErro.Add(3002, "Tentativa de abrir nova transação com transação já aberta.")
                    _mensagensErro.Add(3003, "Tentativa de fechar uma transação que não se encontrava aberta.")

                    _mensagensErro.Add(4000, "Erro de leitura no dispositivo físico.")
                    _mensagensErro.Add(4001, "Erro de escrita no dispositivo.")
                    _mensagensErro.Add(4002, "Dispositivo de contexto foi desconectado.")
                    _mensagensErro.Add(4003, "Leitura após final do arquivo.")
                    _mensagensErro.Add(4004, "Escrita após final do arquivo.")

                    _mensagensErro.Add(5000, "Versão de contexto fiscal no dispositivo não foi reconhecida.")
                    _mensagensErro.Add(5001, "CRC do dispositivo está incorreto.")
                    _mensagensErro.Add(5002, "Tentativa de escrita fora da área de contexto.")

                    _mensagensErro.Add(6000, "Relógio do ECF inconsistente.")
                    _mensagensErro.Add(6001, "Data/hora informadas não estão consistentes.")

                    _mensagensErro.Add(7000, "Nenhum mecanismo de impressão presente.")
                    _mensagensErro.Add(7001, "Atual mecanismo de impressão está desconectado.")
                    _mensagensErro.Add(7002, "Mecanismo não possui capacidade suficiente para realizar esta operação.")
                    _mensagensErro.Add(7003, "Impressora está sem papel para imprimir.")
                    _mensagensErro.Add(7004, "Faltou papel durante a impressão do comando.")

                    _mensagensErro.Add(8000, "Comando fora de seqüência.")
                    _mensagensErro.Add(8001, "Código mercadoria não válido.")
                    _mensagensErro.Add(8002, "Descrição inválida.")
                    _mensagensErro.Add(8003, "Quantidade inválida.")
                    _mensagensErro.Add(8004, "Índice da alíquota não válido.")
                    _mensagensErro.Add(8005, "Alíquota não carregada.")
                    _mensagensErro.Add(8006, "Valor contém caracter inválido.")
                    _mensagensErro.Add(8007, "Total da operação igual a 0 (zero).")
                    _mensagensErro.Add(8008, "Alíquota não disponível para carga.")
                    _mensagensErro.Add(8009, "Valor da alíquota não válido.")
                    _mensagensErro.Add(8010, "Troca de situação tributária somente após Redução Z.")
                    _mensagensErro.Add(8011, "Índice do Meio de Pagamento não válido.")
                    _mensagensErro.Add(8012, "Meio de Pagamento indisponível para carga.")
                    _mensagensErro.Add(8013, "Cupom totalizado em 0 (zero).")
                    _mensagensErro.Add(8014, "Meio de Pagamento não definido.")
                    _mensagensErro.Add(8015, "Carga de usuário permitido somente após Redução Z.")
                    _mensagensErro.Add(8016, "Dia sem movimento.")
                    _mensagensErro.Add(8017, "Total pago inferior ao total do cupom.")
                    _mensagensErro.Add(8018, "Gerencial não definido.")
                    _mensagensErro.Add(8019, "Índice do Gerencial fora da faixa.")
                    _mensagensErro.Add(8020, "Gerencial não disponível para carga.")
                    _mensagensErro.Add(8021, "Nome do Gerencial inválido.")
                    _mensagensErro.Add(8022, "Esgotado número de Gerenciais.")
                    _mensagensErro.Add(8023, "Acerto do horário de verão somente após a Redução Z.")
                    _mensagensErro.Add(8024, "Já acertou horário de verão.")
                    _mensagensErro.Add(8025, "Sem Alíquotas disponíveis para carga.")
                    _mensagensErro.Add(8026, "Item não vendido no cupom.")
                    _mensagensErro.Add(8027, "Quantidade a ser cancelada maior do que a quantidade vendida.")
                    _mensagensErro.Add(8028, "Cabeçalho possui campo(s) inválido(s).")
                    _mensagensErro.Add(8029, "Nome do Departamento não válido.")
                    _mensagensErro.Add(8030, "Departamento não encontrado.")
                    _mensagensErro.Add(8031, "Departamento não definido.")
                    _mensagensErro.Add(8032, "Não há Meio de Pagamento disponível.")
                    _mensagensErro.Add(8033, "Alteração de Meio de Pagamento somente após a Redução Z.")
                    _mensagensErro.Add(8034, "Nome do Documento Não Fiscal não pode ser vazio.")
                    _mensagensErro.Add(8035, "Não há mais Documentos Não Fiscais disponíveis.")
                    _mensagensErro.Add(8036, "Documento Não Fiscal indisponível para carga.")
                    _mensagensErro.Add(8037, "Número da redução inicial inválida.")
                    _mensagensErro.Add(8038, "Cabeçalho do documento já foi impresso.")
                    _mensagensErro.Add(8039, "Número máximo de linhas de propaganda excedidas.")
                    _mensagensErro.Add(8040, "Relógio já está no estado desejado.")
                    _mensagensErro.Add(8041, "Valor do acréscimo inconsistente.")
                    _mensagensErro.Add(8042, "Não há meio de pagamento definido.")
                    _mensagensErro.Add(8043, "COO do documento vinculado inválido.")
                    _mensagensErro.Add(8044, "Índice do item inexistente no contexto.")
                    _mensagensErro.Add(8045, "Código de item não encontrado no cupom atual.")
                    _mensagensErro.Add(8046, "Percentual do desconto ultrapassou 100%.")
                    _mensagensErro.Add(8047, "Desconto do item inválido.")
                    _mensagensErro.Add(8048, "Falta definir valor percentual ou absoluto em operação de desconto/acréscimo.")
                    _mensagensErro.Add(8049, "Tentativa de operação sobre item cancelado.")
                    _mensagensErro.Add(8050, "Cancelamento de acréscimo/desconto inválidos.")
                    _mensagensErro.Add(8051, "Operação de acréscimo/desconto inválida.")
                    _mensagensErro.Add(8052, "Número de Departamentos esgotados.")
                    _mensagensErro.Add(8053, "Índice de Documento Não Fiscal fora da faixa.")
                    _mensagensErro.Add(8054, "Troca de Documento Não Fiscal somente após a Redução Z.")
                    _mensagensErro.Add(8055, "CNPJ e/ou Inscrição Estadual inválida(s).")
                    _mensagensErro.Add(8056, "Falta(m) parâmetro(s) no comando de abertura de Comprovante Crédito ou Débito.")
                    _mensagensErro.Add(8057, "Código e Nome do Documento Não Fiscal indefinidos.")
                    _mensagensErro.Add(8058, "Alíquota não definida no comando de venda.")
                    _mensagensErro.Add(8059, "Código e Nome do Meio de Pagamento não definidos.")
                    _mensagensErro.Add(8060, "Parâmetro de comando não informado.")
                    _mensagensErro.Add(8061, "Não há Documentos Não Fiscais definidos.")
                    _mensagensErro.Add(8062, "Acréscimo/Desconto de item já cancelado.")
                    _mensagensErro.Add(8063, "Não há acréscimo/desconto em item.")
                    _mensagensErro.Add(8064, "Item já possui acréscimo.")
                    _mensagensErro.Add(8065, "Operação de acréscimo em item ou subtotal só é valido para ICMS.")
                    _mensagensErro.Add(8066, "Valor do Comprovante Crédito ou Débito não informado.")
                    _mensagensErro.Add(8067, "COO inválido.")
                    _mensagensErro.Add(8068, "Índice do Meio de Pagamento no cupom inválido.")
                    _mensagensErro.Add(8069, "Documento Não Fiscal não encontrado.")
                    _mensagensErro.Add(8070, "Seqüência de pagamento não encontrada no cupom.")
                    _mensagensErro.Add(8071, "Meio de pagamento não permite CDC.")
                    _mensagensErro.Add(8072, "Valor insuficiente para pagar o cupom.")
                    _mensagensErro.Add(8073, "Meio de pagamento origem ou destino não encontrado no último cupom emitido.")
                    _mensagensErro.Add(8074, "Valor do estorno não pode exceder o valor do pagamento no meio origem.")
                    _mensagensErro.Add(8075, "Meios de pagamento origem e destino devem ser diferentes no estorno.")
                    _mensagensErro.Add(8076, "Percentual da alíquota inválido.")
                    _mensagensErro.Add(8077, "Não houve operação em subtotal para ser cancelada.")
                    _mensagensErro.Add(8078, "Só é permitida uma operação de acréscimo em subtotal por cupom.")
                    _mensagensErro.Add(8079, "Texto adicional do meio de pagamento deve ter no máximo 2 linhas.")
                    _mensagensErro.Add(8080, "Preço unitário ultrapassou o número máximo de dígitos permitido.")
                    _mensagensErro.Add(8081, "Código do departamento fora da faixa.")
                    _mensagensErro.Add(8082, "O valor do desconto não pode zerar o valo do cupom ou ser maior que o item.")
                    _mensagensErro.Add(8083, "Percentual de acréscimo não pode ser superior a 999,99%.")
                    _mensagensErro.Add(8084, "Valor do acréscimo ultrapassa o número máximo de dígitos permitido (13 dígitos).")
                    _mensagensErro.Add(8085, "Cupom sem venda em alíquota de ICMS.")
                    _mensagensErro.Add(8086, "Cancelamento inválido.")
                    _mensagensErro.Add(8087, "Texto de cliche do usuário deve ter no máximo três linhas.")
                    _mensagensErro.Add(8088, "Não houve venda de item não fiscal.")
                    _mensagensErro.Add(8089, "A data não pode ser inferior a data do último documento emitido.")
                    _mensagensErro.Add(8090, "A hora informada no comando não pode ser inferior ao horário do último documento.")
                    _mensagensErro.Add(8091, "Erro no comando de Estorno de Meio de Pagamento.")
                    _mensagensErro.Add(8092, "Estado inválido para ajuste de relogio ou horário de verão.")
                    _mensagensErro.Add(8093, "A operação de CDC deve preceder as operações de estorno de meio de pagamento.")
                    _mensagensErro.Add(8094, "Senha inválida para inicialização do proprietário.")
                    _mensagensErro.Add(8095, "Erro gerado pelo mecanismo de cheques.")
                    _mensagensErro.Add(8096, "Comando válido somente após a abertura do dia.")
                    _mensagensErro.Add(8097, "Totalizador teve seu valor máximo excedido.")

                    _mensagensErro.Add(9000, "Não foi encontrado nenhum cartucho de dados vazio para ser inicializado.")
                    _mensagensErro.Add(9001, "Cartucho com o número de série informado não foi encontrado.")
                    _mensagensErro.Add(9002, "Número de série do ECF é inválido na inicialização.")
                    _mensagensErro.Add(9003, "Cartucho de MFD desconectado ou com problemas.")
                    _mensagensErro.Add(9004, "Erro de escrita no dispositivo de MFD.")
                    _mensagensErro.Add(9005, "Erro na tentativa de posicionar ponteiro de leitura.")
                    _mensagensErro.Add(9006, "Endereço do Bad Sector informado é inválido.")
                    _mensagensErro.Add(9007, "Erro de leitura na MFD.")
                    _mensagensErro.Add(9008, "Tentativa de leitura além dos limites da MFD.")
                    _mensagensErro.Add(9009, "MFD não possui mais espaço para escrita.")
                    _mensagensErro.Add(9010, "Leitura da MFD serial é interrompida por comando diferente de LeImpressao.")

                    _mensagensErro.Add(10000, "Estado inválido para registro sendo codificado.")
                    _mensagensErro.Add(10001, "Inconsistência nos parâmetros lidos no Logger.")
                    _mensagensErro.Add(10002, "Registro inválido detectado no Logger.")
                    _mensagensErro.Add(10003, "Erro interno.")

                    _mensagensErro.Add(11000, "Parâmetro repassado ao comando é inválido.")
                    _mensagensErro.Add(11001, "Erro de sintaxe na lista de parâmetros.")
                    _mensagensErro.Add(11002, "Valor inválido para parâmetro do comando.")
                    _mensagensErro.Add(11003, "String contém seqüência de caracteres inválidos.")
                    _mensagensErro.Add(11004, "Parâmetro foi declarado 2 ou mais vezes na lista.")
                    _mensagensErro.Add(11005, "Parâmetro obrigatório ausente na lista.")
                    _mensagensErro.Add(11006, "Não existe o comando no protocolo.")
                    _mensagensErro.Add(11007, "Estado atual não permite a execução deste comando.")
                    _mensagensErro.Add(11008, "Sinalização indicando que comando aborta a impressão da segunda via.")
                    _mensagensErro.Add(11009, "Sinalização indicando que comando não possui retorno.")
                    _mensagensErro.Add(11010, "Tempo de execução esgotado.")
                    _mensagensErro.Add(11011, "Nome de registrador inválido.")
                    _mensagensErro.Add(11012, "Tipo de registrador inválido.")
                    _mensagensErro.Add(11013, "Tentativa de escrita em registrador de apenas leitura.")
                    _mensagensErro.Add(11014, "Tentativa de leitura em registrador de apenas escrita.")
                    _mensagensErro.Add(11015, "Comando recebido diferente do anterior no buffer de recepção.")
                    _mensagensErro.Add(11016, "Fila de comandos cheia.")
                    _mensagensErro.Add(11017, "Índice de registrador indexado fora dos limites.")
                    _mensagensErro.Add(11018, "Número de emissões do Logger foi excedido na Intervenção Técnica.")
                    _mensagensErro.Add(11019, "Divisão por 0 (zero) nas rotinas de BDC.")

                    _mensagensErro.Add(15001, "Comando aceito apenas em modo de Intervencao Técnica.")
                    _mensagensErro.Add(15002, "Comando não pode ser executado em modo de Intervenção Técnica.")
                    _mensagensErro.Add(15003, "Já existe MFD presente neste ECF.")
                    _mensagensErro.Add(15004, "Não existe MFD neste ECF.")
                    _mensagensErro.Add(15005, "Memória RAM do ECF não está consistente.")
                    _mensagensErro.Add(15006, "Memória fiscal não encontrada.")
                    _mensagensErro.Add(15007, "Dia já fechado.")
                    _mensagensErro.Add(15008, "Dia aberto.")
                    _mensagensErro.Add(15009, "Falta reducao Z.")
                    _mensagensErro.Add(15010, "Mecanismo impressor não selecionado.")
                    _mensagensErro.Add(15011, "Sem bobina de papel na estação de documento fiscal.")
                    _mensagensErro.Add(15012, "Tentativa de finalizar documento já encerrado.")
                    _mensagensErro.Add(15013, "Não há sinal de DTR.")
                    _mensagensErro.Add(15014, "Sem inscrições do usuário no ECF.")
                    _mensagensErro.Add(15015, "Sem dados do proprietário no ECF.")
                    _mensagensErro.Add(15016, "ECF encontra-se indevidamente em linha.")
                    _mensagensErro.Add(15017, "ECF não encontra-se em linha para executar o comando.")
                    _mensagensErro.Add(15018, "Mecanismo está indisponível para impressão.")
                    _mensagensErro.Add(15019, "Gabinete do ECF foi aberto.")
                End If
                Return _mensagensErro
            End Get
        End Property

#End Region

#Region "Métodos privados auxiliares"

        ' Método que executa todos os métodos do protocolo
        ' OK 15/12/2009
        Private Function ExecutaComando(NomeComando As String, ParamArray Parametros As Parametro()) As Boolean

            ' limpa os parâmetros de memória
            DLLG2_LimpaParams(Me.Handle)
            ' The list is cleared before each command because parameters added by the driver
            ' persist on the handle; without this, parameters from the previous command would be
            ' sent again.
            FuncoesAuxiliares.gravaLog("DLLG2_LimpaParams", "[" & Me.Handle.ToString() & "]", "-", "-", gravaLogI, LogType.Information)

            ' Returns True only when the driver accepted the command and then reported error code
            ' 0; every public command in the class depends on this Boolean.
            Dim resultado As Integer
            Dim tentativa As Integer

            ' adiciona os parâmetros passados
            If Parametros IsNot Nothing Then
                ' Parameters whose name or value is Nothing or empty are silently dropped, so an
                ' optional field left blank, or an unset Parametro element in an array, means the
                ' command is sent without that parameter.
                For Each par In Parametros
                    If Not String.IsNullOrEmpty(par.Nome) AndAlso Not String.IsNullOrEmpty(par.Valor) Then
                        DLLG2_AdicionaParam(Me.Handle, par.Nome, par.Valor, par.Tipo)
                        FuncoesAuxiliares.gravaLog("DLLG2_AdicionaParam", "[" & Me.Handle.ToString() & "], [" & par.Nome & "], [" & par.Valor & "], [" & CStr(par.Tipo) & "]", "-", "-", gravaLogI, LogType.Information)
                    End If
                Next
            End If

            ' passa o comando para o ECF Logger
            tentativa = 0
            ' Sends the command up to 4 times while the driver returns 0 or less, sleeping 500 ms
            ' after each non-positive result (including the last). Example: 0, 0, 0, 0 gives 4
            ' calls and about 2 seconds of waiting; a positive result on the second try stops
            ' after 2 calls.
            Do
                resultado = DLLG2_ExecutaComando(Me.Handle, NomeComando)
                FuncoesAuxiliares.gravaLog("DLLG2_ExecutaComando", "[" & Me.Handle.ToString() & "], [" & NomeComando & "]", resultado.ToString(), "-", gravaLogI, LogType.Information)
                If Not (resultado > 0) Then System.Threading.Thread.Sleep(500)
                tentativa = tentativa + 1
            Loop While resultado <= 0 And tentativa < 4

            ' verifica a resposta do último comando enviado à impressora
            ' retornando true para que o fluxo prossiga caso o último comando seja OK
            Return Me.ExecutouUltimoComando(resultado)

        End Function

        ' Método que executa todos os métodos do protocolo
        Private Function ExecutaLeitura(
                                        NomeComando As String,
                                        NomeRetorno As String,
                                        ByRef ValorRetorno As String,
                                        ParamArray Parametros As Parametro()
                                    ) As Boolean
            ' Cleared first so that a failed command leaves an empty string; ObtemTextoViaSerial
            ' relies on this to stop its loop.
            ValorRetorno = ""
            Dim resultado As Boolean = ExecutaComando(NomeComando, Parametros)
            If resultado Then
                ' The register name is passed as the driver's return-text argument with size 0,
                ' and the text is taken from the function result. The lines below strip the
                ' leading name=, every # and every double quote; for example ValorInteiro=123
                ' becomes 123.
                ValorRetorno = DLLG2_ObtemRetornos(Me.Handle, NomeRetorno, 0)
                ValorRetorno = ValorRetorno.Replace(NomeRetorno & "=", "")
                ValorRetorno = ValorRetorno.Replace("#", "")
                ValorRetorno = ValorRetorno.Replace("""", "")
                ' leitura de indicador de 0/1 para 0/1
                If NomeComando = "LeIndicador" Then
                    ValorRetorno = ValorRetorno.Replace("ValorNumericoIndicador=", "")
                    ValorRetorno = ValorRetorno.Replace("ValorTextoIndicador=", "")
                    If ValorRetorno.Length > 0 Then
                        ValorRetorno = ValorRetorno.Substring(0, 1).Trim()
                    End If
                End If
                FuncoesAuxiliares.gravaLog("DLLG2_ObtemRetornos", "[" & Me.Handle.ToString() & "], [" & NomeRetorno & "], [0]", ValorRetorno, "-", gravaLogI, LogType.Information)
            End If
            Return resultado
        End Function

        ' Procedimento que define o timeout do driver
        Private Sub DefineTimeout(timeout As Integer)
            ' Changes the driver timeout for all later commands on this handle; the report methods
            ' raise it before a long command and set it back to DefaultTimeout after the command,
            ' whatever the result.
            DLLG2_DefineTimeout(Me.Handle, timeout)
            FuncoesAuxiliares.gravaLog("DLLG2_DefineTimeout", "[" & Me.Handle.ToString() & "], [" & CStr(timeout) & "]", "-", "-", gravaLogI, LogType.Information)
        End Sub

        ' Função que verifica qual o retorno do último comando enviado para a impressora (FALSE = não executou, APENAS LEITURA)
        Private Function ExecutouUltimoComando(retornoUltimoComando As Integer) As Boolean
            ' Decides whether a command succeeded. A non-positive send result already counts as
            ' failure, but the error code is still read so the log records the printer's reason;
            ' any error code other than 0 also means failure, and its name and circumstance are
            ' logged.
            Dim CodigoErro As Integer
            Dim NomeErro As String
            Dim CircErro As String
            Dim MsgErro As String
            ' pressupõe que tenha executado
            Dim executou As Boolean = True
            ' Força a leitura do retorno da impresora, mesmo que o estado da impressora esteja nulo
            If retornoUltimoComando <= 0 Then
                FuncoesAuxiliares.gravaLog("ExecutouUltimoComando", "[" & CStr(retornoUltimoComando) & "]", "False", "O último comando não foi enviado à impressora pois o método DLLG2_ExecutaComando retornou " & CStr(retornoUltimoComando), gravaLogI, LogType.Warning)
                executou = False
            End If
            ' verifica se existem erros
            CodigoErro = DLLG2_ObtemCodErro(Me.Handle)
            FuncoesAuxiliares.gravaLog("DLLG2_ObtemCodErro", "[" & Me.Handle.ToString() & "]", CStr(CodigoErro), "Obtem o código de erro do último comando executado.", gravaLogI, If(CodigoErro = SUCESSO, LogType.Information, LogType.Warning))

            If CodigoErro <> SUCESSO Then
                MsgErro = GetMensagemErro(CodigoErro)
                NomeErro = DLLG2_ObtemNomeErro(Me.Handle, "", 0)
                FuncoesAuxiliares.gravaLog("DLLG2_ObtemNomeErro", "[" & Me.Handle.ToString() & "], [], [0]", NomeErro & " - " & MsgErro, "-", gravaLogI, LogType.Warning)
                CircErro = DLLG2_ObtemCircunstancia(Me.Handle, "", 0)
                FuncoesAuxiliares.gravaLog("DLLG2_ObtemCircunstancia", "[" & Me.Handle.ToString() & "], [], [0]", CircErro, "-", gravaLogI, LogType.Warning)
                ' seta erro
                executou = False
            End If
            ' retorna o resultado
            Return executou
        End Function

        ''' <summary>
        ''' Collects the report text after a command sent with Destino S, calling LeImpressao
        ''' repeatedly and appending each piece until a read returns nothing or fails (a failed read
        ''' leaves an empty string).
        ''' </summary>
        Private Function ObtemTextoViaSerial() As String
            Dim parcial As String
            Dim continua As Boolean
            Dim sb As New StringBuilder(5000)
            parcial = String.Empty
            ' Realiza o loop de leituras tomando como base o retorno vazio
            Do
                ExecutaLeitura("LeImpressao", "TextoImpressao", parcial)
                continua = parcial <> String.Empty AndAlso parcial <> """"""
                ' Incrementa a parcial do texto
                If continua Then sb.Append(parcial)
            Loop While continua
            ' Formata o texto de retorno
            Return FormataTextoImpressora(sb.ToString())
        End Function

        ' Retira os caracteres de acionamento de negrito e substitui os enters
        Private Function FormataTextoImpressora(textoOriginal As String) As String
            ' string separada para facilitar operações de corte
            Dim linhasSeparadas() As String
            ' Strips the printer control sequences (character 27 followed by a code, and form feed
            ' character 12) and quotes, splits on line feed and rebuilds the text with CR+LF line
            ' ends. Lines up to BUFFERMIN characters, empty ones included, are kept whole; longer
            ' ones are split, so a 100-character line becomes lines of 48, 48 and 4.
            Dim _linha As String
            Dim tamanho As Integer
            Dim Retorno As New StringBuilder(textoOriginal.Length)
            ' Remove caracteres desnecessários
            textoOriginal = textoOriginal.Replace(Chr(27) + "!(", "")
            textoOriginal = textoOriginal.Replace(Chr(27) + "!" + Chr(1), "")
            textoOriginal = textoOriginal.Replace(Chr(27) + "E0", "")
            textoOriginal = textoOriginal.Replace(Chr(27) + "E1", "")
            textoOriginal = textoOriginal.Replace(Chr(12), "")
            textoOriginal = textoOriginal.Replace("""", "")
            ' Corta as linhas por enter
            linhasSeparadas = textoOriginal.Split(Chr(10))
            ' Grava as linhas quebrando em 48 quando for necessário
            For i As Integer = 0 To linhasSeparadas.Length - 1
                If (linhasSeparadas(i).Length <= BUFFERMIN) Then
                    Retorno.Append(linhasSeparadas(i) + vbCrLf)
                Else
                    _linha = linhasSeparadas(i)
                    Do While (Not _linha = String.Empty)
                        ' Calcula o tamanho do item a ser removido
                        If (_linha.Length < BUFFERMIN) Then
                            tamanho = _linha.Length
                        Else
                            tamanho = BUFFERMIN
                        End If
                        Retorno.Append(_linha.Substring(0, tamanho) + vbCrLf)
                        _linha = _linha.Remove(0, tamanho)
                    Loop
                End If
            Next
            ' Retorna a string formatada
            Return Retorno.ToString()
        End Function

        ''' <summary>
        ''' Writes conteudoArquivo to caminhoArquivo\nomeArquivo, replacing any existing file, and
        ''' returns the full path. Throws DirectoryNotFoundException when the folder does not exist;
        ''' a missing trailing backslash is added, so C:\Fendatra and C:\Fendatra\ give the same
        ''' path.
        ''' </summary>
        Private Function GravaArquivo(caminhoArquivo As String, nomeArquivo As String, conteudoArquivo As String) As String

            ' verifica a existência do caminho de destino
            If Not Directory.Exists(caminhoArquivo) Then
                Throw New DirectoryNotFoundException(caminhoArquivo)
            End If

            ' verifica se a assinatura do diretório já contém a contrabarra final
            If Not caminhoArquivo.EndsWith("\") Then
                caminhoArquivo = caminhoArquivo & "\"
            End If

            ' concatena à string o nome do arquivo
            caminhoArquivo = caminhoArquivo + nomeArquivo

            ' Cria um objeto de escrita com o nome do arquivo
            Dim writer = New StreamWriter(caminhoArquivo, False)

            ' Grava o arquivo
            writer.Write(conteudoArquivo)

            ' Fecha o objeto de escrita finalizando a gravação
            writer.Close()

            ' Retorna o caminho do arquivo
            Return caminhoArquivo

        End Function

        ''' <summary>
        ''' Reads the Indicadores integer and returns it as a 15-character string of 0 and 1, most
        ''' significant bit first: character i holds bit 14 - i. For example 1024 (bit 10) gives
        ''' 000010000000000, so character 4 is 1. Bits above 14 are discarded. Returns an empty
        ''' string when the read fails; callers use that to return their unknown code.
        ''' </summary>
        Private Function FlagsFiscais() As String
            Dim retCompleto As StringBuilder = New StringBuilder("000000000000000", 15)
            Dim retorno As String = String.Empty

            ' Obtém a flag fiscal do documento atual
            ' Indicadores - Preenchido com o valor das flags; deve ser convertido da base 10 para a base 2
            If False = Me.ExecutaLeitura("LeInteiro", "ValorInteiro", retorno,
                                         New Parametro("NomeInteiro", "Indicadores", TipoDados.Texto)) Then
                Return ""
            End If

            ' CInt throws when the returned text is not numeric, so a successful read with
            ' unexpected text raises an exception instead of giving an empty result.
            Dim lngIndic As Integer = CInt(retorno)

            ' Percorre as flags
            For i As Integer = 14 To 0 Step -1
                retCompleto(i) = Chr((lngIndic Mod 2) + 48)
                lngIndic = lngIndic >> 1
            Next

            FuncoesAuxiliares.gravaLog("FlagsFiscais", "-", retCompleto.ToString(), "-", gravaLogI, LogType.Information)
            Return retCompleto.ToString()
        End Function

        ''' <summary>
        ''' Accepts only the exact names IDENT PAF-ECF and IMPRESSAO DAV (case-sensitive), throwing
        ''' ArgumentException for any other name, then runs DefineGerencial and returns the
        ''' CodGerencial value, or an empty string when the command fails.
        ''' </summary>
        Private Function DefineRelatorioGerencialPafEcf(nomeRelatorio As String) As String

            Dim relatorio = nomeRelatorio
            Dim retorno As String = String.Empty
            Dim relatPafEcf = {"IDENT PAF-ECF", "IMPRESSAO DAV"}

            If Not Array.Exists(relatPafEcf, Function(i) i.Equals(relatorio)) Then
                Throw New ArgumentException(
                    String.Format(
                        "O nome {0} não é válido como Relatório Gerencial do PAF/ECF.",
                        relatorio
                    )
                )
            End If

            ' Verifica a existência e valida o relatório gerencial
            If False = Me.ExecutaLeitura("DefineGerencial", "CodGerencial", retorno,
                                         New Parametro("NomeGerencial", relatorio, TipoDados.Texto)) Then
                Return ""
            End If

            Return retorno

        End Function

        ' Implementação default para o corte de papel
        Private Sub CortaPapel()
            ' The command result is ignored, so a failed cut never changes the result of the
            ' operation that called it.
            Me.ExecutaComando("CortaPapel", New Parametro("TipoCorte", "1", TipoDados.Indicador))
        End Sub

        ' Obtém a descrição do erro encontrado
        Private Function GetMensagemErro(CodigoErro As Integer) As String
            ' Returns a fixed text for codes not present in MensagensErro instead of throwing
            ' KeyNotFoundException.
            If (Not MensagensErro.ContainsKey(CodigoErro)) Then
                Return "O código do erro não foi encontrado no dicionário de mensagens."
            End If

            Return MensagensErro.Item(CodigoErro)
        End Function

        ' Implementação default do formatador de valores monetários
        Private Function FormataMonetario(Valor As String, CasasDecimais As Integer) As String
            ' Turns a value with a dot decimal into the printer's money text: the dot becomes a
            ' comma, CDbl parses it in a culture that uses a comma decimal, FormatNumber fixes the
            ' decimals and the thousands dots are removed. Example: 1234.5 with 2 decimals gives
            ' 1.234,50, then 1234,50.
            Return FormatNumber(CDbl(Valor.Replace(".", ",")), CasasDecimais).Replace(".", "")
        End Function

        ' Implementação default do formatador de quantidades
        Private Function FormataQuantidade(Valor As String, CasasDecimais As Integer, TipoQtde As String) As String
            Valor = Valor.Replace(".", ",")
            If ("I").Equals(TipoQtde) Then
                Valor = CInt(Valor).ToString()
            Else
                Valor = FormatNumber(CDbl(Valor), CasasDecimais).Replace(".", "")
            End If
            Return Valor
        End Function

        ' Implementação default do formatador de descontos
        Private Function FormataDesconto(ValorUnitario As String, qtde As String, PercentualDesconto As String) As String
            ' Computes the item total rounded to 2 decimals, then that total times the percentage
            ' divided by 100, negated. Example: unit 10.00, quantity 2, 5 percent gives 20,00,
            ' then -1, returned as -1,00 without thousands dots.
            Dim Valor As String
            Valor = FormatNumber(CDbl(ValorUnitario.Replace(".", ",")) * CDbl(qtde.Replace(".", ",")), 2)
            Valor = (CDbl(Valor) * CDbl(PercentualDesconto.Replace(".", ",")) * (-1) / 100).ToString()
            Valor = FormatNumber(Valor, 2).Replace(".", "")
            Return Valor
        End Function

        ' Implementação default do formatador de acréscimos
        Private Function FormataAcrescimo(ValorUnitario As String, qtde As String, PercentualAcrescimo As String) As String
            ' Uses exactly the same formula as FormataDesconto, including the multiplication by
            ' -1, so it also returns the negated amount.
            Dim Valor As String
            Valor = FormatNumber(CDbl(ValorUnitario.Replace(".", ",")) * CDbl(qtde.Replace(".", ",")), 2)
            Valor = (CDbl(Valor) * CDbl(PercentualAcrescimo.Replace(".", ",")) * (-1) / 100).ToString()
            Valor = FormatNumber(Valor, 2).Replace(".", "")
            Return Valor
        End Function

#End Region

#Region "Histórico de alterações dos métodos da Fendatra"

        '15/12/2009 - conferência revisada

#End Region

#Region "Métodos de compatibilidade com o ambiente gráfico"

        ''' <summary>
        ''' Método executado após o valor retornado pelas implementações
        ''' externas após a execução dos comandos de venda. Utilizado
        ''' para converter retornos de acordo com as necessidades do
        ''' ambiente gráfico.
        ''' </summary>
        ''' <param name="fRetorno">Objeto retornado antes da execução do método</param>
        ''' <returns>Retorno reformulado para o ambiente gráfico</returns>
        Private Function Fendatra_TrataRetorno(fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno
            ' Ignores fRetorno and always returns 0.
            Return 0
        End Function

#End Region

#Region "Métodos da Fendatra"

        ' Versão adaptada do componente EponComponentsNET para ser utilizável no ECF-IF.
#Region "Carregamento das dependências"

        ''' <summary>
        ''' Returns SUCESSO only when DLLG2.dll, ATO17.dll and Leitura.dll are all present in the
        ''' Windows system directory; the files are only checked for existence, not loaded.
        ''' </summary>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias

            If (File.Exists(Environment.SystemDirectory & "\DLLG2.dll") AndAlso File.Exists(Environment.SystemDirectory & "\ATO17.dll") AndAlso File.Exists(Environment.SystemDirectory & "\Leitura.dll")) Then
                Return SUCESSO
            End If

            Return FRACASSO

        End Function
#End Region

        ''' <summary>
        ''' Stores the port, opens the driver and keeps the returned handle for every later call. A
        ''' negative handle means failure and leaves the timeout untouched; otherwise DefaultTimeout
        ''' is set on the new handle.
        ''' </summary>
        Public Function Fendatra_IniciaComunicacao(porta As String) As Integer Implements IImpressora.Fendatra_IniciaComunicacao
            Me.PortaSerial = porta
            Me.Handle = DLLG2_IniciaDriver(Me.PortaSerial)
            FuncoesAuxiliares.gravaLog("DLLG2_IniciaDriver", "[" & Me.PortaSerial & "]", Me.Handle.ToString(), "-", gravaLogI, LogType.Information)
            If (Me.Handle.ToInt32() < SUCESSO) Then
                Return FRACASSO
            End If
            ' define timeout padrão
            Me.DefineTimeout(Me.DefaultTimeout)
            ' retorna sucesso
            Return SUCESSO
        End Function

        ''' <summary>
        ''' Closes the driver only for a non-negative handle; a negative return from
        ''' DLLG2_EncerraDriver becomes FRACASSO, while a handle that was never valid counts as
        ''' success.
        ''' </summary>
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao
            ' verifica se há handle para desconexão
            If (Me.Handle.ToInt32() >= SUCESSO) Then
                ' Runs for any non-negative handle, 0 included, matching the test in
                ' Fendatra_IniciaComunicacao.
                Dim retornoFinalizaComunicacao = DLLG2_EncerraDriver(CInt(Me.Handle))
                FuncoesAuxiliares.gravaLog("DLLG2_EncerraDriver", "[" & Me.Handle.ToString() & "]", retornoFinalizaComunicacao.ToString(), "-", gravaLogI, LogType.Information)
                ' valida o retorno
                If (retornoFinalizaComunicacao < SUCESSO) Then
                    Return FRACASSO
                End If
            End If
            ' sucesso
            Return SUCESSO
        End Function

        ''' <summary>
        ''' Uses the fiscal flags read as a connectivity test: FRACASSO only when
        ''' Fendatra_CupomFiscalAberto returns 2 (flags unreadable), SUCESSO whether a receipt is
        ''' open or not.
        ''' </summary>
        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada

            Select Case Fendatra_CupomFiscalAberto()
                Case 2
                    Return FRACASSO
                Case Else
                    Return SUCESSO
            End Select
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_FechaCupom(
                formasPagamento As String,
                valoresFormasPagamento As String,
                TipoAcrescimoDesconto As String,
                ValorAcrescimoDesconto As String,
                textoComplementar As String,
                IndiceVinculado As String,
                Nome As String,
                Cpf As String
            ) As String Implements IImpressora.Fendatra_FechaCupom

            ' Closing steps run in a fixed order: optional subtotal adjustment, one payment per
            ' method, EncerraDocumento, open-receipt check, then COO read and paper cut. Each
            ' printer step retries for as long as the user answers Yes to the dialog; answering No
            ' returns an empty string, leaving the receipt at whatever step it reached.
            Try
                If (Not FuncoesAuxiliares.ValorFormasPagamentoFechaCupom(valoresFormasPagamento, Me.Fendatra_SubTotal(), TipoAcrescimoDesconto, ValorAcrescimoDesconto, gravaLogI)) Then
                    Return String.Empty
                End If

                Dim valorAcrescDesc As Double = 0.0
                ' The value is parsed with its dot turned into a comma, so a value such as 5.00 is
                ' read as five in a comma-decimal culture.
                valorAcrescDesc = CDbl(ValorAcrescimoDesconto.Replace(".", ","))

                ' An adjustment of zero or less skips AcresceSubtotal entirely.
                If (valorAcrescDesc > 0.0) Then

                    ' Type 0 sends the amount negative. Example: 5.00 with type 0 becomes -5,
                    ' which FormataMonetario turns into -5,00; any other type sends 5,00.
                    If ("0").Equals(TipoAcrescimoDesconto) Then
                        valorAcrescDesc = (valorAcrescDesc * (-1))
                    End If

                    ValorAcrescimoDesconto = FormataMonetario(CStr(valorAcrescDesc), 2)

                    While (Not Me.ExecutaComando(
                                    "AcresceSubtotal",
                                    New Parametro("Cancelar", "n", TipoDados.Inteiro),
                                    New Parametro("ValorAcrescimo", ValorAcrescimoDesconto, TipoDados.Monetario)
                                ))
                        Dim resultado = MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo)
                        If (resultado = MsgBoxResult.No) Then
                            Return String.Empty
                        End If
                    End While

                    ' The state file is set back to estado=2 after the subtotal adjustment and
                    ' after each payment, and also in the Catch block before the exception is
                    ' passed on.
                    If arquivoDeEstadoI <> "" Then
                        FuncoesAuxiliares.atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                    End If

                End If

                Dim i As Integer
                ' Both lists are split on ### and paired by position, so the value list needs at
                ' least as many entries as the method list; a shorter value list throws
                ' IndexOutOfRangeException inside the loop.
                Dim formasPagtoSubstituidas As String() = Split(formasPagamento, "###")
                Dim valoresPagtoSubstituidos As String() = Split(valoresFormasPagamento, "###")
                Dim valor As String

                For i = 0 To formasPagtoSubstituidas.Length - 1

                    valor = FormataMonetario(valoresPagtoSubstituidos(i), 2)

                    While (Not Me.ExecutaComando(
                                    "PagaCupom",
                                    New Parametro("CodMeioPagamento", formasPagtoSubstituidas(i), TipoDados.Indicador),
                                    New Parametro("Valor", valor, TipoDados.Monetario)
                                ))
                        Dim resultado = MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo)
                        If (resultado = MsgBoxResult.No) Then
                            Return String.Empty
                        End If
                    End While

                    If arquivoDeEstadoI <> "" Then
                        FuncoesAuxiliares.atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                    End If

                Next

                ' Each <BR> marker in the promotional text becomes a line break, and
                ' _nomeAplicativo is added on a new last line.
                textoComplementar = textoComplementar.Replace("<BR>", vbCrLf)
                textoComplementar = textoComplementar & vbCrLf & _nomeAplicativo

                While (Not Me.ExecutaComando(
                    "EncerraDocumento",
                    New Parametro("TextoPromocional", textoComplementar, TipoDados.Texto)
                ))
                    Dim resultado = MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo)
                    If (resultado = MsgBoxResult.No) Then
                        Return String.Empty
                    End If
                End While

                ' cupom ainda aberto
                If Me.Fendatra_CupomFiscalAberto() = 0 Then
                    Return String.Empty
                End If

                ' recupera o número do cupom
                Dim COO As String
                COO = Me.Fendatra_NumeroCupomFiscal()

                ' The paper is cut only when the COO was read; the COO string, empty or not, is
                ' the method's result.
                If Not String.IsNullOrEmpty(COO) Then
                    CortaPapel()
                End If

                Return COO
            Catch ex As Exception
                If arquivoDeEstadoI <> "" Then
                    FuncoesAuxiliares.atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                End If
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Always returns SUCESSO without sending any command.
        ''' </summary>
        Public Function Fendatra_ImprimeCabecalho() As Integer Implements IImpressora.Fendatra_ImprimeCabecalho
            Return SUCESSO
        End Function

        ''' <summary>
        ''' Consumer fields are cut to 80, 29 and 30 characters; empty or Nothing fields are dropped
        ''' by ExecutaComando, so a receipt with no consumer data is opened with no parameters.
        ''' </summary>
        Public Function Fendatra_IniciaCupom(Nome As String, Cpf As String, Endereco As String) As Integer Implements IImpressora.Fendatra_IniciaCupom
            If (False = Me.ExecutaComando(
                                    "AbreCupomFiscal",
                                    New Parametro("EnderecoConsumidor", Left(Endereco, 80), TipoDados.Texto),
                                    New Parametro("IdConsumidor", Left(Cpf, 29), TipoDados.Texto),
                                    New Parametro("NomeConsumidor", Left(Nome, 30), TipoDados.Texto)
                                    ) _
                    ) Then
                Return FRACASSO
            End If
            Return SUCESSO
        End Function

        ''' <summary>
        ''' tipoAcrescDesc must have at least two characters: the first is D or A and the second is
        ''' $ or %, otherwise Substring throws. The item is sold first and the adjustment is applied
        ''' as a separate command; a failed adjustment cancels the last item so the sale is not left
        ''' without it.
        ''' </summary>
        Public Function Fendatra_VendeItem(
                Codigo As String,
                descricao As String,
                qtde As String,
                qtde_tipo As String,
                valor_unitario As String,
                valor_unitario_decimais As String,
                Aliquota As String,
                valorAcrescDesc As String,
                unidade_medida As String,
                tipoAcrescDesc As String
            ) As Integer Implements IImpressora.Fendatra_VendeItem

            Dim ER As String = tipoAcrescDesc.Substring(0, 1)
            Dim net As String = tipoAcrescDesc.Substring(1, 1)

            ' Six slots, but the sixth is only filled for a unit of 1 or 2 characters; when left
            ' as the default Parametro its Nothing name makes ExecutaComando skip it.
            Dim params(5) As Parametro
            ' The quantity is always formatted with 3 decimals and sent with the Monetario data
            ' type.
            Dim fQtde As String = FormataQuantidade(qtde, 3, qtde_tipo)
            Dim fValorUnitario As String = FormataMonetario(valor_unitario, CInt(valor_unitario_decimais))
            If (descricao.Length > 200) Then
                descricao = descricao.Substring(0, 200)
            End If

            Dim fValorAcrescDesc As String = CStr(CDbl(valorAcrescDesc.Replace(".", ",")))
            Dim vl_acrescdesc As Double

            ' A negative adjustment value is rejected before anything is sent, so no item is sold
            ' in that case.
            If CDbl(fValorAcrescDesc) < 0 Then
                FuncoesAuxiliares.gravaLog("Fendatra_VendeItem", "-", "-", "Não pode ser passado desconto/acrescimo negativo.", gravaLogI, LogType.Information)
                Return FRACASSO
            End If

            params(0) = New Parametro("CodAliquota", Aliquota, TipoDados.Indicador)

            params(1) = New Parametro("CodProduto", Codigo, TipoDados.Texto)
            params(2) = New Parametro("NomeProduto", descricao, TipoDados.Texto)
            params(3) = New Parametro("PrecoUnitario", fValorUnitario, TipoDados.Monetario)
            params(4) = New Parametro("Quantidade", fQtde, TipoDados.Monetario)
            If (Not (String.IsNullOrEmpty(unidade_medida) OrElse unidade_medida.Length > 2)) Then params(5) = New Parametro("Unidade", unidade_medida, TipoDados.Texto)
            If False = Me.ExecutaComando("VendeItem", params) Then
                Return FRACASSO
            End If

            If (CDbl(fValorAcrescDesc) > 0) Then

                ' For D and A with $, the value from ConverteValorDecimal is negated, formatted
                ' with 2 decimals and stripped of thousands dots. When the first character is
                ' neither D nor A and the second is $, vl_acrescdesc stays 0 and 0 is sent.
                If ER = "D" Then
                    If net = "$" Then
                        vl_acrescdesc = Convert.ToDouble(FormatNumber(FuncoesAuxiliares.ConverteValorDecimal(valorAcrescDesc) * (-1), 2).Replace(".", ""))
                    End If
                ElseIf ER = "A" Then
                    If net = "$" Then
                        vl_acrescdesc = Convert.ToDouble(FormatNumber(FuncoesAuxiliares.ConverteValorDecimal(valorAcrescDesc) * (-1), 2).Replace(".", ""))
                    End If
                End If

                Dim C_Param As String = "ValorAcrescimo"
                ' With % the parameter becomes ValorPercentual and the value is computed the same
                ' negated way, whatever the first character.
                If net = "%" Then
                    C_Param = "ValorPercentual"
                    vl_acrescdesc = Convert.ToDouble(FormatNumber(FuncoesAuxiliares.ConverteValorDecimal(valorAcrescDesc) * (-1), 2).Replace(".", ""))
                End If

                ' A second negation makes additions positive, so the final sign is negative for D
                ' and positive for A.
                If ER = "A" Then
                    vl_acrescdesc = vl_acrescdesc * (-1)
                End If

                If False = Me.ExecutaComando(
                                            "AcresceItemFiscal",
                                            New Parametro("Cancelar", "n", TipoDados.Inteiro),
                                            New Parametro(C_Param, CStr(vl_acrescdesc), TipoDados.Monetario)
                                      ) Then
                    Me.Fendatra_CancelaUltimoItem()
                    Return FRACASSO
                End If
            End If

            Return SUCESSO

        End Function

        ''' <summary>
        ''' Accepts tipo_aliquota but does not use it; the discount percentage and type are
        ''' forwarded as the adjustment value and type of the other overload.
        ''' </summary>
        Public Function Fendatra_VendeItem(
                Codigo As String,
                descricao As String,
                qtde As String,
                qtde_tipo As String,
                valor_unitario As String,
                valor_unitario_decimais As String,
                Aliquota As String,
                tipo_aliquota As TipoAliquota,
                Percentual_desconto As String,
                unidade_medida As String,
                tipo_desconto As String
            ) As Integer Implements IImpressora.Fendatra_VendeItem

            Return Fendatra_VendeItem(
                 Codigo,
                 descricao,
                 qtde,
                 qtde_tipo,
                 valor_unitario,
                 valor_unitario_decimais,
                 Aliquota,
                 Percentual_desconto,
                 unidade_medida,
                 tipo_desconto
             )

        End Function

        ''' <summary>
        ''' When the last document read back is type 12, its COO is read, EstornaCreditoDebito and
        ''' EncerraDocumento are run and the paper is cut before the receipt is cancelled; a failure
        ''' in any of these steps returns FRACASSO without trying CancelaCupom.
        ''' </summary>
        Public Function Fendatra_CancelaCupomFiscal() As Integer Implements IImpressora.Fendatra_CancelaCupomFiscal
            Dim COO As String = ""
            Dim docModelo As String = ""
            ' Descobre o tipo do documento fiscal

            Const idx As String = "ValorInteiro"

            ' If the document type cannot be read, the reversal block is skipped and CancelaCupom
            ' is sent directly.
            If ExecutaLeitura(
                "LeInteiro",
                idx,
                docModelo,
                New Parametro("NomeInteiro", "TipoUltimoDocEmitido", TipoDados.Texto)
                ) Then
                If docModelo = "12" Then ' 12 = Cupom Fiscal
                    COO = Fendatra_NumeroCupomFiscal()
                    If COO = "" OrElse Not IsNumeric(COO) Then
                        Return FRACASSO
                    End If
                    If False = Me.ExecutaComando(
                                            "EstornaCreditoDebito",
                                            New Parametro("COO", COO, TipoDados.Longo)
                                          ) Then
                        Return FRACASSO
                    End If
                    If False = Me.ExecutaComando(
                                            "EncerraDocumento"
                                          ) Then
                        Return FRACASSO
                    End If
                    ' Corta Papel da CCF
                    CortaPapel()
                End If

            End If

            ' CancelaCupom is sent in every path that reaches here; the paper is cut only when it
            ' succeeds.
            If False = Me.ExecutaComando(
                                    "CancelaCupom"
                                  ) Then
                Return FRACASSO
            End If
            ' Corta Papel do Cupom Cancelado
            CortaPapel()
            Return SUCESSO
        End Function

        Public Function Fendatra_CancelaItem(NumeroItem As String) As Integer Implements IImpressora.Fendatra_CancelaItem
            ' ExecutaComando drops an empty or Nothing NumeroItem, so the command then goes out
            ' without NumItem. That is exactly the command Fendatra_CancelaUltimoItem sends.
            If False = Me.ExecutaComando(
                                    "CancelaItemFiscal",
                                    New Parametro("NumItem", NumeroItem, TipoDados.Inteiro)
                                  ) Then
                Return FRACASSO
            End If
            Return SUCESSO
        End Function

        ''' <summary>
        ''' Sends CancelaItemFiscal with no item number, which the caller relies on to remove the
        ''' last item sold; Fendatra_VendeItem calls it after a failed adjustment.
        ''' </summary>
        Public Function Fendatra_CancelaUltimoItem() As Integer Implements IImpressora.Fendatra_CancelaUltimoItem
            If False = Me.ExecutaComando("CancelaItemFiscal") Then Return FRACASSO
            Return SUCESSO
        End Function

#End Region

#Region "relatórios diversos"

        ' OK 15/12/2009
        Public Function Fendatra_LeituraMemoriaFiscalPorData(inicial As String, final As String, tipo_leitura As String, impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorData

            ' Input S for tipo_leitura selects the simplified reading (Y); anything else sends N.
            Dim _tipo_leitura As String 'var que vai receber o conteudo de tipo_leitura interpretado pela impressora
            Dim _impressao As String 'var que vai receber o conteudo de impressao interpretado pela impressora
            Dim retorno As String = String.Empty

            If tipo_leitura = "S" Then
                _tipo_leitura = "Y"
            Else
                _tipo_leitura = "N"
            End If
            ' Input S for impressao sends Destino I; any other value sends Destino S. Only N then
            ' saves the text to C:\Fendatra\leitura_mf.txt and returns the path; other values cut
            ' the paper and return an empty string.
            If impressao = "S" Then
                _impressao = "I"
            Else
                _impressao = "S"
            End If

            ' The timeout is raised to 60 for the memory reading and restored to DefaultTimeout
            ' afterwards, whether the command succeeded or not.
            Me.DefineTimeout(60)

            If Me.ExecutaComando(
                                            "EmiteLeituraMF",
                                            New Parametro("DataInicial", inicial, TipoDados.Data),
                                            New Parametro("DataFinal", final, TipoDados.Data),
                                            New Parametro("LeituraSimplificada", _tipo_leitura, TipoDados.Indicador),
                                            New Parametro("Destino", _impressao, TipoDados.Texto)) _
                                      Then

                If impressao = "N" Then
                    retorno = GravaArquivo("C:\Fendatra\", "leitura_mf.txt", Me.ObtemTextoViaSerial())
                Else
                    CortaPapel()
                End If

            End If

            Me.DefineTimeout(Me.DefaultTimeout)

            Return retorno

        End Function

        ''' <summary>
        ''' Always returns 1 without sending any command.
        ''' </summary>
        Public Function Fendatra_LeituraXSerial() As Integer Implements IImpressora.Fendatra_LeituraXSerial
            Return 1
        End Function

        ''' <summary>
        ''' Always returns the text 1 without sending any command.
        ''' </summary>
        Public Function Fendatra_InicioFimCOOsMFD() As String Implements IImpressora.Fendatra_InicioFimCOOsMFD
            Return CStr(FRACASSO)
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_LeituraMemoriaFiscalPorReducao(inicial As String, final As String, tipo_leitura As String, impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorReducao
            ' Same S/N mapping, timeout handling and file output as the reading by date, but the
            ' range is given as reduction numbers sent as integers.
            Dim _tipo_leitura As String 'var que vai receber o conteudo de tipo_leitura interpretado pela impressora
            Dim _impressao As String 'var que vai receber o conteudo de impressao interpretado pela impressora
            Dim retorno As String = String.Empty

            If tipo_leitura = "S" Then
                _tipo_leitura = "Y"
            Else
                _tipo_leitura = "N"
            End If
            If impressao = "S" Then
                _impressao = "I"
            Else
                _impressao = "S"
            End If

            Me.DefineTimeout(60)

            If Me.ExecutaComando(
                                        "EmiteLeituraMF",
                                        New Parametro("ReducaoInicial", inicial, TipoDados.Inteiro),
                                        New Parametro("ReducaoFinal", final, TipoDados.Inteiro),
                                        New Parametro("LeituraSimplificada", _tipo_leitura, TipoDados.Indicador),
                                        New Parametro("Destino", _impressao, TipoDados.Texto)) _
                                      Then
                If impressao = "N" Then
                    retorno = GravaArquivo("C:\Fendatra\", "leitura_mf.txt", Me.ObtemTextoViaSerial())
                Else
                    CortaPapel()
                End If

            End If

            Me.DefineTimeout(Me.DefaultTimeout)

            Return retorno
        End Function

        ''' <summary>
        ''' Filter C selects a COO range sent as unsigned longs; any other filter is taken as a date
        ''' range, parsed with DateTime.Parse in the current culture and sent as dd/MM/yyyy. The
        ''' timeout is raised to 300 while the text is read over the serial line.
        ''' </summary>
        Public Function Fendatra_EspelhoMFD(inicial As String, final As String, tipo_filtros As String) As String Implements IImpressora.Fendatra_EspelhoMFD
            Dim nomeIni As String
            Dim nomeFin As String
            Dim valorIni As String
            Dim valorFin As String
            Dim tipoDado As TipoDados

            If (tipo_filtros = "C") Then
                nomeIni = "COOInicial"
                nomeFin = "COOFinal"
                valorIni = inicial
                valorFin = final
                tipoDado = TipoDados.LongoSemSinal
            Else
                nomeIni = "DataInicial"
                nomeFin = "DataFinal"
                valorIni = DateTime.Parse(inicial).ToString("dd/MM/yyyy")
                valorFin = DateTime.Parse(final).ToString("dd/MM/yyyy")
                tipoDado = TipoDados.Data
            End If

            Me.DefineTimeout(300)

            Dim texto As String = String.Empty

            If Me.ExecutaComando(
                                        "EmiteLeituraFitaDetalhe",
                                        New Parametro(nomeIni, valorIni, tipoDado),
                                        New Parametro(nomeFin, valorFin, tipoDado),
                                        New Parametro("Destino", "S", TipoDados.Texto)) _
                                      Then
                texto = ObtemTextoViaSerial().Trim()
            End If

            Me.DefineTimeout(Me.DefaultTimeout)

            ' No file is written when the text is empty, so an empty result means either a failed
            ' command or no printer text.
            If (texto = String.Empty) Then
                Return String.Empty
            End If

            Return GravaArquivo("C:\Fendatra\", "espelho_mfd.txt", texto)

        End Function

        ''' <summary>
        ''' Accepts only filters D and C and the three generation types. Reads the serial number and
        ''' the owner counter, closes the driver, lets DLLReadLeMemorias dump the memories into a
        ''' binary file, converts it with DLLATO17GeraArquivo and reopens the driver on the same
        ''' port. The file name comes from FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704.
        ''' </summary>
        Public Function Fendatra_AtoCotepe1704(
                                inicial As String,
                                final As String,
                                tipo_filtros As String,
                                tipo_geracao As Integer
                            ) As String _
            Implements IImpressora.Fendatra_AtoCotepe1704

            Select Case tipo_filtros
                Case "D", "C"
                    ' continua o processamento
                Case Else
                    Throw New ArgumentException("O tipo de filtro especificado não é válido.")
            End Select

            Dim tipoGeracao1704 As String
            Select Case tipo_geracao
                Case TipoArquivoAtoCotepe1704.MF
                    tipoGeracao1704 = "MF"
                Case TipoArquivoAtoCotepe1704.MFD
                    tipoGeracao1704 = "MFD"
                Case TipoArquivoAtoCotepe1704.TDM
                    tipoGeracao1704 = "TDM"
                Case Else
                    Throw New ArgumentException("O tipo de geração especificado não é válido.")
            End Select

            Dim numero_serie As String = Me.Fendatra_NumeroSerieImpressora()
            ' Arquivo binário (formato interno do fabricante) - parâmetro de entrada
            Dim ArquivoBinario As String = "C:\Fendatra\TodasAsMemoriasEcf.tdm"
            ' Arquivo texto gerado pelo fabricante (formato interno do fabricante) - parâmetro de saída
            Dim arquivoTexto As String = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704(tipoGeracao1704, numero_serie, "C:\Fendatra\")
            Dim strRetorno As String = String.Empty

            ' Dates are converted to yyyyMMdd and the filter letter becomes M before being passed
            ' to the conversion library; a COO filter keeps C and the raw values.
            If (tipo_filtros = "D") Then
                'formata o ato COTEPE para a dll
                inicial = DateTime.Parse(inicial).ToString("yyyyMMdd")
                final = DateTime.Parse(final).ToString("yyyyMMdd")
                tipo_filtros = "M"
            End If

            ' The owner counter is read while the driver is still open and passed to
            ' DLLATO17GeraArquivo as its user argument; if it cannot be read, nothing is dumped
            ' and an empty string is returned.
            If False = Me.ExecutaLeitura("LeInteiro", "ValorInteiro",
                   strRetorno, New Parametro("NomeInteiro", "ContadorProprietarios", TipoDados.Texto)) Then
                Return String.Empty
            End If

            Dim retorno As Integer
            ' The driver is closed so the port is free for DLLReadLeMemorias; the return codes of
            ' both library calls are only logged.
            Me.Fendatra_FinalizaComunicacao()
            retorno = DLLReadLeMemorias(Me.PortaSerial, ArquivoBinario, numero_serie, "1")
            FuncoesAuxiliares.gravaLog("DLLReadLeMemorias", "[" & Me.PortaSerial & "], [" & ArquivoBinario & "], [" & numero_serie & "], [1]", CStr(retorno), "-", gravaLogI, LogType.Information)
            retorno = DLLATO17GeraArquivo(ArquivoBinario, arquivoTexto, inicial, final, tipo_filtros, strRetorno, tipoGeracao1704)
            FuncoesAuxiliares.gravaLog("DLLATO17GeraArquivo", "[" & ArquivoBinario & "], [" & arquivoTexto & "], [" & inicial & "], [" & final & "], [" & tipo_filtros & "], [" & strRetorno & "], [" & tipoGeracao1704 & "]", CStr(retorno), "-", gravaLogI, LogType.Information)
            Me.Fendatra_IniciaComunicacao(Me.PortaSerial)

            ' Success is judged only by the text file existing after the calls; its absence raises
            ' an exception, while a failed reconnection does not.
            If (Not File.Exists(arquivoTexto)) Then
                Throw New Exception("O arquivo não foi gerado pela dll do fabricante.")
            End If
            ' remove linhas com erro
            FuncoesAuxiliares.RemoveLinhaEad(arquivoTexto)
            Return arquivoTexto

        End Function

        ''' <summary>
        ''' Same flow as Fendatra_AtoCotepe1704 but with the filter and generation type given as
        ''' enums; Data maps to filter M with yyyyMMdd dates, COO keeps C.
        ''' </summary>
        Public Function Fendatra_AtoCotepe1704Binario(
                                inicial As String,
                                final As String,
                                tipo_filtros As Fendatra.ERP.ECF.TipoFiltroAtoCotepe1704,
                                tipo_geracao As Fendatra.ERP.ECF.TipoArquivoAtoCotepe1704,
                                destino_arquivos As String
                            ) As String _
            Implements IImpressora.Fendatra_AtoCotepe1704Binario

            Select Case tipo_filtros
                Case TipoFiltroAtoCotepe1704.Data, TipoFiltroAtoCotepe1704.COO
                    ' continua o processamento
                Case Else
                    Throw New ArgumentException("O tipo de filtro especificado não é válido.")
            End Select

            Dim tipoGeracao1704 As String
            Select Case tipo_geracao
                Case TipoArquivoAtoCotepe1704.MF
                    tipoGeracao1704 = "MF"
                Case TipoArquivoAtoCotepe1704.MFD
                    tipoGeracao1704 = "MFD"
                Case TipoArquivoAtoCotepe1704.TDM
                    tipoGeracao1704 = "TDM"
                Case Else
                    Throw New ArgumentException("O tipo de geração especificado não é válido.")
            End Select

            Dim numero_serie As String = Me.Fendatra_NumeroSerieImpressora()
            ' Arquivo binário (formato interno do fabricante) - parâmetro de entrada
            Dim ArquivoBinario As String = "C:\Fendatra\TodasAsMemoriasEcf.tdm"
            ' Arquivo texto gerado pelo fabricante (formato interno do fabricante) - parâmetro de saída
            Dim arquivoTexto As String = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704(tipoGeracao1704, numero_serie, "C:\Fendatra\")
            Dim strRetorno As String = String.Empty
            Dim TipoFiltro As String = "C"

            If (tipo_filtros = TipoFiltroAtoCotepe1704.Data) Then
                'formata o ato COTEPE para a dll
                inicial = DateTime.Parse(inicial).ToString("yyyyMMdd")
                final = DateTime.Parse(final).ToString("yyyyMMdd")
                TipoFiltro = "M"
            End If

            If False = Me.ExecutaLeitura("LeInteiro", "ValorInteiro",
                   strRetorno, New Parametro("NomeInteiro", "ContadorProprietarios", TipoDados.Texto)) Then
                Return String.Empty
            End If

            Dim retorno As Integer
            Me.Fendatra_FinalizaComunicacao()
            retorno = DLLReadLeMemorias(Me.PortaSerial, ArquivoBinario, numero_serie, "1")
            FuncoesAuxiliares.gravaLog("DLLReadLeMemorias", "[" & Me.PortaSerial & "], [" & ArquivoBinario & "], [" & numero_serie & "], [1]", CStr(retorno), "-", gravaLogI, LogType.Information)
            retorno = DLLATO17GeraArquivo(ArquivoBinario, arquivoTexto, inicial, final, TipoFiltro, strRetorno, tipoGeracao1704)
            FuncoesAuxiliares.gravaLog("DLLATO17GeraArquivo", "[" & ArquivoBinario & "], [" & arquivoTexto & "], [" & inicial & "], [" & final & "], [" & TipoFiltro & "], [" & strRetorno & "], [" & tipoGeracao1704 & "]", CStr(retorno), "-", gravaLogI, LogType.Information)
            Me.Fendatra_IniciaComunicacao(Me.PortaSerial)

            If (Not File.Exists(arquivoTexto)) Then
                Throw New Exception("O arquivo não foi gerado pela dll do fabricante.")
            End If

            FuncoesAuxiliares.RemoveLinhaEad(arquivoTexto)
            Return arquivoTexto

        End Function

        ''' <summary>
        ''' Always returns an empty string without sending any command.
        ''' </summary>
        Public Function Fendatra_Cat52(data As String) As String Implements IImpressora.Fendatra_Cat52
            Return String.Empty
        End Function

#End Region

#Region "relatórios fiscais"

        ' OK 15/12/2009
        Public Function Fendatra_LeituraX() As Integer Implements IImpressora.Fendatra_LeituraX
            ' The timeout is raised to 30 for the X reading and restored before the result is
            ' checked; the paper is cut only on success.
            Dim resultado As Boolean
            Me.DefineTimeout(30)
            resultado = Me.ExecutaComando("EmiteLeituraX")
            Me.DefineTimeout(Me.DefaultTimeout)
            If resultado Then
                CortaPapel()
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_ReducaoZ() As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim resultado As Boolean
            ' Same timeout handling as Fendatra_LeituraX, and paper is cut only after a successful
            ' Z.
            Me.DefineTimeout(30)
            resultado = Me.ExecutaComando("EmiteReducaoZ")
            Me.DefineTimeout(Me.DefaultTimeout)
            If resultado Then
                CortaPapel()
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        ''' <summary>
        ''' Runs the Z reduction and, only when it succeeds, the daylight-saving change. The result
        ''' adds up: 1 when the Z fails, 2 when Z and the change succeed, 3 when Z succeeds but the
        ''' change fails.
        ''' </summary>
        Public Function Fendatra_ReducaoZ(ativarHorarioVerao As Boolean) As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim retornoRZ As Integer
            Dim retornoAcerto As Integer = 0
            retornoRZ = Fendatra_ReducaoZ()
            If (retornoRZ = SUCESSO) Then
                retornoAcerto += IIf(Fendatra_ConfigurarHorarioVerao(ativarHorarioVerao), 0, 1) + 2
            End If

            Return (retornoRZ + retornoAcerto)

        End Function

#End Region

#Region "Métodos para informações não contábeis do ECF-IF"

        ''' <summary>
        ''' Reads every total of the last Z reduction and returns one string of 20 fields separated
        ''' by semicolons, the first being date:time. Any failed read stops the method and returns a
        ''' text starting with [ERRO] instead of throwing.
        ''' </summary>
        Public Function Fendatra_DadosUltimaReducao(
                StrCaminhoArquivo As String
            ) As String Implements IImpressora.Fendatra_DadosUltimaReducao

            Dim CRZ As String = String.Empty
            Dim data As String = String.Empty
            Dim hora As String = String.Empty
            Dim dataMovimento As String = String.Empty
            Dim ECF As String = String.Empty
            Dim NumSerie As String = String.Empty
            Dim CRO As String = String.Empty
            Dim COOInicial As String = String.Empty
            Dim COOFinal As String = String.Empty
            Dim GT As String = String.Empty
            Dim vlVendaBruta As String = String.Empty
            Dim ICMS As String
            Dim respostaRZ As String
            Dim vlCancelamentoICMS As String = String.Empty
            Dim vlDescontoICMS As String = String.Empty
            Dim vlAcrescimoICMS As String = String.Empty
            Dim ISSQN As String
            Dim vlCancelamentoISSQN As String = String.Empty
            Dim vlDescontoISSQN As String = String.Empty
            Dim vlAcrescimoISSQN As String = String.Empty
            Dim aliquotasICMS As String = String.Empty
            Dim aliquotasISSQN As String = String.Empty
            Dim vlAliqFICMS As String = String.Empty
            Dim vlAliqIICMS As String = String.Empty
            Dim vlAliqNICMS As String = String.Empty
            Dim vlAliqFISSQN As String = String.Empty
            Dim vlAliqIISSQN As String = String.Empty
            Dim vlAliqNISSQN As String = String.Empty
            Dim strI As String
            Dim flgAliquota As String = String.Empty
            Dim valorAliquota As String = String.Empty
            Dim totalAliquota As String = String.Empty
            ISSQN = String.Empty
            ICMS = String.Empty
            respostaRZ = String.Empty
            Dim totICMSRZ As Double = 0
            Dim totISSRZ As Double = 0

            ' The CRZ counter is the index of every ...Reducao[] register read below.
            CRZ = Me.Fendatra_ObterContador("CRZ")

            ' Only the exact text 0 is caught here; any other CRZ value is used as the register
            ' index.
            If CRZ = "0" Then Return "[ERRO] Não foi possível ler o Contador de Reduções Z (CRZ)."

            ' Obtém a data de impressão da última Redução Z
            ' DataReducao[CRZ] - Indexado - G8 para as últimas 365 Reduções Z
            ' Data de impressão da Redução Z (no formato dd/mm/aa)
            If False = Me.ExecutaLeitura("LeData", "ValorData", data, New Parametro("NomeData", "DataReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler a data de impressão da Redução Z."
            ' Separators are removed, so a date ddmmaa and a time hhmm go into the first field.
            data = data.Replace("/", "")
            ' Obtém a hora de impressão da última Redução Z
            ' HoraReducao[CRZ] - Indexado - G8 para as últimas 365 Reduções Z
            ' Hora de impressão da Redução Z (no formato hh:mm)
            If False = Me.ExecutaLeitura("LeHora", "ValorHora", hora, New Parametro("NomeHora", "HoraReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler a hora de impressão da Redução Z."
            hora = hora.Replace(":", "")

            ' Obtém o número do ECF
            ECF = Me.Fendatra_NumeroECF()
            If ECF = String.Empty Then Return "[ERRO] Não foi possível ler o número do ECF."

            ' Obtém o número de série do ECF
            NumSerie = Me.Fendatra_NumeroSerieImpressora()
            If NumSerie = String.Empty Then Return "[ERRO] Não foi possível ler o número de série do ECF."

            ' Obtém o contador CRO
            ' ContadorReinicioReducao[CRZ] - Indexado - G8 para as últimas 365 Reduções Z
            ' Contador de reinício de operação
            If False = Me.ExecutaLeitura("LeInteiro", "ValorInteiro", CRO, New Parametro("NomeInteiro", "ContadorReinicioReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o Contador de Reinícios de Operação (CRO)."

            ' Obtém o COO Inicial
            If CDbl(CRZ) = 1 Then
                COOInicial = CStr(1)
            Else
                ' COOReducao[CRZ] - Indexado - G8 para as últimas 365 Reduções Z
                ' Último documento emitido na Redução Z (de 01 a 999999999)
                If False = Me.ExecutaLeitura("LeInteiro", "ValorInteiro", COOInicial,
                                             New Parametro("NomeInteiro", "COOReducao[" + CStr(CDbl(CRZ) - 1) + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o COO inicial do movimento."
                ' Soma 1 para ter o COO inicial
                COOInicial = (Integer.Parse(COOInicial) + 1).ToString()
            End If

            Dim decValorAliquota As Double
            Dim decTotalAliquota As Double

            ' Obtém o COO da Redução Z
            ' COOReducao[CRZ] - Indexado - G8 para as últimas 365 Reduções Z
            ' Último documento emitido na Redução Z (de 01 a 999999999)
            If False = Me.ExecutaLeitura("LeInteiro", "ValorInteiro", COOFinal,
                                         New Parametro("NomeInteiro", "COOReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o COO final do movimento."
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlVendaBruta, New Parametro("NomeDadoMonetario", "VendaBrutaReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler a venda bruta da Redução Z."

            ' Money values become cents: FormatNumber gives 1.234,56, then removing dots and
            ' commas gives 123456. The same conversion is applied to every total below.
            vlVendaBruta = FormatNumber(vlVendaBruta, 2).Replace(".", "").Replace(",", "")

            ' Obtém o Val ICMS Cancelamento
            ' Cancelamentos de ICMS (contador de 13 dígitos)
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlCancelamentoICMS, New Parametro("NomeDadoMonetario", "CancelamentosICMSReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o total de Cancelamento de ICMS da Redução Z."
            vlCancelamentoICMS = FormatNumber(vlCancelamentoICMS, 2).Replace(".", "").Replace(",", "")
            ' Acrescimo de ICMS
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlAcrescimoICMS, New Parametro("NomeDadoMonetario", "AcrescimosReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o total de Acréscimos de ICMS da Redução Z."
            vlAcrescimoICMS = FormatNumber(vlAcrescimoICMS, 2).Replace(".", "").Replace(",", "")
            ' Descontos de ICMS
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlDescontoICMS, New Parametro("NomeDadoMonetario", "DescontosReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o total de Desconto de ICMS da Redução Z."
            vlDescontoICMS = FormatNumber(vlDescontoICMS, 2).Replace(".", "").Replace(",", "")
            ' Obtém o Val ISSQN Cancelamento
            ' Cancelamentos de ISSQN (contador de 13 dígitos)
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlCancelamentoISSQN, New Parametro("NomeDadoMonetario", "CancelamentosISSQNReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o total de Cancelamento de ISSQN da Redução Z."
            vlCancelamentoISSQN = FormatNumber(vlCancelamentoISSQN, 2).Replace(".", "").Replace(",", "")
            ' Acrescimo de ISSQN
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlAcrescimoISSQN, New Parametro("NomeDadoMonetario", "AcrescimosISSQNReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o valor de Acréscimos de ISSQN da Redução Z."
            vlAcrescimoISSQN = FormatNumber(vlAcrescimoISSQN, 2).Replace(".", "").Replace(",", "")
            ' Descontos de ISSQN
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlDescontoISSQN, New Parametro("NomeDadoMonetario", "DescontosISSQNReducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o valor de Descontos de ISSQN da Redução Z."
            vlDescontoISSQN = FormatNumber(vlDescontoISSQN, 2).Replace(".", "").Replace(",", "")

            ' alíquotas de ICMS
            ' Total da Alíquota de Substituição Tributária
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlAliqFICMS, New Parametro("NomeDadoMonetario", "TotalAliquotaF1Reducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o valor da alíquota de Substituição Tributária de ICMS."
            totICMSRZ = totICMSRZ + Double.Parse(vlAliqFICMS)
            vlAliqFICMS = FormatNumber(vlAliqFICMS, 2).Replace(".", "").Replace(",", "")

            ' Total da Alíquota de isenção
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlAliqIICMS, New Parametro("NomeDadoMonetario", "TotalAliquotaI1Reducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o valor da alíquota de Isenção de ICMS."
            totICMSRZ = totICMSRZ + Double.Parse(vlAliqIICMS)
            vlAliqIICMS = FormatNumber(vlAliqIICMS, 2).Replace(".", "").Replace(",", "")

            ' Total da alíquota Não Incidência
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlAliqNICMS, New Parametro("NomeDadoMonetario", "TotalAliquotaN1Reducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o valor da alíquota de Não Incidência de ICMS."
            totICMSRZ = totICMSRZ + Double.Parse(vlAliqNICMS)
            vlAliqNICMS = FormatNumber(vlAliqNICMS, 2).Replace(".", "").Replace(",", "")

            ' alíquotas de ISS
            ' Total da Alíquota de Substituição Tributária
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlAliqFISSQN, New Parametro("NomeDadoMonetario", "TotalAliquotaFS1Reducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o valor da alíquota de Substituição Tributária de ISSQN."
            totISSRZ = totISSRZ + Double.Parse(vlAliqFISSQN)
            vlAliqFISSQN = FormatNumber(vlAliqFISSQN, 2).Replace(".", "").Replace(",", "")

            ' Total da Alíquota de isenção
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlAliqIISSQN, New Parametro("NomeDadoMonetario", "TotalAliquotaIS1Reducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o valor da alíquota de Isenção de ISSQN."
            totISSRZ = totISSRZ + Double.Parse(vlAliqIISSQN)
            vlAliqIISSQN = FormatNumber(vlAliqIISSQN, 2).Replace(".", "").Replace(",", "")

            ' Total da alíquota Não Incidência
            If False = Me.ExecutaLeitura("LeMoeda", "ValorMoeda", vlAliqNISSQN, New Parametro("NomeDadoMonetario", "TotalAliquotaNS1Reducao[" + CRZ + "]", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler o valor da alíquota de Não Incidência de ISSQN."
            totISSRZ = totISSRZ + Double.Parse(vlAliqNISSQN)
            vlAliqNISSQN = FormatNumber(vlAliqNISSQN, 2).Replace(".", "").Replace(",", "")

            ' Obtém os dados da última Redução Z
            ' DadosUltimaReducaoZ - G? para a última Redução Z
            ' Dados completos da Redução Z
            If False = Me.ExecutaLeitura("LeTexto", "ValorTexto", respostaRZ, New Parametro("NomeTexto", "DadosUltimaReducaoZ", TipoDados.Texto)) Then Return "[ERRO] Não foi possível ler os dados da última Redução Z."
            ' A RZ possui 616 dígitos
            If Not respostaRZ.Length = 616 Then Return "[ERRO] Não foi possível ler os dados da última Redução Z."
            ' Números do GT
            ' 18 dígitos a partir da posição 2
            GT = Int64.Parse(respostaRZ.Substring(2, 18)).ToString()
            ' 6 dígitos a partir da posição 582
            dataMovimento = respostaRZ.Substring(582, 6)
            ' insere o século no ano
            dataMovimento = dataMovimento.Substring(0, 4) & "20" & dataMovimento.Substring(4, 2)

            ' Obtém os valores e as flags de cada alíquota de ICMS e ISSQN
            ' Loop para percorrer as 16 posições de alíquotas
            Dim i As Integer = 0
            ' Reads the 16 rate slots 00 to 15: for each, the ICMS indicator, the rate and its
            ' total. A failure in any of the three reads aborts the whole method.
            While i <= 15

                strI = i.ToString().PadLeft(2, "0"c)

                If Not Me.ExecutaLeitura("LeIndicador", "ValorNumericoIndicador", flgAliquota,
                                          New Parametro("NomeIndicador", String.Format("Aliquota{0}ICMSReducao[{1}]", strI, CRZ), TipoDados.Texto)) _
                    OrElse Not Me.ExecutaLeitura("LeMoeda", "ValorMoeda", valorAliquota,
                                                New Parametro("NomeDadoMonetario", String.Format("Aliquota{0}Reducao[{1}]", strI, CRZ), TipoDados.Texto)) _
                    OrElse Not Me.ExecutaLeitura("LeMoeda", "ValorMoeda", totalAliquota,
                                                New Parametro("NomeDadoMonetario", String.Format("TotalAliquota{0}Reducao[{1}]", strI, CRZ), TipoDados.Texto)) Then
                    Return "[ERRO] Não foi possível ler as alíquotas da impressora."
                End If

                decValorAliquota = Double.Parse(valorAliquota)
                decTotalAliquota = Double.Parse(totalAliquota)

                ' Slots with a rate of zero are skipped; the rest are added as rate:total|
                ' entries, the rate padded to 4 digits. Example: rate 7,00 with total 123,45 gives
                ' 0700:12345|, and its total is added to the ICMS sum when the indicator is 1,
                ' otherwise to the ISSQN sum.
                If decValorAliquota > 0 Then

                    ' Retira os pontos e as vírgulas
                    valorAliquota = FormatNumber(decValorAliquota, 2).Replace(".", "").Replace(",", "").PadLeft(4, "0"c)

                    ' Retira os pontos e as vírgulas
                    totalAliquota = FormatNumber(decTotalAliquota, 2).Replace(".", "").Replace(",", "")

                    ' Alíquota ICMS
                    If flgAliquota = "1" Then
                        aliquotasICMS = aliquotasICMS & String.Format("{0}:{1}|", valorAliquota, totalAliquota)
                        totICMSRZ = totICMSRZ + decTotalAliquota
                    Else
                        aliquotasISSQN = aliquotasISSQN & String.Format("{0}:{1}|", valorAliquota, totalAliquota)
                        totISSRZ = totISSRZ + decTotalAliquota
                    End If
                End If

                i = i + 1
            End While

            ' Each list ends with the I, F and N totals, so even with no rate slots the field
            ' still has three entries.
            aliquotasICMS = aliquotasICMS & "I:" & vlAliqIICMS & "|F:" & vlAliqFICMS & "|N:" & vlAliqNICMS
            aliquotasISSQN = aliquotasISSQN & "I:" & vlAliqIISSQN & "|F:" & vlAliqFISSQN & "|N:" & vlAliqNISSQN

            ' Total ICMS
            ICMS = FormatNumber(totICMSRZ, 2).Replace(".", "").Replace(",", "")
            ' Total ISSQN
            ISSQN = FormatNumber(totISSRZ, 2).Replace(".", "").Replace(",", "")

            ' Retorno
            Return _
                data & ":" & hora & ";" &
                dataMovimento & ";" &
                ECF & ";" &
                NumSerie & ";" &
                CRO & ";" &
                CRZ & ";" &
                COOInicial & ";" &
                COOFinal & ";" &
                GT & ";" &
                vlVendaBruta & ";" &
                vlCancelamentoICMS & ";" &
                vlDescontoICMS & ";" &
                ISSQN & ";" &
                vlCancelamentoISSQN & ";" &
                vlDescontoISSQN & ";" &
                ICMS & ";" &
                vlAcrescimoICMS & ";" &
                vlAcrescimoISSQN & ";" &
                aliquotasICMS & ";" &
                aliquotasISSQN

        End Function

        ' OK 15/12/2009
        Public Function Fendatra_CupomFiscalAberto() As Integer Implements IImpressora.Fendatra_CupomFiscalAberto
            Dim flags As String = FlagsFiscais()
            If flags <> "" Then
                ' Character 4 is bit 10 of Indicadores. The mapping is inverted: a set bit returns
                ' 0, a clear bit returns 1, and 2 means the flags could not be read.
                ' Fendatra_FechaCupom treats 0 as the receipt still being open, and
                ' Fendatra_VerificaImpressoraLigada treats 2 as the printer being off.
                If flags.Substring(4, 1) = "1" Then
                    Return (0)
                Else
                    Return 1
                End If
            End If
            Return (2)
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_DataHora() As String Implements IImpressora.Fendatra_DataHora
            ' Returns ddmmaa###hhmmss, or an empty string when either read fails or the date does
            ' not have three parts.
            Dim hora As String
            Dim data As String = String.Empty
            hora = String.Empty
            If False = Me.ExecutaLeitura(
                                "LeData",
                                "ValorData",
                                data,
                                New Parametro("NomeData", "Data", TipoDados.Texto)
                            ) Then
                Return String.Empty
            End If

            ' Formata o retorno de data como ddmmaa
            ' antes a data era retornada como dd/mm/yyyy
            Dim partes As String() = data.Split("/"c)
            If Not partes.Length = 3 Then
                FuncoesAuxiliares.gravaLog("Fendatra_DataHora", "-", "-", "A impressora fiscal não retornou a data no formato esperado.", gravaLogI, LogType.Information)
                Return String.Empty
            End If
            ' The year part is cut to its last two digits, so it must have at least four
            ' characters; for dd/mm/yyyy input, 01/02/yyyy gives 0102 plus the last two digits of
            ' yyyy.
            data = partes(0) & partes(1) & partes(2).Substring(2, 2)

            If False = Me.ExecutaLeitura(
                                "LeHora",
                                "ValorHora",
                                hora,
                                New Parametro("NomeHora", "Hora", TipoDados.Texto)
                            ) Then
                Return String.Empty
            End If

            ' hora vem no formato hh:mm:ss, formata para hhmmss
            hora = hora.Replace(":", "").Trim()

            Return data & "###" & hora
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_FimDePapel() As Integer Implements IImpressora.Fendatra_FimDePapel
            ' Character 6 is bit 8 of Indicadores: set returns SUCESSO (0), clear returns FRACASSO
            ' (1) and unreadable flags return 2.
            Dim flags As String = FlagsFiscais()
            If Not flags = "" Then
                If flags.Substring(6, 1) = "1" Then
                    Return SUCESSO
                Else
                    Return FRACASSO
                End If
            End If
            ' Não foi possível obter as informações
            Return 2
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_PoucoPapel() As Integer Implements IImpressora.Fendatra_PoucoPapel
            ' An indicator of 1 returns SUCESSO; 0 and a failed read both return FRACASSO, so a
            ' caller cannot tell the two apart.
            Dim valor As String = String.Empty
            If Me.ExecutaLeitura(
                            "LeIndicador",
                            "ValorNumericoIndicador",
                            valor,
                            New Parametro("NomeIndicador", "SensorPoucoPapel", TipoDados.Texto)
                           ) Then
                If valor = "1" Then
                    Return SUCESSO
                Else
                    Return FRACASSO
                End If
            End If
            Return FRACASSO
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_ImpressoraBloqueada() As Integer Implements IImpressora.Fendatra_ImpressoraBloqueada
            ' Character 9 is bit 5 of Indicadores, using the same 0, 1, 2 mapping as
            ' Fendatra_FimDePapel.
            Dim flags As String = Me.FlagsFiscais()
            If flags <> "" Then
                If flags.Substring(9, 1) = "1" Then
                    Return SUCESSO
                Else
                    Return FRACASSO
                End If
            End If
            ' Não foi possível obter as informações
            Return 2
        End Function

        ''' <summary>
        ''' Always returns FRACASSO without querying the printer.
        ''' </summary>
        Public Function Fendatra_LeituraXPendente() As Integer Implements IImpressora.Fendatra_LeituraXPendente
            Return FRACASSO
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_NumeroCupomFiscal() As String Implements IImpressora.Fendatra_NumeroCupomFiscal
            ' Returns the COO counter as the text read from the printer, or an empty string on
            ' failure; Fendatra_FechaCupom and Fendatra_CancelaCupomFiscal depend on this.
            Dim resultado As String = String.Empty
            If False = Me.ExecutaLeitura(
                                        "LeInteiro",
                                        "ValorInteiro",
                                        resultado,
                                        New Parametro("NomeInteiro", "COO", TipoDados.Texto)
                                       ) Then
                Return String.Empty
            End If
            Return resultado
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_NumeroECF() As String Implements IImpressora.Fendatra_NumeroECF
            ' Returns the ECF number text, or empty on failure; Fendatra_DadosUltimaReducao treats
            ' empty as an error.
            Dim resultado As String = String.Empty
            If False = Me.ExecutaLeitura(
                                        "LeInteiro",
                                        "ValorInteiro",
                                        resultado,
                                        New Parametro("NomeInteiro", "ECF", TipoDados.Texto)
                                     ) Then
                Return String.Empty
            End If
            Return resultado
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_NumeroSerieImpressora() As String Implements IImpressora.Fendatra_NumeroSerieImpressora
            ' Returns the serial number text, or empty on failure; the memory-dump methods pass it
            ' on even when empty.
            Dim resultado As String = String.Empty
            If False = Me.ExecutaLeitura(
                                        "LeTexto",
                                        "ValorTexto",
                                        resultado,
                                        New Parametro("NomeTexto", "NumeroSerieECF", TipoDados.Texto)
                                     ) Then
                Return String.Empty
            End If
            Return resultado
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_ReducaoZPendente() As Integer Implements IImpressora.Fendatra_ReducaoZPendente
            ' Character 7 is bit 7 of Indicadores, using the same 0, 1, 2 mapping as
            ' Fendatra_FimDePapel.
            Dim flags As String = Me.FlagsFiscais()
            If flags <> "" Then
                If flags.Substring(7, 1) = "1" Then
                    Return SUCESSO
                Else
                    Return FRACASSO
                End If
            End If
            ' Não foi possível obter as informações
            Return 2
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_Reinicio() As String Implements IImpressora.Fendatra_Reinicio
            ' Returns the CRO counter as text, or an empty string when the read fails.
            Dim resultado As String = String.Empty
            ' Muda o comando de retorno de Reinicio para CRO
            If False = Me.ExecutaLeitura(
                                        "LeInteiro",
                                        "ValorInteiro",
                                        resultado,
                                        New Parametro("NomeInteiro", "CRO", TipoDados.Texto)
                                    ) _
                    Then
                Return String.Empty
            End If
            Return resultado
        End Function

        ''' <summary>
        ''' Returns the amount still to pay on the open document: net total minus amount paid, with
        ''' thousands dots removed and the comma turned into a dot. Example: 1.234,50 becomes
        ''' 1234.50. Fendatra_FechaCupom passes this value to the payment check.
        ''' </summary>
        Public Function Fendatra_SubTotal() As String Implements IImpressora.Fendatra_SubTotal
            Dim vltd As String = String.Empty
            Dim vlvp As String = String.Empty
            If False = Me.ExecutaLeitura(
                                        "LeMoeda",
                                        "ValorMoeda",
                                        vltd,
                                        New Parametro("NomeDadoMonetario", "TotalDocLiquido", TipoDados.Texto)
                                    ) Then
                Return String.Empty
            End If
            If False = Me.ExecutaLeitura(
                                        "LeMoeda",
                                        "ValorMoeda",
                                        vlvp,
                                        New Parametro("NomeDadoMonetario", "TotalDocValorPago", TipoDados.Texto)
                                    ) Then
                Return String.Empty
            End If
            Return FormatNumber(CDbl(vltd) - CDbl(vlvp), 2).Replace(".", "").Replace(",", ".")
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_GrandeTotal() As String Implements IImpressora.Fendatra_GrandeTotal
            ' Returns the grand total in cents; 1.234,56 becomes 123456.
            Dim resultado As String = String.Empty
            If False = Me.ExecutaLeitura(
                                        "LeMoeda",
                                        "ValorMoeda",
                                        resultado,
                                        New Parametro("NomeDadoMonetario", "GT", TipoDados.Texto)
                                    ) Then
                Return String.Empty
            End If
            ' O resultado é retornado sem pontos e sem vírgulas
            Return FormatNumber(resultado, 2).Replace(".", "").Replace(",", "")
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_ObterContador(contador As String) As String Implements IImpressora.Fendatra_ObterContador
            ' Only the eight listed counter names are accepted, and any other name throws
            ' ArgumentException before the printer is queried.
            Select Case contador
                Case "COO", "CRZ", "CRO", "GNF", "CDC", "NFC", "GRG", "CCF"
                    ' continue sua execução
                Case Else
                    Throw New ArgumentException("O contador especificado não é válido.")
            End Select

            Dim resultado As String = String.Empty
            If False = Me.ExecutaLeitura(
                                        "LeInteiro",
                                        "ValorInteiro",
                                        resultado,
                                        New Parametro("NomeInteiro", contador, TipoDados.Texto)
                                    ) Then
                Return String.Empty
            End If
            Return resultado
        End Function

        ' OK 15/12/2009
        Public Function Fendatra_VendaBruta() As String Implements IImpressora.Fendatra_VendaBruta
            ' Reads the day's gross sales.
            Dim resultado As String = String.Empty
            If False = Me.ExecutaLeitura(
                                        "LeMoeda",
                                        "ValorMoeda",
                                        resultado,
                                        New Parametro("NomeDadoMonetario", "TotalDiaVendaBruta", TipoDados.Texto)
                                    ) Then
                Return String.Empty
            End If
            ' Only the thousand dots are removed, so the comma stays: 1234,50 gives "1234,50", not
            ' cents as in Fendatra_GrandeTotal.
            Return FormatNumber(resultado, 2).Replace(".", "")
        End Function

        ''' <summary>
        ''' Arredondamento 1 returns T; any other value and a failed read both return A.
        ''' </summary>
        Public Function Fendatra_VerificaTruncamento() As String Implements IImpressora.Fendatra_VerificaTruncamento
            Dim resultado As String = String.Empty
            If Me.ExecutaLeitura(
                                        "LeInteiro",
                                        "ValorInteiro",
                                        resultado,
                                        New Parametro("NomeInteiro", "Arredondamento", TipoDados.Texto)
                                    ) Then
                If resultado = "1" Then
                    Return "T"
                End If
                Return "A"
            End If
            Return "A"
        End Function

        ''' <summary>
        ''' Sends EntradaHV as 1 to turn daylight-saving time on and 0 to turn it off; returns the
        ''' command result as a Boolean.
        ''' </summary>
        Public Function Fendatra_ConfigurarHorarioVerao(ativar As Boolean) As Boolean Implements IImpressora.Fendatra_ConfigurarHorarioVerao
            Dim entrada As Integer
            If ativar Then
                entrada = 1
            Else
                entrada = 0
            End If
            If False = Me.ExecutaComando(
                                        "AcertaHorarioVerao",
                                        New Parametro("EntradaHV", CStr(entrada), TipoDados.Indicador)
                                    ) Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Because the command is LeIndicador, ExecutaLeitura reduces the answer to its first
        ''' character; only 1 gives True, and a failed read gives False.
        ''' </summary>
        Public Function Fendatra_HorarioVerao() As Boolean Implements IImpressora.Fendatra_HorarioVerao
            Dim resultado As String = String.Empty
            If Me.ExecutaLeitura(
                                        "LeIndicador",
                                        "HorarioVerao",
                                        resultado,
                                        New Parametro("NomeIndicador", "HorarioVerao", TipoDados.Texto)
                                    ) Then
                Return resultado = "1"
            End If
            Return False
        End Function

        ''' <summary>
        ''' Always returns 100 without querying the printer.
        ''' </summary>
        Public Function FendatraRecuperarPercentualMemoriaFiscalDisponivel() As Decimal Implements IImpressora.FendatraRecuperarPercentualMemoriaFiscalDisponivel
            Dim percentual As Decimal = New Decimal(100L)
            Return percentual
        End Function

        ''' <summary>
        ''' Forwards to Fendatra_CupomNaoFiscalNaoVinculado with the index, the value, -2 and two
        ''' empty strings.
        ''' </summary>
        Public Function Fendatra_Sangria(valor As String, indice As String) As Integer Implements IImpressora.Fendatra_Sangria
            Return Fendatra_CupomNaoFiscalNaoVinculado(indice, valor, "-2", "", "")
        End Function

        ''' <summary>
        ''' Uses the same call and the same -2 argument as Fendatra_Sangria; only the caller's index
        ''' and value differ.
        ''' </summary>
        Public Function Fendatra_Suprimento(valor As String, indice As String) As Integer Implements IImpressora.Fendatra_Suprimento
            Return Fendatra_CupomNaoFiscalNaoVinculado(indice, valor, "-2", "", "")
        End Function

        Public Function Fendatra_AbreGaveta() As Integer Implements IImpressora.Fendatra_AbreGaveta
            ' Returns FRACASSO if ExecutaComando reports failure after its retries, otherwise
            ' SUCESSO.
            If False = Me.ExecutaComando("AbreGaveta") Then Return FRACASSO
            Return SUCESSO
        End Function

        Public Function Fendatra_Autenticacao() As Integer Implements IImpressora.Fendatra_Autenticacao
            If False = Me.ExecutaComando("ImprimeAutenticacao") Then Return FRACASSO
            Return SUCESSO
        End Function

        ''' <summary>
        ''' A blank name returns FRACASSO without sending anything; longer names are cut to their
        ''' first 15 characters, untrimmed, and the method is defined as allowing linked documents.
        ''' </summary>
        Public Function Fendatra_CadastraFormaPagamento(FormaPagamento As String) As Integer Implements IImpressora.Fendatra_CadastraFormaPagamento
            If Trim(FormaPagamento) = String.Empty Then
                Return FRACASSO
            End If
            If FormaPagamento.Length > 15 Then
                FormaPagamento = FormaPagamento.Substring(0, 15)
            End If
            If False = Me.ExecutaComando(
                                        "DefineMeioPagamento",
                                        New Parametro("NomeMeioPagamento", FormaPagamento, TipoDados.Texto),
                                        New Parametro("PermiteVinculado", "y", TipoDados.Inteiro)
                                    ) Then
                Return FRACASSO
            End If
            Return SUCESSO
        End Function

        ''' <summary>
        ''' Defines a management report by name and returns SUCESSO or FRACASSO from the command
        ''' result.
        ''' </summary>
        Private Function Fendatra_CadastraRelatorioGerencial(Nome As String) As Integer
            If Me.ExecutaComando("DefineGerencial", New Parametro("NomeGerencial", Nome, TipoDados.Texto)) Then
                Return SUCESSO
            End If
            Return FRACASSO
        End Function

        ''' <summary>
        ''' Defines a non-fiscal total by name and returns SUCESSO or FRACASSO from the command
        ''' result.
        ''' </summary>
        Private Function Fendatra_CadastraTotalizadorNaoFiscal(Nome As String) As Integer
            If Me.ExecutaComando("DefineNaoFiscal", New Parametro("NomeNaoFiscal", Nome, TipoDados.Texto)) Then
                Return SUCESSO
            End If
            Return FRACASSO
        End Function

#End Region

#Region "Tipos auxiliares"

        ''' <summary>
        ''' One named, typed value for DLLG2_AdicionaParam. As a Structure its default value has
        ''' Nothing for Nome and Valor, and ExecutaComando skips it, which is how optional entries
        ''' in a parameter array are left out.
        ''' </summary>
        Private Structure Parametro
            Public Property Nome As String
            Public Property Valor As String
            Public Property Tipo As TipoDados

            Public Sub New(nomeParam As String, valorParam As String, tipoParam As TipoDados)
                Me.Nome = nomeParam
                Me.Valor = valorParam
                Me.Tipo = tipoParam
            End Sub
        End Structure

        ''' <summary>
        ''' Numeric codes passed to DLLG2_AdicionaParam as TipoParam; the values are sent unchanged,
        ''' so they must not be renumbered.
        ''' </summary>
        Private Enum TipoDados As Integer
            Indicador = 0
            Data = 2
            Hora = 3
            Inteiro = 4
            Longo = 5
            Monetario = 6
            Texto = 7
            InteiroSemSinal = 9
            LongoSemSinal = 10
        End Enum

#End Region

    End Class

End Namespace

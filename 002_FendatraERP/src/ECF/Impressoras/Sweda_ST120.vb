' Drives a fiscal receipt printer for the IImpressora interface by calling entry points of
' CONVECF.DLL, logging each call through gravaLog and returning either an integer code mapped by
' Fendatra_TrataRetorno or a piece of text. A sale runs through Fendatra_IniciaCupom, one
' Fendatra_VendeItem per item and then Fendatra_FechaCupom, which itself sends the
' start-of-closing, payment and finish-of-closing commands in that order and writes progress to
' the state file. Printer status arrives as raw ST1/ST2 bytes, which VerificaRetornoImpressora
' packs into a 16-character string of 0s and 1s; the paper checks read single positions of it, and
' GetMensagensImpressora turns it and the ST3 code into readable messages through two lazily built
' dictionaries. The report methods (fiscal memory readings, MFD mirror, CAT52 and Ato Cotepe
' files) have the DLL write a file and return its expected path, or "" when the call or the file
' check fails. _arredondamento is only set inside Fendatra_IniciaComunicacao.
Imports System.Text

Namespace ECF.Impressoras

    ''' <summary>
    ''' Fiscal printer driver behind IImpressora. Every printer operation goes through a CONVECF.DLL
    ''' entry point, and the code treats a DLL return of 1 as success. Most public methods pass that
    ''' raw code through Fendatra_TrataRetorno, which inverts it, so callers see 0 for success, -2
    ''' for 999 and 1 for anything else. Methods that return text use "" for failure instead.
    ''' </summary>
    Partial Friend Class Sweda_ST120
        Inherits ImpressoraFiscal
        Implements IImpressora

#Region " Variáveis privadas "

        ''' <summary>
        ''' Dicionário de configuração que fornece a descrição do motivo de erro
        ''' de comunicação (ST1 e ST2) com a impressora, descobertos através do 
        ''' retorno do método VerificaRetornoImpressora. Quando a comunicação com
        ''' impressora falha, a resposta traz em código o motivo (ver manual da 
        ''' impressora).
        ''' </summary>
        ''' <remarks></remarks>
        Private _descricaoSt1St2 As Dictionary(Of Integer, String)

        ''' <summary>
        ''' Dicionário de configuração que fornece a descrição do motivo de erro
        ''' de comunicação (ST3) com a impressora, descobertos através do 
        ''' retorno do método RetornoImpressoraMFD. Quando a comunicação com
        ''' impressora falha, a resposta traz em código o motivo (ver manual da 
        ''' impressora).
        ''' </summary>
        ''' <remarks></remarks>
        Private _descricaoSt3 As Dictionary(Of Integer, String)

        ''' <summary>
        ''' Nome do aplicativo, já com a versão, que é usada para gerar o texto
        ''' complementar do cupom fiscal.
        ''' </summary>
        ''' <remarks></remarks>
        Private _nomeAplicativo As String

        ''' <summary>
        ''' Determina se o método gravaLog deve gravar ou não informações em log.
        ''' </summary>
        ''' <remarks></remarks>
        Private _gravaLog As Boolean

        ''' <summary>
        ''' Path of the state file. Fendatra_FechaCupom writes "estado=2" into it when it is set.
        ''' </summary>
        Private _arquivoDeEstado As String

        ''' <summary>
        ''' Holds "A" or "T" from Fendatra_VerificaTruncamento, set during
        ''' Fendatra_IniciaComunicacao.
        ''' </summary>
        Private _arredondamento As String

        ''' <summary>
        ''' Backing field for impressaoLinhaI; within this class it is only read and written through
        ''' that property.
        ''' </summary>
        Private _impressaoLinha As Boolean

        ''' <summary>
        ''' Buffer capacity for the ISS rate index list in Fendatra_DadosUltimaReducao.
        ''' </summary>
        Private Const BUFFERMIN As Integer = 48

        ''' <summary>
        ''' Capacity of the buffer that receives the comma-separated list of programmed managerial
        ''' reports in CadastraRelatoriosGerenciaisPaf.
        ''' </summary>
        Private Const BUFFERMAX As Integer = 600

#End Region

#Region " Métodos e funções da DLL CONVECF "

        ''' <summary>
        ''' Each Declare binds a private name to the export of the same name in CONVECF.DLL; the
        ''' library is loaded on the first call, so a missing DLL only shows up as an exception at
        ''' that point, which Fendatra_CarregamentoDependencias lets callers check for in advance.
        ''' </summary>
        Private Declare Function ECF_AbrePortaSerial Lib "CONVECF.DLL" Alias "ECF_AbrePortaSerial" () As Integer
        Private Declare Function ECF_FechaPortaSerial Lib "CONVECF.DLL" Alias "ECF_FechaPortaSerial" () As Integer
        Private Declare Function ECF_VerificaImpressoraLigada Lib "CONVECF.DLL" Alias "ECF_VerificaImpressoraLigada" () As Integer
        ''' <summary>
        ''' Text parameters declared ByRef String can be written back by the DLL, which is why
        ''' callers that read a result through one (ECF_Registry_Path, ECF_GrandeTotal,
        ''' ECF_VersaoDll, the counters) first fill the variable with Space(n) to give it room.
        ''' </summary>
        Private Declare Function ECF_AbreCupomMFD Lib "CONVECF.DLL" Alias "ECF_AbreCupomMFD" (ByRef cCPF As String, ByRef cNome As String, ByRef cEnd As String) As Integer
        Private Declare Function ECF_EstornoNaoFiscalVinculadoMFD Lib "CONVECF.DLL" Alias "ECF_EstornoNaoFiscalVinculadoMFD" (ByRef CGC As String, ByRef Nome As String, ByRef Endereco As String) As Integer
        Private Declare Function ECF_CancelaCupom Lib "CONVECF.DLL" Alias "ECF_CancelaCupom" () As Integer
        Private Declare Function ECF_RetornoImpressora Lib "CONVECF.DLL" Alias "ECF_RetornoImpressora" (ByRef Ack As Integer, ByRef St1 As Integer, ByRef St2 As Integer) As Integer
        Private Declare Function ECF_CancelaRecebimentoNaoFiscalMFD Lib "CONVECF.DLL" Alias "ECF_CancelaRecebimentoNaoFiscalMFD" (ByRef cCPF As String, ByRef cNome As String, ByRef cEnd As String) As Integer
        Private Declare Function ECF_CancelaItemGenerico Lib "CONVECF.DLL" Alias "ECF_CancelaItemGenerico" (ByRef NumItem As String) As Integer
        Private Declare Function ECF_CancelaItemAnterior Lib "CONVECF.DLL" Alias "ECF_CancelaItemAnterior" () As Integer
        Private Declare Function ECF_LeituraMemoriaFiscalData Lib "CONVECF.DLL" Alias "ECF_LeituraMemoriaFiscalData" (ByRef DataInic As String, ByRef DataFim As String, ByRef Simples As String) As Integer
        Private Declare Function ECF_LeituraMemoriaFiscalSerialData Lib "CONVECF.DLL" Alias "ECF_LeituraMemoriaFiscalSerialData" (ByRef DataInic As String, ByRef DataFim As String, ByRef Simples As String) As Integer
        Private Declare Function ECF_LeituraMemoriaFiscalReducao Lib "CONVECF.DLL" Alias "ECF_LeituraMemoriaFiscalReducao" (ByRef CRZInicial As String, ByRef CRZFinal As String, ByRef Simples As String) As Integer
        Private Declare Function ECF_LeituraMemoriaFiscalSerialReducao Lib "CONVECF.DLL" Alias "ECF_LeituraMemoriaFiscalSerialReducao" (ByRef CRZInicial As String, ByRef CRZFinal As String, ByRef Simples As String) As Integer
        Private Declare Function ECF_LeituraX Lib "CONVECF.DLL" Alias "ECF_LeituraX" () As Integer
        Private Declare Function ECF_ReducaoZ Lib "CONVECF.DLL" Alias "ECF_ReducaoZ" (ByRef data As String, ByRef Hora As String) As Integer
        Private Declare Function ECF_RelatorioGerencial Lib "CONVECF.DLL" Alias "ECF_RelatorioGerencial" (ByRef data As String) As Integer
        Private Declare Function ECF_FechaRelatorioGerencial Lib "CONVECF.DLL" Alias "ECF_FechaRelatorioGerencial" () As Integer
        Private Declare Function ECF_RelatorioSintegraMFD Lib "CONVECF.DLL" Alias "ECF_RelatorioSintegraMFD" (ByVal TipoRel As Integer, ByRef Arquivo As String, ByRef MesInic As String, ByRef AnoInic As String, ByRef Razao As String, ByRef Ender As String, ByRef Numero As String, ByRef Compl As String, ByRef Bairro As String, ByRef Cidade As String, ByRef CEP As String, ByRef Telefone As String, ByRef Fax As String, ByRef Contato As String) As Integer
        Private Declare Function ECF_VerificaEstadoImpressora Lib "CONVECF.DLL" Alias "ECF_VerificaEstadoImpressora" (ByRef Ack As Integer, ByRef St1 As Integer, ByRef St2 As Integer) As Integer
        ''' <summary>
        ''' StringBuilder parameters are output buffers filled in place by the DLL; the capacity
        ''' each caller gives the StringBuilder bounds how much text can come back.
        ''' </summary>
        Private Declare Function ECF_DataHoraImpressora Lib "CONVECF.DLL" Alias "ECF_DataHoraImpressora" (ByVal Data As StringBuilder, ByVal Hora As StringBuilder) As Integer
        Private Declare Function ECF_DataHoraReducao Lib "CONVECF.DLL" Alias "ECF_DataHoraReducao" (ByVal Data As StringBuilder, ByVal Hora As StringBuilder) As Integer
        Private Declare Function ECF_DataMovimentoUltimaReducaoMFD Lib "CONVECF.DLL" Alias "ECF_DataMovimentoUltimaReducaoMFD" (ByVal Data As StringBuilder) As Integer
        Private Declare Function ECF_InicioFimCOOsMFD Lib "CONVECF.DLL" Alias "ECF_InicioFimCOOsMFD" (ByVal CooInicial As StringBuilder, ByVal CooFinal As StringBuilder) As Integer
        Private Declare Function ECF_DadosUltimaReducaoMFD Lib "CONVECF.DLL" Alias "ECF_DadosUltimaReducaoMFD" (ByVal Dados As StringBuilder) As Integer
        Private Declare Function ECF_FlagsFiscais Lib "CONVECF.DLL" Alias "ECF_FlagsFiscais" (ByRef FlagFiscal As Integer) As Integer
        Private Declare Function ECF_NumeroCupom Lib "CONVECF.DLL" Alias "ECF_NumeroCupom" (ByVal NumCupom As StringBuilder) As Integer
        Private Declare Function ECF_NumeroCaixa Lib "CONVECF.DLL" Alias "ECF_NumeroCaixa" (ByVal Caixa As StringBuilder) As Integer
        Private Declare Function ECF_NumeroSerieMFD Lib "CONVECF.DLL" Alias "ECF_NumeroSerieMFD" (ByVal NumSerie As StringBuilder) As Integer
        Private Declare Function ECF_VerificaZPendente Lib "CONVECF.DLL" Alias "ECF_VerificaZPendente" (ByVal ZPendente As StringBuilder) As Integer
        ''' <summary>
        ''' ECF_NumeroIntervencoes is declared twice, here with a StringBuilder and again further
        ''' down with a String; overload resolution picks by argument type, so Fendatra_Reinicio
        ''' uses this form and Fendatra_ObterContador the String form.
        ''' </summary>
        Private Declare Function ECF_NumeroIntervencoes Lib "CONVECF.DLL" Alias "ECF_NumeroIntervencoes" (ByVal Intervencoes As StringBuilder) As Integer
        Private Declare Function ECF_SubTotal Lib "CONVECF.DLL" Alias "ECF_SubTotal" (ByVal SubTotal As StringBuilder) As Integer
        Private Declare Function ECF_Sangria Lib "CONVECF.DLL" Alias "ECF_Sangria" (ByRef Valor As String) As Integer
        Private Declare Function ECF_Suprimento Lib "CONVECF.DLL" Alias "ECF_Suprimento" (ByRef Valor As String, ByRef FormaPag As String) As Integer
        Private Declare Function ECF_AcionaGaveta Lib "CONVECF.DLL" Alias "ECF_AcionaGaveta" () As Integer
        Private Declare Function ECF_Autenticacao Lib "CONVECF.DLL" Alias "ECF_Autenticacao" () As Integer
        Private Declare Function ECF_ProgramaFormasPagamento Lib "CONVECF.DLL" Alias "ECF_ProgramaFormasPagamento" (ByRef FormaPagamento As String) As Integer
        Private Declare Function ECF_VendeItem Lib "CONVECF.DLL" Alias "ECF_VendeItem" (ByRef CodProd As String, ByRef Descr As String, ByRef Aliq As String, ByRef TipQtde As String, ByRef Qtde As String, ByVal CasasDec As Integer, ByRef Preço As String, ByRef TipoDesc As String, ByRef Desc As String) As Integer
        Private Declare Function ECF_AumentaDescricaoItem Lib "CONVECF.DLL" Alias "ECF_AumentaDescricaoItem" (ByRef Descricao As String) As Integer
        Private Declare Function ECF_AbreComprovanteNaoFiscalVinculado Lib "CONVECF.DLL" Alias "ECF_AbreComprovanteNaoFiscalVinculado" (ByRef FormaPag As String, ByRef Valor As String, ByRef NumeroCupom As String) As Integer
        Private Declare Function ECF_AbreComprovanteNaoFiscalVinculadoMFD Lib "CONVECF.DLL" Alias "ECF_AbreComprovanteNaoFiscalVinculadoMFD" (ByRef FormaPag As String, ByRef Valor As String, ByRef NumeroCupom As String, ByRef CNPJ As String, ByRef Nome As String, ByRef Endereco As String) As Integer
        Private Declare Function ECF_UsaComprovanteNaoFiscalVinculado Lib "CONVECF.DLL" Alias "ECF_UsaComprovanteNaoFiscalVinculado" (ByRef Texto As String) As Integer
        Private Declare Function ECF_FechaComprovanteNaoFiscalVinculado Lib "CONVECF.DLL" Alias "ECF_FechaComprovanteNaoFiscalVinculado" () As Integer
        Private Declare Function ECF_AbreRecebimentoNaoFiscalMFD Lib "CONVECF.DLL" Alias "ECF_AbreRecebimentoNaoFiscalMFD" (ByRef Documento As String, ByRef Nome As String, ByRef Endereco As String) As Integer
        Private Declare Function ECF_EfetuaRecebimentoNaoFiscalMFD Lib "CONVECF.DLL" Alias "ECF_EfetuaRecebimentoNaoFiscalMFD" (ByRef Totalizador As String, ByRef Valor As String) As Integer
        Private Declare Function ECF_IniciaFechamentoRecebimentoNaoFiscalMFD Lib "CONVECF.DLL" Alias "ECF_IniciaFechamentoRecebimentoNaoFiscalMFD" (ByRef AcrescimoDesconto As String, ByRef TipoAcrescimoDesconto As String, ByRef ValorAcrescimo As String, ByRef ValorDesconto As String) As Integer
        Private Declare Function ECF_EfetuaFormaPagamentoMFD Lib "CONVECF.DLL" Alias "ECF_EfetuaFormaPagamentoMFD" (ByRef FormaPgto As String, ByRef ValorPgto As String, ByRef Parcelas As String, ByRef NomeFormaPgto As String) As Integer
        Private Declare Function ECF_FechaRecebimentoNaoFiscalMFD Lib "CONVECF.DLL" Alias "ECF_FechaRecebimentoNaoFiscalMFD" (ByRef Mensagem As String) As Integer
        Private Declare Function ECF_IniciaFechamentoCupom Lib "CONVECF.DLL" Alias "ECF_IniciaFechamentoCupom" (ByRef AcrescimoDesconto As String, ByRef TipoAcrescimoDesconto As String, ByRef ValorAcrescimoDesconto As String) As Integer
        Private Declare Function ECF_EfetuaFormaPagamento Lib "CONVECF.DLL" Alias "ECF_EfetuaFormaPagamento" (ByRef FormaPgto As String, ByRef ValorFormaPgto As String) As Integer
        Private Declare Function ECF_TerminaFechamentoCupom Lib "CONVECF.DLL" Alias "ECF_TerminaFechamentoCupom" (ByRef Mensagem As String) As Integer
        Private Declare Function ECF_UsaUnidadeMedida Lib "CONVECF.DLL" Alias "ECF_UsaUnidadeMedida" (ByRef Unidade As String) As Integer
        Private Declare Function ECF_GrandeTotal Lib "CONVECF.DLL" Alias "ECF_GrandeTotal" (ByRef GT As String) As Integer
        Private Declare Function ECF_RetornaCOO Lib "CONVECF.DLL" Alias "ECF_RetornaCOO" (ByRef Contador As String) As Integer
        Private Declare Function ECF_NumeroReducoes Lib "CONVECF.DLL" Alias "ECF_NumeroReducoes" (ByRef Contador As String) As Integer
        ''' <summary>
        ''' String overload of ECF_NumeroIntervencoes, chosen when the argument is a preallocated
        ''' String as in the "CRO" case of Fendatra_ObterContador.
        ''' </summary>
        Private Declare Function ECF_NumeroIntervencoes Lib "CONVECF.DLL" Alias "ECF_NumeroIntervencoes" (ByRef Contador As String) As Integer
        Private Declare Function ECF_NumeroOperacoesNaoFiscais Lib "CONVECF.DLL" Alias "ECF_NumeroOperacoesNaoFiscais" (ByRef Contador As String) As Integer
        Private Declare Function ECF_ContadorComprovantesCreditoMFD Lib "CONVECF.DLL" Alias "ECF_ContadorComprovantesCreditoMFD" (ByRef Contador As String) As Integer
        Private Declare Function ECF_ContadorOperacoesNaoFiscaisCanceladasMFD Lib "CONVECF.DLL" Alias "ECF_ContadorOperacoesNaoFiscaisCanceladasMFD" (ByRef Contador As String) As Integer
        Private Declare Function ECF_ContadorRelatoriosGerenciaisMFD Lib "CONVECF.DLL" Alias "ECF_ContadorRelatoriosGerenciaisMFD" (ByRef Contador As String) As Integer
        Private Declare Function ECF_ContadorCupomFiscalMFD Lib "CONVECF.DLL" Alias "ECF_ContadorCupomFiscalMFD" (ByRef Contador As String) As Integer
        Private Declare Function ECF_VendaBruta Lib "CONVECF.DLL" Alias "ECF_VendaBruta" (ByRef Valor As String) As Integer
        Private Declare Function ECF_Registry_Path Lib "CONVECF.DLL" Alias "ECF_Registry_Path" (ByRef Caminho As String) As Integer
        Private Declare Function ECF_LeituraMemoriaFiscalDataMFD Lib "CONVECF.DLL" Alias "ECF_LeituraMemoriaFiscalDataMFD" (ByRef Inicial As String, ByRef Final As String, ByRef Tipo As String) As Integer
        Private Declare Function ECF_LeituraMemoriaFiscalReducaoMFD Lib "CONVECF.DLL" Alias "ECF_LeituraMemoriaFiscalReducaoMFD" (ByRef Inicial As String, ByRef Final As String, ByRef Tipo As String) As Integer
        Private Declare Function ECF_LeituraMemoriaFiscalSerialDataMFD Lib "CONVECF.DLL" Alias "ECF_LeituraMemoriaFiscalSerialDataMFD" (ByRef Inicial As String, ByRef Final As String, ByRef Tipo As String) As Integer
        Private Declare Function ECF_LeituraMemoriaFiscalSerialReducaoMFD Lib "CONVECF.DLL" Alias "ECF_LeituraMemoriaFiscalSerialReducaoMFD" (ByRef Inicial As String, ByRef Final As String, ByRef Tipo As String) As Integer
        Private Declare Function ECF_DownloadMFD Lib "CONVECF.DLL" Alias "ECF_DownloadMFD" (ByRef Arquivo As String, ByRef Tipo As String, ByRef Inicial As String, ByRef Final As String, ByRef Usuario As String) As Integer
        Private Declare Function ECF_VerificaIndiceAliquotasIss Lib "CONVECF.DLL" Alias "ECF_VerificaIndiceAliquotasIss" (ByVal Indices As StringBuilder) As Integer
        Private Declare Function ECF_VerificaTruncamento Lib "CONVECF.DLL" Alias "ECF_VerificaTruncamento" (ByVal Flag As StringBuilder) As Integer
        Private Declare Function ECF_ProgramaTruncamento Lib "CONVECF.DLL" Alias "ECF_ProgramaTruncamento" () As Integer
        Private Declare Function ECF_ProgramaArredondamento Lib "CONVECF.DLL" Alias "ECF_ProgramaArredondamento" () As Integer
        Private Declare Function ECF_NomeiaRelatorioGerencialMFD Lib "CONVECF.DLL" Alias "ECF_NomeiaRelatorioGerencialMFD" (ByRef Indice As String, ByRef Nome As String) As Integer
        Private Declare Function ECF_VerificaRelatorioGerencialProgMFD Lib "CONVECF.DLL" Alias "ECF_VerificaRelatorioGerencialProgMFD" (ByVal Relatorios As StringBuilder) As Integer
        Private Declare Function ECF_AbreRelatorioGerencialMFD Lib "CONVECF.DLL" Alias "ECF_AbreRelatorioGerencialMFD" (ByRef Indice As String) As Integer
        Private Declare Function ECF_ReproduzirMemoriaFiscalMFD Lib "CONVECF.DLL" Alias "ECF_ReproduzirMemoriaFiscalMFD" (ByRef Tipo As String, ByRef InicioPeriodo As String, ByRef FimPeriodo As String, ByRef ArquivoGerado As String, ByRef ArquivoBinarioMFD As String) As Integer
        Private Declare Function ECF_GeraRegistrosCAT52MFD Lib "CONVECF.DLL" Alias "ECF_GeraRegistrosCAT52MFD" (ByRef Caminho As String, ByRef Data As String) As Integer
        Private Declare Function ECF_VerificaModeloEcf Lib "CONVECF.DLL" Alias "ECF_VerificaModeloEcf" () As Integer
        Private Declare Function ECF_DownloadMF Lib "CONVECF.DLL" Alias "ECF_DownloadMF" (ByRef Arquivo As String) As Integer
        ''' <summary>
        ''' Extended status read that also returns ST3, a single error number rather than a bit
        ''' field; VerificaRetornoImpressora, GetMensagensImpressora and the failure path of
        ''' CadastraRelatoriosGerenciaisPaf all use it.
        ''' </summary>
        Private Declare Function ECF_RetornoImpressoraMFD Lib "CONVECF.DLL" Alias "ECF_RetornoImpressoraMFD" (ByRef ACK As Integer, ByRef ST1 As Integer, ByRef ST2 As Integer, ByRef ST3 As Integer) As Integer
        Private Declare Function ECF_StatusCupomFiscal Lib "CONVECF.DLL" Alias "ECF_StatusCupomFiscal" (ByVal cupomAberto As StringBuilder) As Integer
        Private Declare Function ECF_RetornoAliquotas Lib "CONVECF.DLL" Alias "ECF_RetornoAliquotas" (ByVal aliquotas As StringBuilder) As Integer
        Private Declare Function ECF_UltimoItemVendido Lib "CONVECF.DLL" Alias "ECF_UltimoItemVendido" (ByVal cupomAberto As StringBuilder) As Integer
        Private Declare Function ECF_AcrescimoDescontoItemMFD Lib "CONVECF.DLL" Alias "ECF_AcrescimoDescontoItemMFD" (ByRef item As String, ByRef acrescDesc As String, ByRef tipoAcrescDesc As String, ByRef valAcrescDesc As String) As Integer
        Private Declare Function ECF_CfgHorarioVerao Lib "CONVECF.DLL" Alias "ECF_CfgHorarioVerao" (ByRef ativar As String) As Integer
        Private Declare Function ECF_VerificaHorarioVerao Lib "CONVECF.DLL" Alias "ECF_VerificaHorarioVerao" (ByVal verao As StringBuilder) As Integer
        Private Declare Function ECF_PercentualLivreMFD Lib "CONVECF.DLL" Alias "ECF_PercentualLivreMFD" (ByRef memoriaLivre As String) As Integer
        Private Declare Function ECF_VersaoDll Lib "CONVECF.DLL" Alias "ECF_VersaoDll" (ByRef Versao As String) As Integer
        Private Declare Function ECF_LerAliquotasComIndice Lib "CONVECF.DLL" Alias "ECF_LerAliquotasComIndice" (ByVal taxas As StringBuilder) As Integer
        Private Declare Function ECF_CodigoBarrasCODE39MFD Lib "CONVECF.DLL" Alias "ECF_CodigoBarrasCODE39MFD" (ByRef codigo As String) As Integer
        ''' <summary>
        ''' Takes five integer settings for the bar code; ImprimirCodigoBarras is the only caller
        ''' and passes them as literals.
        ''' </summary>
        Private Declare Function ECF_ConfiguraCodigoBarrasMFD Lib "CONVECF.DLL" Alias "ECF_ConfiguraCodigoBarrasMFD" (ByVal Altura As Integer, ByVal Largura As Integer, _
                                                                                   ByVal PosicaoCaracteres As Integer, ByVal Fonte As Integer, _
                                                                                   ByVal Margem As Integer) As Integer

#End Region

#Region " Implementação "

        ''' <summary>
        ''' Keys 0 to 15 are character positions in the 16-character string from
        ''' VerificaRetornoImpressora, position 0 being the most significant bit of ST1 and position
        ''' 8 the most significant bit of ST2; for example, key 0 is the position
        ''' Fendatra_FimDePapel tests and key 1 the one Fendatra_PoucoPapel tests.
        ''' </summary>
        Private ReadOnly Property DescricaoSt1St2() As Dictionary(Of Integer, String)
            Get
                ' Built on first access and then reused for the life of the object, so the sixteen
                ' entries are added only once.
                If IsNothing(_descricaoSt1St2) Then
                    _descricaoSt1St2 = New Dictionary(Of Integer, String)

                    _descricaoSt1St2.Add(0, "Fim de Papel")
                    _descricaoSt1St2.Add(1, "Pouco Papel")
                    _descricaoSt1St2.Add(2, "Erro no Relógio")
                    _descricaoSt1St2.Add(3, "Impressora em Erro")
                    _descricaoSt1St2.Add(4, "Comando não iniciado com ESC")
                    _descricaoSt1St2.Add(5, "Comando Inexistente")
                    _descricaoSt1St2.Add(6, "Cupom Aberto")
                    _descricaoSt1St2.Add(7, "Número de Parâmetro(s) Inválido(s)")
                    _descricaoSt1St2.Add(8, "Tipo de Parâmetro de Comando Inválido")
                    _descricaoSt1St2.Add(9, "Memória Fiscal Lotada")
                    _descricaoSt1St2.Add(10, "Erro na Memória RAM")
                    _descricaoSt1St2.Add(11, "Alíquota Não Programada")
                    _descricaoSt1St2.Add(12, "Capacidade de Alíquotas Lotada")
                    _descricaoSt1St2.Add(13, "Cancelamento Não Permitido")
                    _descricaoSt1St2.Add(14, "CNPJ/IE do Proprietário Não Programado")
                    _descricaoSt1St2.Add(15, "Comando Não Executado")
                End If

                Return _descricaoSt1St2
            End Get
        End Property

        ''' <summary>
        ''' Unlike the bit table above, this one is keyed by the whole ST3 value; entries run from 0
        ''' to 208, and GetMensagensImpressora skips 0 before looking anything up.
        ''' </summary>
        Private ReadOnly Property DescricaoSt3() As Dictionary(Of Integer, String)
            Get
                ' Built on first access and reused afterwards, like DescricaoSt1St2.
                If IsNothing(_descricaoSt3) Then
                    _descricaoSt3 = New Dictionary(Of Integer, String)

                    _descricaoSt3.Add(0, "Comando ok")
                    _descricaoSt3.Add(1, "Comando inválido")
                    _descricaoSt3.Add(2, "Erro desconhecido")
                    _descricaoSt3.Add(3, "Número de parâmetro inválido")
                    _descricaoSt3.Add(4, "Tipo de parâmetro inválido")
                    _descricaoSt3.Add(5, "Todas alíquotas já programadas")
                    _descricaoSt3.Add(6, "Totalizador não fiscal já programado")
                    _descricaoSt3.Add(7, "Cupom fiscal aberto")
                    _descricaoSt3.Add(8, "Cupom fiscal fechado")
                    _descricaoSt3.Add(9, "Ecf ocupado")
                    _descricaoSt3.Add(10, "Impressora em erro")
                    _descricaoSt3.Add(11, "Impressora sem papel")
                    _descricaoSt3.Add(12, "Impressora com cabeça levantada")
                    _descricaoSt3.Add(13, "Impressora off line")
                    _descricaoSt3.Add(14, "Alíquota não programada")
                    _descricaoSt3.Add(15, "Terminador de string faltando")
                    _descricaoSt3.Add(16, "Acréscimo ou desconto maior que o total do cupom fiscal")
                    _descricaoSt3.Add(17, "Cupom fiscal sem item vendido")
                    _descricaoSt3.Add(18, "Comando não efetivado")
                    _descricaoSt3.Add(19, "Sem espaço para novas formas de pagamento")
                    _descricaoSt3.Add(20, "Forma de pagamento não programada")
                    _descricaoSt3.Add(21, "Índice maior que número de forma de pagamento")
                    _descricaoSt3.Add(22, "Formas de pagamento encerradas")
                    _descricaoSt3.Add(23, "Cupom não totalizado")
                    _descricaoSt3.Add(24, "Comando maior que 7fh (127d)")
                    _descricaoSt3.Add(25, "Cupom fiscal aberto e sem ítem")
                    _descricaoSt3.Add(26, "Cancelamento não imediatamente após")
                    _descricaoSt3.Add(27, "Cancelamento já efetuado")
                    _descricaoSt3.Add(28, "Comprovante de crédito ou débito não permitido ou já emitido")
                    _descricaoSt3.Add(29, "Meio de pagamento não permite tef")
                    _descricaoSt3.Add(30, "Sem comprovante não fiscal aberto")
                    _descricaoSt3.Add(31, "Comprovante de crédito ou débito já aberto")
                    _descricaoSt3.Add(32, "Reimpressão não permitida")
                    _descricaoSt3.Add(33, "Comprovante não fiscal já aberto")
                    _descricaoSt3.Add(34, "Totalizador não fiscal não programado")
                    _descricaoSt3.Add(35, "Cupom não fiscal sem ítem vendido")
                    _descricaoSt3.Add(36, "Acréscimo e desconto maior que total cnf")
                    _descricaoSt3.Add(37, "Meio de pagamento não indicado")
                    _descricaoSt3.Add(38, "Meio de pagamento diferente do total do recebimento")
                    _descricaoSt3.Add(39, "Não permitido mais de uma sangria ou suprimento")
                    _descricaoSt3.Add(40, "Relatório gerencial já programado")
                    _descricaoSt3.Add(41, "Relatório gerencial não programado")
                    _descricaoSt3.Add(42, "Relatório gerencial não permitido")
                    _descricaoSt3.Add(43, "Mfd não inicializada")
                    _descricaoSt3.Add(44, "Mfd ausente")
                    _descricaoSt3.Add(45, "Mfd sem número de série")
                    _descricaoSt3.Add(46, "Mfd já inicializada")
                    _descricaoSt3.Add(47, "Mfd lotada")
                    _descricaoSt3.Add(48, "Cupom não fiscal aberto")
                    _descricaoSt3.Add(49, "Memória fiscal desconectada")
                    _descricaoSt3.Add(50, "Memória fiscal sem número de série da mfd")
                    _descricaoSt3.Add(51, "Memória fiscal lotada")
                    _descricaoSt3.Add(52, "Data inicial inválida")
                    _descricaoSt3.Add(53, "Data final inválida")
                    _descricaoSt3.Add(54, "Contador de redução z inicial inválido")
                    _descricaoSt3.Add(55, "Contador de redução z final inválido")
                    _descricaoSt3.Add(56, "Erro de alocação")
                    _descricaoSt3.Add(57, "Dados do rtc incorretos")
                    _descricaoSt3.Add(58, "Data anterior ao último documento emitido")
                    _descricaoSt3.Add(59, "Fora de intervenção técnica")
                    _descricaoSt3.Add(60, "Em intervenção técnica")
                    _descricaoSt3.Add(61, "Erro na memória de trabalho")
                    _descricaoSt3.Add(62, "Já houve movimento no dia")
                    _descricaoSt3.Add(63, "Bloqueio por rz")
                    _descricaoSt3.Add(64, "Forma de pagamento aberta")
                    _descricaoSt3.Add(65, "Aguardando primeiro proprietário")
                    _descricaoSt3.Add(66, "Aguardando rz")
                    _descricaoSt3.Add(67, "Ecf ou loja igual a zero")
                    _descricaoSt3.Add(68, "Cupom adicional não permitido")
                    _descricaoSt3.Add(69, "Desconto maior que total vendido em icms")
                    _descricaoSt3.Add(70, "Recebimento não fiscal nulo não permitido")
                    _descricaoSt3.Add(71, "Acréscimo ou desconto maior que total não fiscal")
                    _descricaoSt3.Add(72, "Memória fiscal lotada para novo cartucho")
                    _descricaoSt3.Add(73, "Erro de gravação na mf")
                    _descricaoSt3.Add(74, "Erro de gravação na mfd")
                    _descricaoSt3.Add(75, "Dados do rtc anteriores ao último doc armazenado")
                    _descricaoSt3.Add(76, "Memória fiscal sem espaço para gravar leituras da mfd")
                    _descricaoSt3.Add(77, "Memória fiscal sem espaço para gravar versao do sb")
                    _descricaoSt3.Add(78, "Descrição igual a default não permitido")
                    _descricaoSt3.Add(79, "Extrapolado número de repetições permitidas")
                    _descricaoSt3.Add(80, "Segunda via do comprovante de crédito ou débito não permitido")
                    _descricaoSt3.Add(81, "Parcelamento fora da sequência")
                    _descricaoSt3.Add(82, "Comprovante de crédito ou débito aberto")
                    _descricaoSt3.Add(83, "Texto com sequência de esc inválida")
                    _descricaoSt3.Add(84, "Texto com sequência de esc incompleta")
                    _descricaoSt3.Add(85, "Venda com valor nulo")
                    _descricaoSt3.Add(86, "Estorno de valor nulo")
                    _descricaoSt3.Add(87, "Forma de pagamento diferente do total da sangria")
                    _descricaoSt3.Add(88, "Redução não permitida em intervenção técnica")
                    _descricaoSt3.Add(89, "Aguardando rz para entrada em intervenção técnica")
                    _descricaoSt3.Add(90, "Forma de pagamento com valor nulo não permitido")
                    _descricaoSt3.Add(91, "Acréscimo e desconto maior que valor do ítem")
                    _descricaoSt3.Add(92, "Autenticação não permitida")
                    _descricaoSt3.Add(93, "Timeout na validação")
                    _descricaoSt3.Add(94, "Comando não executado em impressora bilhete de passagem")
                    _descricaoSt3.Add(95, "Comando não executado em impressora de cupom fiscal")
                    _descricaoSt3.Add(96, "Cupom não fiscal fechado")
                    _descricaoSt3.Add(97, "Parâmetro não ascii em campo ascii")
                    _descricaoSt3.Add(98, "Parâmetro não ascii numérico em campo ascii numérico")
                    _descricaoSt3.Add(99, "Tipo de transporte inválido")
                    _descricaoSt3.Add(100, "Data e hora inválida")
                    _descricaoSt3.Add(101, "Sem relatório gerencial ou comprovante de crédito ou débito aberto")
                    _descricaoSt3.Add(102, "Número do totalizador não fiscal inválido")
                    _descricaoSt3.Add(103, "Parâmetro de acréscimo ou desconto inválido")
                    _descricaoSt3.Add(104, "Acréscimo ou desconto em sangria ou suprimento não permitido")
                    _descricaoSt3.Add(105, "Número do relatório gerencial inválido")
                    _descricaoSt3.Add(106, "Forma de pagamento origem não programada")
                    _descricaoSt3.Add(107, "Forma de pagamento destino não programada")
                    _descricaoSt3.Add(108, "Estorno maior que forma pagamento")
                    _descricaoSt3.Add(109, "Caracter numérico na codificação gt não permitido")
                    _descricaoSt3.Add(110, "Erro na inicialização da mf")
                    _descricaoSt3.Add(111, "Nome do totalizador em branco não permitido")
                    _descricaoSt3.Add(112, "Data e hora anteriores ao último doc armazenado")
                    _descricaoSt3.Add(113, "Parâmetro de acréscimo ou desconto inválido")
                    _descricaoSt3.Add(114, "Ítem anterior aos trezentos últimos")
                    _descricaoSt3.Add(115, "Ítem não existe ou já cancelado")
                    _descricaoSt3.Add(116, "Código com espaços não permitido")
                    _descricaoSt3.Add(117, "Descricao sem caracter alfabético não permitido")
                    _descricaoSt3.Add(118, "Acréscimo maior que valor do ítem")
                    _descricaoSt3.Add(119, "Desconto maior que valor do ítem")
                    _descricaoSt3.Add(120, "Desconto em iss não permitido")
                    _descricaoSt3.Add(121, "Acréscimo em ítem já efetuado")
                    _descricaoSt3.Add(122, "Desconto em ítem já efetuado")
                    _descricaoSt3.Add(123, "Erro na memória fiscal chamar credenciado")
                    _descricaoSt3.Add(124, "Aguardando gravação na memória fiscal")
                    _descricaoSt3.Add(125, "Caracter repetido na codificação do gt")
                    _descricaoSt3.Add(126, "Versão já gravada na memória fiscal")
                    _descricaoSt3.Add(127, "Estouro de capacidade no cheque")
                    _descricaoSt3.Add(128, "Timeout na leitura do cheque")
                    _descricaoSt3.Add(129, "Mês inválido")
                    _descricaoSt3.Add(130, "Coordenada inválida")
                    _descricaoSt3.Add(131, "Sobreposição de texto")
                    _descricaoSt3.Add(132, "Sobreposição de texto no valor")
                    _descricaoSt3.Add(133, "Sobreposição de texto no extenso")
                    _descricaoSt3.Add(134, "Sobreposição de texto no favorecido")
                    _descricaoSt3.Add(135, "Sobreposição de texto na localidade")
                    _descricaoSt3.Add(136, "Sobreposição de texto no opcional")
                    _descricaoSt3.Add(137, "Sobreposição de texto no dia")
                    _descricaoSt3.Add(138, "Sobreposição de texto no mês")
                    _descricaoSt3.Add(139, "Sobreposição de texto no ano")
                    _descricaoSt3.Add(140, "Usando mfd de outro ecf")
                    _descricaoSt3.Add(141, "Primeiro dado diferente de esc ou 1c")
                    _descricaoSt3.Add(142, "Não permitido alterar sem intervenção técnica")
                    _descricaoSt3.Add(143, "Dados da última rz corrompidos")
                    _descricaoSt3.Add(144, "Comando não permitido no modo inicialização")
                    _descricaoSt3.Add(145, "Aguardando acerto de relógio")
                    _descricaoSt3.Add(146, "Mfd já inicializada para outra mf")
                    _descricaoSt3.Add(147, "Aguardando acerto do relógio ou desbloqueio pelo teclado")
                    _descricaoSt3.Add(148, "Valor forma de pagamento maior que máximo permitido")
                    _descricaoSt3.Add(149, "Razão social em branco")
                    _descricaoSt3.Add(150, "Nome de fantasia em branco")
                    _descricaoSt3.Add(151, "Endereço em branco")
                    _descricaoSt3.Add(152, "Estorno de cdc não permitido")
                    _descricaoSt3.Add(153, "Dados do proprietário iguais ao atual")
                    _descricaoSt3.Add(154, "Estorno de forma de pagamento não permitido")
                    _descricaoSt3.Add(155, "Descrição forma de pagamento igual já programada")
                    _descricaoSt3.Add(156, "Acerto de horário de verão só imediatamente após rz")
                    _descricaoSt3.Add(157, "It não permitida mf reservada para rz")
                    _descricaoSt3.Add(158, "Senha cnpj inválida")
                    _descricaoSt3.Add(159, "Timeout na inicialização da nova mf")
                    _descricaoSt3.Add(160, "Não encontrado dados na mfd")
                    _descricaoSt3.Add(161, "Sangria ou suprimento devem ser únicos no cnf")
                    _descricaoSt3.Add(162, "Índice da forma de pagamento nulo não permitido")
                    _descricaoSt3.Add(163, "Uf destino inválida")
                    _descricaoSt3.Add(164, "Tipo de transporte incompatível com uf destino")
                    _descricaoSt3.Add(165, "Descrição do primeiro ítem do bilhete de passagem diferente de ""tarifa""")
                    _descricaoSt3.Add(166, "Aguardando impressão de cheque ou autenticação")
                    _descricaoSt3.Add(167, "Não permitido programaçao cnpj ie com espaços em branco")
                    _descricaoSt3.Add(168, "Não permitido programação uf com espaços em branco")
                    _descricaoSt3.Add(169, "Número de impressões da fita detalhe nesta intervenção técnica esgotado")
                    _descricaoSt3.Add(170, "Cf já subtotalizado")
                    _descricaoSt3.Add(171, "Cupom não subtotalizado")
                    _descricaoSt3.Add(172, "Acréscimo em subtotal já efetuado")
                    _descricaoSt3.Add(173, "Desconto em subtotal já efetuado")
                    _descricaoSt3.Add(174, "Acréscimo nulo não permitido")
                    _descricaoSt3.Add(175, "Desconto nulo não permitido")
                    _descricaoSt3.Add(176, "Cancelamento de acréscimo ou desconto em subtotal não permitido")
                    _descricaoSt3.Add(177, "Data inválida")
                    _descricaoSt3.Add(178, "Valor do cheque nulo não permitido")
                    _descricaoSt3.Add(179, "Valor do cheque inválido")
                    _descricaoSt3.Add(180, "Cheque sem localidade não permitido")
                    _descricaoSt3.Add(181, "Cancelamento acréscimo em ítem não permitido")
                    _descricaoSt3.Add(182, "Cancelamento desconto em ítem não permitido")
                    _descricaoSt3.Add(183, "Número máximo de ítens atingido")
                    _descricaoSt3.Add(184, "Número de ítem nulo não permitido")
                    _descricaoSt3.Add(185, "Mais que duas alíquotas diferentes no bilhete de passagem não permitido")
                    _descricaoSt3.Add(186, "Acréscimo ou desconto em item não permitido")
                    _descricaoSt3.Add(187, "Cancelamento de acréscimo ou desconto em item não permitido")
                    _descricaoSt3.Add(188, "Cliche já impresso")
                    _descricaoSt3.Add(189, "Texto opcional do cheque excedeu o máximo permitido")
                    _descricaoSt3.Add(190, "Impressão automática no verso não permitido neste equipamento")
                    _descricaoSt3.Add(191, "Timeout na inserção do cheque")
                    _descricaoSt3.Add(192, "Overflow na capacidade de texto do comprovante de crédito ou débito")
                    _descricaoSt3.Add(193, "Programação de espaços entre cupons menor que o mínimo permitido")
                    _descricaoSt3.Add(194, "Equipamento não possui leitor de cheque")
                    _descricaoSt3.Add(195, "Programação de alíquota com valor nulo não permitido")
                    _descricaoSt3.Add(196, "Parâmetro baud rate inválido")
                    _descricaoSt3.Add(197, "Configuração permitida somente pela porta dos fisco")
                    _descricaoSt3.Add(198, "Valor total do item excede 11 dígitos")
                    _descricaoSt3.Add(199, "Programação da moeda com espaços em braco não permitido")
                    _descricaoSt3.Add(200, "Casas decimais devem ser programadas com 2 ou 3")
                    _descricaoSt3.Add(201, "Não permite cadastrar usuários diferentes na mesma mfd")
                    _descricaoSt3.Add(202, "Identificação do consumidor não permitida para sangria ou suprimento")
                    _descricaoSt3.Add(203, "Casas decimais em quantidade maior do que a permitida")
                    _descricaoSt3.Add(204, "Casas decimais do unitário maior do que o permitida")
                    _descricaoSt3.Add(205, "Posição reservada para icms")
                    _descricaoSt3.Add(206, "Posição reservada para iss")
                    _descricaoSt3.Add(207, "Todas as alíquotas com a mesma vinculação não permitido")
                    _descricaoSt3.Add(208, "Data de embarque anterior a data de emissão")
                End If

                Return _descricaoSt3
            End Get
        End Property

        ''' <summary>
        ''' Collects one message per set bit of ST1/ST2 and, when ST3 is non-zero, one more for ST3,
        ''' by querying the printer twice: once through VerificaRetornoImpressora and once directly.
        ''' For example, ST1 = 64 and ST3 = 7 yield "Pouco Papel" followed by "Cupom fiscal aberto".
        ''' The result is used only to build log text.
        ''' </summary>
        Private Function GetMensagensImpressora() As List(Of String)
            Dim retorno As New List(Of String)
            Dim s As String = Me.VerificaRetornoImpressora()

            ' A failed status read returns the DLL code as text (e.g. "0"), which would otherwise
            ' be scanned as if it were bits; clearing it makes the loop add nothing in that case.
            If s.Length <> 16 Then s = String.Empty
            For i As Integer = 0 To s.Length - 1
                ' Position i maps straight to the dictionary key i; since keys 0 to 15 cover every
                ' position of a 16-character string, the fallback text below is reached only if
                ' the table is changed.
                If s.Substring(i, 1) = "1" Then
                    If (Me.DescricaoSt1St2.ContainsKey(i)) Then
                        retorno.Add(Me.DescricaoSt1St2.Item(i))
                    Else
                        retorno.Add(String.Format("O código {0} não existe no dicionário de códigos ST1 e ST2.", i))
                    End If
                End If
            Next

            Dim ack, st1, st2, st3 As Integer
            ' Second status read, used only for ST3; its ST1/ST2 are ignored here because the bit
            ' messages already came from the first read.
            Dim r As Integer = ECF_RetornoImpressoraMFD(ack, st1, st2, st3)

            ' ST3 is only reported when this read succeeded; otherwise the list holds just the bit
            ' messages.
            If (r = 1) Then
                If st3 <> 0 Then
                    If (Me.DescricaoSt3.ContainsKey(st3)) Then
                        retorno.Add(Me.DescricaoSt3.Item(st3))
                    Else
                        retorno.Add(String.Format("O código {0} não existe no dicionário de códigos ST3.", st3))
                    End If
                End If
            End If

            Return retorno
        End Function

        ''' <summary>
        ''' Verifica o retorno da impressora para identificar qual erro acabou de
        ''' ocorrer com o último comando enviado.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>
        ''' A string retornada possui 16 dígitos que identificam o resultado
        ''' da tentativa do comando, no caso 0 indica não ocorrência do erro e
        ''' 1 indica a ocorrência do erro. Além desses dados é retornado também um código numérico que 
        ''' indica se o comando foi executado com sucesso (=1) ou não (diferente de 1),
        ''' em quer caso as informações devem ser consultadas contactando a Sweda.
        ''' </remarks>
        Private Function VerificaRetornoImpressora() As String
            ' Starts as sixteen '0' characters; on success every position is overwritten, first
            ' eight from ST1 and last eight from ST2.
            Dim s As New StringBuilder("0000000000000000", 16)
            Dim ST1Int, ST2Int, ACKint, ST3int As Integer
            Dim r As Integer = ECF_RetornoImpressoraMFD(ACKint, ST1Int, ST2Int, ST3int)
            gravaLog("ECF_VerificaEstadoImpressora", "[" & CStr(ACKint) & "], " & _
                     "[" & CStr(ST1Int) & "], " & _
                     "[" & CStr(ST2Int) & "], " & _
                     "[" & CStr(ST3int) & "]", _
                     r.ToString, _
                     "-", gravaLogI, LogType.Information)

            If r = 1 Then
                ' Walks from the last position to the first, taking the low bit each time and
                ' shifting right, so the most significant bit lands leftmost. Example: ST1 = 130
                ' gives "10000010" in positions 0 to 7, and ST2 = 1 gives "00000001" in positions
                ' 8 to 15.
                For i As Integer = 7 To 0 Step -1
                    ' Adding &H30 turns the bit 0 or 1 into the character '0' or '1'.
                    s(i) = Chr(ST1Int Mod 2 + &H30)
                    s(i + 8) = Chr(ST2Int Mod 2 + &H30)
                    ST1Int = ST1Int >> 1
                    ST2Int = ST2Int >> 1
                Next
                Return s.ToString
            Else
                ' On a failed status read, the DLL code is returned as text instead. Its length is
                ' never 16, which is how Fendatra_FimDePapel and Fendatra_PoucoPapel tell the two
                ' cases apart.
                Return r.ToString
            End If
        End Function

        ''' <summary>
        ''' Obtém as flags fiscais através de um comando na interface fiscal da impressora.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>
        ''' O retorno é composto por 8 dígitos identificando as flags existentes.
        ''' Caso haja algum erro de comunicação durante o comando é retornado um 
        ''' código numérico (diferente de 1) e que deve ter o seu significado 
        ''' contactado com a Sweda.
        ''' </remarks>
        Private Function VerificaFlagsFiscais() As String
            ' Same packing as VerificaRetornoImpressora for the single fiscal-flags byte: 8
            ' characters, most significant bit first. For example, a flag value of 8 gives
            ' "00001000", which is the fifth character read by Fendatra_ImpressoraBloqueada. A
            ' failed call returns the DLL code as text instead, which is not 8 characters long.
            Dim r As Integer
            Dim flagInt As Integer
            Dim s As New StringBuilder("00000000", 8)
            r = ECF_FlagsFiscais(flagInt)
            gravaLog("ECF_FlagsFiscais", "[" & CStr(flagInt) & "]", _
                      r.ToString, _
                      "-", gravaLogI, LogType.Information)

            ' Only a successful read is decoded; the loop below shifts out flagInt bit by bit
            ' exactly as VerificaRetornoImpressora does for ST1.
            If r = 1 Then
                For i As Integer = 7 To 0 Step -1
                    s(i) = Chr((flagInt Mod 2) + &H30)
                    flagInt = flagInt >> 1
                Next
                Return s.ToString
            Else
                Return r.ToString
            End If
        End Function

        ''' <summary>
        ''' Makes sure four managerial reports named IDENT PAF-ECF, PARAM CONFIG, IMPRESSAO DAV and
        ''' DOAÇÃO exist. Entries in the list are comma-separated and their 0-based position i
        ''' stands for report index i + 1; an entry whose first two characters are "00" is treated
        ''' as free and receives the next missing name in that fixed order. Example: if only the
        ''' last two names are missing and the 5th and 6th entries start with "00", index "05" gets
        ''' IMPRESSAO DAV and "06" gets DOAÇÃO.
        ''' </summary>
        Private Sub CadastraRelatoriosGerenciaisPaf()
            Dim r As Integer
            Dim buf As New StringBuilder(BUFFERMAX)

            ' Nothing is named if this read fails or returns an empty list.
            r = ECF_VerificaRelatorioGerencialProgMFD(buf)

            Dim relatorios As String = buf.ToString()

            If r = 1 AndAlso Not String.IsNullOrEmpty(relatorios) Then
                ' Each presence check is a case-sensitive substring search over the whole list, so
                ' a name found anywhere counts as already programmed.
                Dim strIdentPafEcf As Boolean = relatorios.IndexOf("IDENT PAF-ECF") >= 0
                Dim strParamConfig As Boolean = relatorios.IndexOf("PARAM CONFIG") >= 0
                Dim strImpressaoDav As Boolean = relatorios.IndexOf("IMPRESSAO DAV") >= 0
                Dim strDoacao As Boolean = relatorios.IndexOf("DOAÇÃO") >= 0

                ' Splitting on commas keeps the entry order, which is what ties an entry to its
                ' report index.
                Dim lines As String() = relatorios.Split(","c)
                Dim aux As String
                Dim ind As String
                Dim label As String

                For i As Integer = 0 To lines.Length - 1
                    ' Once all four names are present the loop stops early, so later free slots
                    ' stay untouched.
                    If (strIdentPafEcf AndAlso strParamConfig AndAlso strImpressaoDav AndAlso strDoacao) Then
                        Return 'Menos laços quando não precisar adicionar mais nada.
                    End If

                    ' Entries shorter than two characters cannot carry the "00" marker and are
                    ' skipped.
                    If (Not lines(i).Length < 2) Then
                        aux = lines(i).Substring(0, 2)
                    Else
                        aux = String.Empty
                    End If

                    If (aux = "00") Then
                        Dim retorno As Integer

                        ' Index is the 1-based position padded to two digits: the entry at i = 4
                        ' is named as report "05".
                        ind = (i + 1).ToString().PadLeft(2, "0"c)

                        ' The matching flag is set before the DLL is called, so even if naming
                        ' this slot fails the same name is not tried again on a later free slot in
                        ' this pass.
                        If (Not strIdentPafEcf) Then
                            label = "IDENT PAF-ECF"
                            strIdentPafEcf = True
                        ElseIf (Not strParamConfig) Then
                            label = "PARAM CONFIG"
                            strParamConfig = True
                        ElseIf (Not strImpressaoDav) Then
                            label = "IMPRESSAO DAV"
                            strImpressaoDav = True
                        ElseIf (Not strDoacao) Then
                            label = "DOAÇÃO"
                            strDoacao = True
                        Else
                            label = String.Empty
                        End If

                        If (Not String.IsNullOrEmpty(label)) Then
                            ' Naming returns the raw DLL code; only a code other than 1 triggers
                            ' the extra status read below.
                            retorno = ECF_NomeiaRelatorioGerencialMFD(ind, label)
                            If (retorno <> 1) Then
                                Dim ack, st1, st2, st3 As Integer
                                ' ack = status de transmissão
                                ' st1 = status da impressora
                                ' st2 = status do fiscal da impressora
                                ' st3 = Código do erro
                                ECF_RetornoImpressoraMFD(ack, st1, st2, st3)
                                gravaLog("CadastraRelatoriosGerenciaisPaf", "[" & ack & "], " & _
                                          "[" & st1 & "], " & _
                                          "[" & st2 & "],[" & st3 & "]", _
                                          retorno.ToString, _
                                          "-", gravaLogI, LogType.Information)
                            End If
                            ' The message list is built before gravaLog is called, so
                            ' GetMensagensImpressora queries the printer twice for every name
                            ' sent, whether or not logging is enabled.
                            gravaLog("ECF_NomeiaRelatorioGerencialMFD", "[" & ind & "], " & _
                                     "[" & label & "]", _
                                     retorno.ToString, _
                                     "[" & String.Join("; ", GetMensagensImpressora().ToArray()) & "]", _
                                     _gravaLog, LogType.Information)
                        End If
                    End If
                Next

            End If

        End Sub

#Region "Propriedades e métodos herdados da interface IImpressora"

        ''' <summary>
        ''' Exposes _gravaLog through the interface; some methods pass this property to gravaLog and
        ''' others the field directly, and both read the same value.
        ''' </summary>
        Private Property gravaLogI() As Boolean Implements IImpressora.gravaLogI
            Get
                If IsNothing(_gravaLog) Then
                    _gravaLog = False
                End If
                Return _gravaLog
            End Get
            Set(ByVal value As Boolean)
                _gravaLog = value
            End Set
        End Property

        ''' <summary>
        ''' Fendatra_FechaCupom only writes the state file when this is not ""; in Visual Basic an
        ''' unset (Nothing) string compares equal to "", so an unset path also skips the write.
        ''' </summary>
        Private Property arquivoDeEstadoI() As String Implements IImpressora.arquivoDeEstadoI
            Get
                Return _arquivoDeEstado
            End Get
            Set(ByVal value As String)
                _arquivoDeEstado = value
            End Set
        End Property

        Private Property impressaoLinhaI() As Boolean Implements IImpressora.impressaoLinhaI
            Get
                If IsNothing(_impressaoLinha) Then
                    _impressaoLinha = False
                End If

                Return _impressaoLinha
            End Get
            Set(ByVal value As Boolean)
                _impressaoLinha = value
            End Set
        End Property


        ''' <summary>
        ''' Every call builds the message list first, which means every mapped result costs two
        ''' extra status reads from the printer regardless of the logging flag. Examples of the
        ''' mapping: 1 becomes 0, 999 becomes -2, and 0 or -1 become 1.
        ''' </summary>
        Private Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno
            gravaLog("Fendatra_TrataRetorno", "-", "-", "[" & String.Join(";", GetMensagensImpressora().ToArray()) & "]", _gravaLog, LogType.Information)
            If (fRetorno = 1) Then
                Return 0
            ElseIf (fRetorno = 999) Then
                Return -2
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Only checks that the three files exist in the Windows system directory; nothing is
        ''' loaded. The operator is the non-short-circuit And, so all three checks always run.
        ''' Returns 0 when all exist and 1 when any one is missing.
        ''' </summary>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias

            ' A dll principal é esta.
            Dim fileCONVECF As String = Environment.SystemDirectory + "\CONVECF.dll"
            Dim fileswmfd As String = Environment.SystemDirectory + "\Swmfd.dll"
            ' Ainda existe, mas só de chamá-la nada acontece.
            Dim fileRSA As String = Environment.SystemDirectory + "\RSA.BIN"

            If (System.IO.File.Exists(fileCONVECF) And _
                System.IO.File.Exists(fileswmfd) And _
                System.IO.File.Exists(fileRSA)) Then
                Return 0
            Else
                Return 1
            End If
        End Function


        ''' <summary>
        ''' Runs three steps and returns 0 whatever they return: reads the truncation mode into
        ''' _arredondamento, names the managerial reports through CadastraRelatoriosGerenciaisPaf,
        ''' and reads the DLL version only to log it. _arredondamento is set nowhere else in this
        ''' class.
        ''' </summary>
        Public Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressora.Fendatra_IniciaComunicacao
            ' Verifica se a impressora suporta truncamento
            Me._arredondamento = Me.Fendatra_VerificaTruncamento()

            Me.CadastraRelatoriosGerenciaisPaf()

            Dim ret As Integer
            ' Nine spaces give the DLL room to write the version string into the ByRef argument.
            Dim versao As String = Space(9)
            ret = ECF_VersaoDll(versao)
            gravaLog("ECF_VersaoDll", "[" & versao & "]", _
                     ret.ToString, _
                     "-", gravaLogI, LogType.Information)

            Return 0
        End Function

        ''' <summary>
        ''' Closes the serial port and maps the DLL code through Fendatra_TrataRetorno.
        ''' </summary>
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao
            ' The port close result passes through Fendatra_TrataRetorno, which itself queries the
            ' printer status for the log before mapping.
            Return Fendatra_TrataRetorno(ECF_FechaPortaSerial())
        End Function

        ''' <summary>
        ''' No printer command is sent; the mapped value of 1 is always 0, though
        ''' Fendatra_TrataRetorno still performs its status reads.
        ''' </summary>
        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada
            Return Fendatra_TrataRetorno(1)
        End Function


        ''' <summary>
        ''' Closes the open fiscal receipt and returns its COO as text, or "" when validation fails,
        ''' no payment is usable or the user declines a retry. Payment names and values arrive as
        ''' "###"-separated lists matched by position. Steps: validate against the printer subtotal,
        ''' start closing with the overall surcharge or discount, mark the state file, send each
        ''' positive payment, then finish with the complementary text. An exception also marks the
        ''' state file and is rethrown.
        ''' </summary>
        Function Fendatra_FechaCupom(ByVal formasPagamento As String, ByVal valoresFormasPagamento As String, ByVal TipoAcrescimoDesconto As String, _
                         ByVal ValorAcrescimoDesconto As String, ByVal textoComplementar As String, ByVal IndiceVinculado As String, _
                         ByVal Nome As String, ByVal Cpf As String) _
                         As String Implements IImpressora.Fendatra_FechaCupom

            Try
                Dim ret As Integer
                Dim TipoAcrescimoDescontoSw, SimboloAcrescimoDescontoSw, ValorAcrescimoDescontoSw, ValorFornecidoSw As String

                ' Fendatra_SubTotal is read from the printer here. If
                ' ValorFormasPagamentoFechaCupom rejects the payments, nothing has yet been sent
                ' to close the receipt.
                If Not ValorFormasPagamentoFechaCupom(valoresFormasPagamento, Fendatra_SubTotal, TipoAcrescimoDesconto, ValorAcrescimoDesconto, _gravaLog) Then Return ""


                ' "###" is first replaced by the ESC character so a single-character split can be
                ' used; "Dinheiro###Cartao" becomes the two entries "Dinheiro" and "Cartao", and
                ' the same split is applied to the values so index i pairs a name with its value.
                Dim formas() As String = formasPagamento.Replace("###", Chr(27)).Split(Chr(27))
                Dim valores() As String = valoresFormasPagamento.Replace("###", Chr(27)).Split(Chr(27))
                Dim i As Integer

                'Retorna o índice do primeiro valor que seja maior ou igual a zero.
                'Idealmente, este é o índice de dinheiro
                Dim indiceUmValorMaiorDeZero As Integer = -1
                ' Stops at the first value that is zero or greater; with values "-1###30" the
                ' index becomes 1, and the payment loop below starts there.
                For i = 0 To valores.Length - 1
                    If (CDbl(valores(i)) >= 0) Then
                        indiceUmValorMaiorDeZero = i
                        Exit For
                    End If
                Next


                ' When every value is negative nothing is sent to the printer; the else branch
                ' logs that and returns "".
                If indiceUmValorMaiorDeZero >= 0 Then
                    'Forçando a impressão do acertos dos centavos
                    ValorAcrescimoDescontoSw = FormatNumber(ValorAcrescimoDesconto.Replace(".", ","), 2)

                    ' Efetua o Acréscimo ou Desconto geral no cupom fiscal.
                    If "1".Equals(TipoAcrescimoDesconto) Then
                        'Acréscimo
                        TipoAcrescimoDescontoSw = "A"
                    Else
                        'Desconto
                        TipoAcrescimoDescontoSw = "D"
                    End If

                    ' Retries the start-of-closing command until it returns 1 or the user answers
                    ' No, in which case the method returns "" with the receipt still open.
                    Do
                        SimboloAcrescimoDescontoSw = "$"
                        ' The adjustment type is "A" only when TipoAcrescimoDesconto is exactly
                        ' "1"; anything else, including "", is sent as a discount "D". The value
                        ' was formatted to two decimals above, so in a culture with a comma
                        ' decimal separator "1.5" becomes "1,50".
                        ret = ECF_IniciaFechamentoCupom(TipoAcrescimoDescontoSw, SimboloAcrescimoDescontoSw, ValorAcrescimoDescontoSw)
                        gravaLog("ECF_IniciaFechamentoCupom", "[" & TipoAcrescimoDescontoSw & "], " & _
                        "[$], " & _
                        "[" & ValorAcrescimoDescontoSw & "]", _
                        ret.ToString, _
                        "Retorno da impressora; Pagamento com acréscimo ou desconto;", _gravaLog, LogType.Information)

                        If ret <> 1 Then
                            If vbNo = MsgBox("A impressora não responde. " & _
                                         "Deseja tentar novamente?", MsgBoxStyle.YesNo) Then _
                            Return ""
                        Else
                            ' The state file is marked only after the printer accepted the start
                            ' of closing, and the Catch block below marks it again, so any failure
                            ' after this point leaves "estado=2" recorded.
                            If arquivoDeEstadoI <> "" Then
                                atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                            End If
                            Exit Do
                        End If
                    Loop

                    ' Starts at the first non-negative index and skips values that format to zero
                    ' or less, so a zero cash amount placed first still fixes the start index but
                    ' is never sent.
                    For i = indiceUmValorMaiorDeZero To formas.Length - 1
                        valores(i) = valores(i).Replace(".", ",")
                        'Forçando a impressão do acertos dos centavos
                        ValorFornecidoSw = FormatNumber(valores(i), 2)

                        ' Each payment has its own retry loop; answering No returns "" after some
                        ' payments have already been registered by the printer.
                        If (CDbl(ValorFornecidoSw) > 0) Then
                            Do
                                ret = ECF_EfetuaFormaPagamento(formas(i).Trim(), ValorFornecidoSw)
                                gravaLog("ECF_EfetuaFormaPagamento", "[" & Trim(formas(i)) & "], " & _
                                "[" & ValorFornecidoSw & "]", _
                                ret.ToString, _
                                "Retorno da impressora; Pagamento;", _gravaLog, LogType.Information)

                                If ret <> 1 Then
                                    ' Não insistir em ficar chamando a função
                                    ' pois o usuário pode querer terminar o
                                    ' fechamento mais tarde.
                                    If vbNo = MsgBox("A impressora não responde. Deseja tentar novamente?", _
                                                    MsgBoxStyle.YesNo) Then _
                                    Return ""
                                Else
                                    Exit Do
                                End If
                            Loop
                        End If
                    Next

                    ' <BR> becomes a line break and <B>…</B> becomes <n>…</n> before the length
                    ' limit, so the limit counts the converted text.
                    textoComplementar = textoComplementar.Replace("<BR>", vbNewLine)
                    textoComplementar = textoComplementar.Replace("<B>", "<n>").Replace("</B>", "</n>")
                    ' Para gerar o cupom fiscal nas impressoras Sweda, o tamanho da 
                    ' string enviada a impressora não pode passar de 300 caracteres.
                    Dim sufixoTexto As String = vbNewLine & _nomeAplicativo
                    ' The cut leaves room for the suffix: if _nomeAplicativo has 18 characters the
                    ' suffix (line break plus name) has 20, so the text is cut to 280 and the
                    ' final string is at most 300. Math.Max keeps the limit at zero instead of
                    ' negative if the suffix alone exceeds 300.
                    Dim limiteTexto As Integer = Math.Max(0, 300 - sufixoTexto.Length)
                    If textoComplementar.Length > limiteTexto Then
                        textoComplementar = textoComplementar.Substring(0, limiteTexto)
                    End If

                    ' The newline and _nomeAplicativo are appended after the cut, which leaves
                    ' room for them within the 300 characters.
                    textoComplementar = textoComplementar & sufixoTexto

                    ' The COO is read before the final closing command, and that value is returned
                    ' on success. Fendatra_NumeroCupomFiscal gives "" after five failed reads, so
                    ' even a successful close can return "".
                    Dim stRet As String = Fendatra_NumeroCupomFiscal()
                    gravaLog("Fendatra_NumeroCupomFiscal", "-", stRet, _
                        "Lendo o número de cupom;", _gravaLog, LogType.Information)

                    ' Retries the finish-of-closing command; on success the COO read before this
                    ' loop is returned, and answering No returns "" with closing unfinished.
                    Do
                        ret = ECF_TerminaFechamentoCupom(textoComplementar)
                        gravaLog("ECF_TerminaFechamentoCupom", "[" & textoComplementar & "]", _
                            ret.ToString, _
                            "Fechando o cupom;", _gravaLog, LogType.Information)

                        If ret <> 1 Then
                            If vbNo = MsgBox("A impressora não responde. Deseja tentar novamente?", _
                                     MsgBoxStyle.YesNo) Then _
                                    Return ""
                        Else
                            Return stRet
                        End If
                    Loop
                Else
                    gravaLog("Fendatra_FechaCupom", "-", "-", _
                                "Nenhuma forma de pagamento com valor maior que zero.", _gravaLog, LogType.Information)
                    Return ""
                End If

            Catch ex As Exception
                ' The state file gets the same mark as after a successful start of closing; Throw
                ' without an argument rethrows the original exception with its stack trace.
                If arquivoDeEstadoI <> "" Then
                    atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                End If
                Throw
            End Try

        End Function

        ''' <summary>
        ''' No printer command is sent; the mapped result of 1 is always 0.
        ''' </summary>
        Function Fendatra_ImprimeCabecalho() As Integer Implements IImpressora.Fendatra_ImprimeCabecalho
            Return Fendatra_TrataRetorno(1)
        End Function


        ''' <summary>
        ''' Abre o CF e lança item por item. O código do produto é alfanumérico
        ''' e a descrição deste produto , quando estourar o tamanho, o restante
        ''' deve ser concatenado e lançado após todos os itens. Na primeira linha
        ''' do CF será impresso o cnpj do cliente. Detalhe, o CPF inserido tem
        ''' que ser um válido, pois em caso negativo, a impressora dá erro. Na segunda
        ''' linha é impresso o nome do cliente e na terceira, o endereço, ambos 
        ''' obedecendo o número de caracteres suportados pela impressora.
        ''' </summary>
        ''' <param name="Nome">Nome do cliente</param>
        ''' <param name="Cpf">CNPJ do cliente</param>
        ''' <param name="Endereco">Endereco do cliente</param>
        ''' <returns>Flag de retorno</returns>
        ''' <remarks></remarks>
        Function Fendatra_IniciaCupom(ByVal Nome As String, _
                                      ByVal Cpf As String, _
                                      ByVal Endereco As String) As Integer Implements IImpressora.Fendatra_IniciaCupom
            ' Customer data is cut to 20, 30 and 80 characters before being sent, and the same cut
            ' values are logged.
            Dim fRetorno As Integer

            ' Abrindo o cupom fiscal.
            fRetorno = ECF_AbreCupomMFD(Left(Cpf, 20), Left(Nome, 30), Left(Endereco, 80))
            gravaLog("ECF_AbreCupomMFD", "[" & Left(Cpf, 20) & "], " & _
                                        "[" & Left(Nome, 30) & "], " & _
                                        "[" & Left(Endereco, 80) & "]", _
                    fRetorno.ToString, _
                    "-", _gravaLog, LogType.Information)

            ' Returns 0 when the receipt opened, per the mapping in Fendatra_TrataRetorno.
            Return Fendatra_TrataRetorno(fRetorno)
        End Function

        ''' <summary>
        ''' Sells one item on the open receipt. tipoAcrescDesc must hold at least two characters:
        ''' the first is "D" for discount or "A" for surcharge, the second is the value type, and
        ''' only "$" produces an amount. A discount travels inside ECF_VendeItem, while a surcharge
        ''' is applied afterwards to the item the printer reports as last sold. Quantity, unit price
        ''' and unit of measure are normalized to the formats the DLL receives.
        ''' </summary>
        Function Fendatra_VendeItem(ByVal Codigo As String, _
                                    ByVal descricao As String, _
                                    ByVal qtde As String, _
                                    ByVal qtde_tipo As String, _
                                    ByVal valor_unitario As String, _
                                    ByVal valor_unitario_decimais As String, _
                                    ByVal Aliquota As String, _
                                    ByVal valorAcrescDesc As String, _
                                    ByVal unidade_medida As String, _
                                    ByVal tipoAcrescDesc As String) _
                                        As Integer Implements IImpressora.Fendatra_VendeItem
            Dim fRetorno As Integer
            Dim valorDescontoSw As Decimal
            Dim valorAcrescimoSw As Decimal
            Dim tipoAcrescimoDescontoComp As String
            Dim tipoDescontoTotalItemComp As String

            ' Substring throws for a tipoAcrescDesc shorter than two characters, so callers must
            ' always pass both characters.
            tipoAcrescimoDescontoComp = tipoAcrescDesc.Substring(0, 1)
            tipoDescontoTotalItemComp = tipoAcrescDesc.Substring(1, 1)

            If (tipoAcrescimoDescontoComp = "D") Then
                '' Alterando o desconto no item.
                If tipoDescontoTotalItemComp = "$" Then
                    ' The amount is parsed, formatted to two decimals and stripped of '.' before
                    ' becoming a Decimal; in a culture with comma decimals, 1234.5 formats as
                    ' "1.234,50" and becomes 1234,50. When the second character is not "$" the
                    ' amount stays 0.
                    valorDescontoSw = Convert.ToDecimal(FormatNumber(FuncoesAuxiliares.ConverteValorDecimal(valorAcrescDesc), 2).Replace(".", ""))
                End If
            ElseIf tipoAcrescimoDescontoComp = "A" Then
                ' Deve ser passado o valor cheio na preparação do pagamento, o de desconto vai antes de pagamento.

                If tipoDescontoTotalItemComp = "$" Then
                    ' Same conversion as the discount, kept separately because it is only used
                    ' after the sale succeeds.
                    valorAcrescimoSw = Convert.ToDecimal(FormatNumber(FuncoesAuxiliares.ConverteValorDecimal(valorAcrescDesc), 2).Replace(".", ""))
                End If
            End If

            ' Quantities are turned to comma-decimal text before numeric conversion.
            qtde = qtde.Replace(".", ",")
            If "I".Equals(qtde_tipo) Then
                ' nenhum comando correspondente para quantidade inteira
                qtde = FormatNumber(Int(qtde), 0)
                qtde = qtde.Replace(".", "")
                If (CInt(qtde) > 9999) Then
                    qtde = 9999
                End If
            Else
                ' nenhum comando correspondente para quantidade decimal
                qtde = FormatNumber(CDbl(qtde), 3)
                qtde = qtde.Replace(".", "")
                If (CDbl(qtde) > 9999.999) Then
                    qtde = 9999
                End If
            End If

            ' valor_unitario_decimais sets the number of decimals shown; "3.5" with "2" becomes
            ' "3,50" in a comma-decimal culture, and the same count is passed to ECF_VendeItem
            ' below.
            valor_unitario = FormatNumber(valor_unitario.Replace(".", ","), CInt(valor_unitario_decimais))

            ' Controla o texto na tela (imprime um pedaço por linha)
            descricao = Replace(descricao, "<BR>", vbNewLine)
            ' The full description is sent first with line breaks in place of <BR>; the return
            ' code of this call is ignored.
            ECF_AumentaDescricaoItem(descricao)
            gravaLog("ECF_AumentaDescricaoItem", "[" & descricao & "]", _
                     "-", _
                     "-", _gravaLog, LogType.Information)

            'Ao chamar esta fução (Aumenta descrição item) previamente, a função de programação da unidade não interfere na descrição do produto.
            'porém, para evitar possíveis intervenções, busca-se chamar a função IOA ou UND para não inferir na descrição do produto, de forma que
            'controlamos o máximo de caracteres e cátedras possíveis.

            ECF_UsaUnidadeMedida(unidade_medida.PadRight(2, " "c).Substring(0, 2))

            ' The unit sent just above is padded or cut to exactly two characters: "K" becomes "K
            ' " and "LITRO" becomes "LI".
            gravaLog("ECF_UsaUnidadeMedida", "[" & unidade_medida.PadRight(2, " "c).Substring(0, 2) & "]", _
                     "-", _
                     "-", _gravaLog, LogType.Information)

            ' The discount type is the second character of tipoAcrescDesc, and the amount is CStr
            ' of valorDescontoSw, which is "0" for surcharges and for non-"$" types.
            fRetorno = ECF_VendeItem(Codigo, _
                                    descricao, _
                                    Aliquota, _
                                    qtde_tipo, _
                                    qtde, _
                                    CInt(valor_unitario_decimais), _
                                    valor_unitario, _
                                    tipoDescontoTotalItemComp, _
                                    CStr(valorDescontoSw))

            gravaLog("ECF_VendeItem", "[" & Codigo & "], " & _
                                        "[" & Left(descricao, 29) & "], " & _
                                        "[" & Aliquota & "], " & _
                                        "[" & qtde_tipo & "], " & _
                                        "[" & qtde & "], " & _
                                        "[" & valor_unitario_decimais & "], " & _
                                        "[" & valor_unitario & "], " & _
                                        "[$], " & _
                                        "[" & valorDescontoSw & "]", _
                    fRetorno.ToString, _
                    "Retorno da impressora; Vendendo item;", _gravaLog, LogType.Information)

            ' Resolvido o problema de se o item estiver travando na emissão 
            If ((fRetorno = 1) And (tipoAcrescimoDescontoComp = "A")) Then
                'Acréscimo
                Dim numeroItemStringBuilder As New StringBuilder(4)
                ' The printer's last item number is read back and handed to Fendatra_AcresceItem,
                ' which keeps its last three digits.
                ECF_UltimoItemVendido(numeroItemStringBuilder)
                ' The surcharge result replaces the sale result, so when it fails the method
                ' reports failure even though the item was sold; its numeric buffer holds up to
                ' four characters.
                fRetorno = Fendatra_AcresceItem(numeroItemStringBuilder.ToString, tipoDescontoTotalItemComp, valorAcrescimoSw)
            End If

            Return Fendatra_TrataRetorno(fRetorno)
        End Function

        ''' <summary>
        ''' Overload that takes a rate value plus its type and converts it into the printer's
        ''' two-digit rate index through IndiceAliquota before delegating. If the lookup gives "00"
        ''' or non-numeric text, the raw Aliquota is sent instead, so callers may also pass an index
        ''' or code directly.
        ''' </summary>
        Function Fendatra_VendeItem(ByVal Codigo As String, _
                                    ByVal descricao As String, _
                                    ByVal qtde As String, _
                                    ByVal qtde_tipo As String, _
                                    ByVal valor_unitario As String, _
                                    ByVal valor_unitario_decimais As String, _
                                    ByVal Aliquota As String, _
                                    ByVal tipo_aliquota As TipoAliquota, _
                                    ByVal Percentual_desconto As String, _
                                    ByVal unidade_medida As String, _
                                    ByVal tipo_desconto As String) _
                                        As Integer Implements IImpressora.Fendatra_VendeItem

            Dim indice As String
            Dim indice_int As Integer = 0
            indice = Me.IndiceAliquota(Aliquota, tipo_aliquota)
            ' Or evaluates both sides; TryParse runs first either way and fills indice_int, so
            ' "00" and non-numeric text both fall back to Aliquota.
            If (Not Integer.TryParse(indice, indice_int)) Or (indice_int = 0) Then
                indice = Aliquota
            End If

            Return Fendatra_VendeItem(Codigo, descricao, qtde, qtde_tipo, valor_unitario, valor_unitario_decimais, indice, Percentual_desconto, unidade_medida, tipo_desconto)
        End Function

        ''' <summary>
        ''' Applies a surcharge ("A") to one item and returns the raw DLL code, not the mapped one;
        ''' Fendatra_VendeItem maps it afterwards.
        ''' </summary>
        Private Function Fendatra_AcresceItem(ByVal NumeroItem As String, _
                                        ByVal TipoAcrescimo As String, _
                                        ByVal ValorAcrescimo As Decimal) As Integer

            ' The item number is normalized to exactly three characters: "0012" keeps "012" and
            ' "7" becomes "007".
            If (NumeroItem.Length > 3) Then
                NumeroItem = NumeroItem.Substring(NumeroItem.Length - 3, 3)
            Else
                NumeroItem = NumeroItem.PadLeft(3, "0"c)
            End If

            gravaLog("ECF_AcrescimoDescontoItemMFD", _
                     "[" & NumeroItem & "], " & _
                     "[" & TipoAcrescimo & "], " & _
                     "[" & ValorAcrescimo & "]", _
                     "-", _
                     "Entrando na função", _gravaLog, LogType.Information)

            ' The Decimal is converted with the current culture, so the decimal separator in the
            ' text sent matches the one used to build it in Fendatra_VendeItem.
            Dim vac As String = ValorAcrescimo.ToString()

            Dim ret As Integer
            Dim ta As String = "A"
            ret = ECF_AcrescimoDescontoItemMFD(NumeroItem, ta, TipoAcrescimo, vac)

            gravaLog("ECF_AcrescimoDescontoItemMFD", _
                     "[" & NumeroItem & "], " & _
                     "[" & TipoAcrescimo & "], " & _
                     "[" & ValorAcrescimo & "]", _
                     "-", _
                     "Saindo da função", _gravaLog, LogType.Information)

            Return ret
        End Function

        ''' <summary>
        ''' Looks up the two-digit printer index of a rate. The printer's table is read as
        ''' comma-separated entries; every entry keyed by its digits padded to four, entries
        ''' starting with "T" going to the ICMS map and all others to the ISS map, each with its
        ''' 1-based position in the list. Only the first occurrence of a rate is kept. The lookup is
        ''' by exact text, so callers pass the four-digit form; an entry "T1800" at position 3 makes
        ''' "1800" return "03", and a missing rate returns "00".
        ''' </summary>
        Private Function IndiceAliquota(ByVal valor_aliquota As String, ByVal tipo_aliquota As TipoAliquota) As String
            Dim rt As Integer
            Dim dic_icms As Dictionary(Of String, Integer)
            Dim dic_iss As Dictionary(Of String, Integer)
            Dim alic As String
            Dim arrayAliquota As String()

            dic_icms = New Dictionary(Of String, Integer)
            dic_iss = New Dictionary(Of String, Integer)

            Dim retorno As New Text.StringBuilder(300)
            ' The return code is not checked; a failed read leaves the buffer empty, every lookup
            ' misses and the result is "00".
            ECF_LerAliquotasComIndice(retorno)

            ' Whitespace is removed before splitting and empty entries are dropped, so the
            ' Substring(0, 1) below always has a character to read.
            arrayAliquota = System.Text.RegularExpressions.Regex.Replace(retorno.ToString(), "\s+", "").Split(",".ToCharArray, System.StringSplitOptions.RemoveEmptyEntries)

            For i As Integer = 0 To arrayAliquota.Length - 1
                ' Non-digit characters are stripped and the rest padded to four, so "T700" gives
                ' the key "0700".
                alic = System.Text.RegularExpressions.Regex.Replace(arrayAliquota(i), "[^\d]", "").PadLeft(4, "0"c)
                If arrayAliquota(i).Substring(0, 1).ToUpper() = "T" Then
                    If Not dic_icms.ContainsKey(alic) Then
                        dic_icms.Add(alic, i + 1)
                    End If
                Else
                    If Not dic_iss.ContainsKey(alic) Then
                        dic_iss.Add(alic, i + 1)
                    End If
                End If
            Next

            If tipo_aliquota = TipoAliquota.ICMS Then
                dic_icms.TryGetValue(valor_aliquota, rt)
            Else
                dic_iss.TryGetValue(valor_aliquota, rt)
            End If

            ' TryGetValue leaves rt at 0 on a miss; padding gives "03" for 3 and "00" for 0.
            Return rt.ToString().PadLeft(2, "0"c)
        End Function

        ''' <summary>
        ''' Cancels whatever document is open, in three stages: a reversal of a linked non-fiscal
        ''' voucher (closed with a single space line when accepted), a fiscal receipt cancel, and,
        ''' if ST1/ST2 report anything afterwards, a non-fiscal receipt cancel. Only the last
        ''' stage's result is mapped and returned; the fiscal cancel result is only logged.
        ''' </summary>
        Function Fendatra_CancelaCupomFiscal() As Integer Implements IImpressora.Fendatra_CancelaCupomFiscal

            ' Testa o cancelamento fiscal vinculado
            Dim stIndiceComprovanteVinculado As String = ""
            Dim stTextoComprovanteVinculado As String = ""
            Dim stTipoRecebimento As String = ""
            Dim ack, st1, st2, fRetorno As Integer

            ' All three customer fields are sent empty; a return other than 1 simply moves on to
            ' the fiscal cancel.
            fRetorno = ECF_EstornoNaoFiscalVinculadoMFD(stIndiceComprovanteVinculado, _
                                                        stTextoComprovanteVinculado, _
                                                        stTipoRecebimento)
            gravaLog("ECF_EstornoNaoFiscalVinculadoMFD", "[], [], []", _
                    fRetorno.ToString, _
                    "Retorno da impressora; Cancelando cupom vinculado;", _gravaLog, LogType.Information)
            If fRetorno = 1 Then

                ' Se estiver cancelando uma venda vinculada, precisa fechar o honorários
                ' Aqui eu coloquei um caracter de espaço apenas para poder confirmar a 
                ' transação, pois passando string vazia sem tipo, não confirma a operação
                stTipoRecebimento = " "
                fRetorno = ECF_UsaComprovanteNaoFiscalVinculado(stTipoRecebimento)
                gravaLog("ECF_UsaComprovanteNaoFiscalVinculado", "[ ]", _
                    fRetorno.ToString, _
                    "Retorno da impressora; Cancelando cupom vinculado;", _gravaLog, LogType.Information)

                fRetorno = ECF_FechaComprovanteNaoFiscalVinculado()
                gravaLog("ECF_FechaComprovanteNaoFiscalVinculado", "-", _
                    fRetorno.ToString, _
                    "Retorno da impressora; Cancelando cupom vinculado;", _gravaLog, LogType.Information)
            End If

            ' Comando que cancela um cupom fiscal já aberto, caso não tenha vendido nada
            fRetorno = ECF_CancelaCupom()
            gravaLog("ECF_CancelaCupom", "-", _
                     fRetorno.ToString, _
                     "Retorno da impressora; Cancelando cupom;", _gravaLog, LogType.Information)

            ' Legacy status read whose return code is ignored; only st1 and st2 decide the branch
            ' below.
            ECF_RetornoImpressora(ack, st1, st2)
            gravaLog("ECF_RetornoImpressora", "[" & CStr(ack) & "], " & _
                                                "[" & CStr(st1) & "], " & _
                                                "[" & CStr(st2) & "]", _
                                                "-", _
                                                "-", _gravaLog, LogType.Information)

            ' Se o cupom não foi aberto, ele retorna código de erro, sendo mais prudente
            ' sair da função, para que não seja executado o cancelamento de um cupom não
            ' fiscal, que deve ser executado apenas no caso de já ter sido aberto
            If st1 = 0 And st2 = 0 Then
                ' No status bit set after the cancel is read as success, and 0 is returned without
                ' trying the non-fiscal cancel.
                Return Fendatra_TrataRetorno(1)
            Else
                ' Testa o cancelamento não fiscal vinculado
                stTipoRecebimento = ""
                stTextoComprovanteVinculado = ""
                stIndiceComprovanteVinculado = ""

                ' Sent with all three fields empty; its mapped result is the method's result.
                fRetorno = ECF_CancelaRecebimentoNaoFiscalMFD(stTipoRecebimento, _
                                                             stTextoComprovanteVinculado, _
                                                             stIndiceComprovanteVinculado)
                gravaLog("ECF_CancelaRecebimentoNaoFiscalMFD", "[], [], []", _
                        fRetorno.ToString, _
                        "Retorno da impressora; Cancelando cupom não fiscal;", _gravaLog, LogType.Information)

                Return Fendatra_TrataRetorno(fRetorno)
            End If
        End Function

        Function Fendatra_CancelaItem(ByVal NumeroItem As String) As Integer Implements IImpressora.Fendatra_CancelaItem
            Dim fRetorno As Integer

            ' The item number is passed through strZero with width 3 before the call.
            NumeroItem = strZero(NumeroItem.ToString, 3)

            fRetorno = ECF_CancelaItemGenerico(NumeroItem)
            gravaLog("ECF_CancelaItemGenerico", "[" & NumeroItem & "]", _
                    fRetorno.ToString, _
                    "-", _gravaLog, LogType.Information)

            Return Fendatra_TrataRetorno(fRetorno)
        End Function

        Function Fendatra_CancelaUltimoItem() As Integer Implements IImpressora.Fendatra_CancelaUltimoItem
            ' Cancels the most recent item; the raw code is mapped like the other commands.
            Return Fendatra_TrataRetorno(ECF_CancelaItemAnterior())
        End Function


        ''' <summary>
        ''' With impressao = "S" the reading is printed and "" is returned whatever the DLL answers.
        ''' Otherwise the reading goes to a file and the method returns "C:\RETORNO.TXT" on success,
        ''' or "" on failure.
        ''' </summary>
        Function Fendatra_LeituraMemoriaFiscalPorData(ByVal inicial As String, ByVal final As String, _
         ByVal tipo_leitura As String, _
         ByVal impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorData
            Dim ret As Integer
            Dim stCaminho As String = "C:\"
            ' The returned name is built here from "C:\", before ECF_Registry_Path runs, so it
            ' stays "C:\RETORNO.TXT" whatever path the DLL writes back.
            Dim stNomeArquivo As String = stCaminho & "RETORNO.TXT"

            'Chama sempre a leitura da MF, a Impressão de um cupom, 
            'a não ser no caso de uma redução, grava um arquivo de log.

            If impressao = "S" Then
                'A função que requer direto a impressão ignora
                'o parâmetro 'tipo_leitura' e sempre retorna as
                'informações com valores
                ret = ECF_LeituraMemoriaFiscalDataMFD(inicial, final, tipo_leitura)
                gravaLog("ECF_LeituraMemoriaFiscalDataMFD", "[" & inicial & "], " & _
                                                          "[" & final & "], " & _
                                                          "[" & tipo_leitura & "]", _
                        "-", _
                        "-", _gravaLog, LogType.Information)
                Return ""
            Else

                ' The DLL writes its configured path into stCaminho; here that value only appears
                ' in the log.
                ECF_Registry_Path(stCaminho)
                gravaLog("ECF_Registry_Path", "[" & stCaminho & "]", _
                    "-", _
                    "-", _gravaLog, LogType.Information)

                ret = ECF_LeituraMemoriaFiscalSerialDataMFD(inicial, final, tipo_leitura)

                If (ret = 1) Then
                    gravaLog("ECF_LeituraMemoriaFiscalDataMFD", "[" & inicial & "], " & _
                      "[" & final & "], " & _
                      "[" & tipo_leitura & "]", _
                        "1", "-", _gravaLog, LogType.Information)

                    Return stNomeArquivo
                Else
                    Return ""
                End If

            End If
        End Function

        Function Fendatra_LeituraXSerial() As Integer Implements IImpressora.Fendatra_LeituraXSerial
            ' Returns 1 without sending any command; the value is not passed through
            ' Fendatra_TrataRetorno.
            Return 1
        End Function

        Function Fendatra_InicioFimCOOsMFD() As String Implements IImpressora.Fendatra_InicioFimCOOsMFD
            ' Returns the Integer 1, which the String return type turns into "1"; no printer
            ' command is sent.
            Return 1
        End Function

        ''' <summary>
        ''' Same flow as Fendatra_LeituraMemoriaFiscalPorData, but the range is given as reduction
        ''' counters.
        ''' </summary>
        Function Fendatra_LeituraMemoriaFiscalPorReducao(ByVal inicial As String, _
                                                            ByVal final As String, _
                                                            ByVal tipo_leitura As String, _
                                                            ByVal impressao As String) _
                                                            As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorReducao

            Dim ret As Integer
            Dim stCaminho As String = "C:\"
            Dim stNomeArquivo As String = stCaminho & "RETORNO.TXT"

            'Chama sempre a leitura da MF, a Impressão de um cupom, 
            'a não ser no caso de uma redução, grava um arquivo de log.

            If impressao = "S" Then
                'A função de impressão ignora o parâmetro 'tipo_leitura' 
                'e sempre retorna as informações com valores.
                ret = ECF_LeituraMemoriaFiscalReducaoMFD(inicial, final, tipo_leitura)
                gravaLog("ECF_LeituraMemoriaFiscalReducaoMFD", "[" & inicial & "], " & _
                                                          "[" & final & "], " & _
                                                          "[" & tipo_leitura & "]", _
                        "-", _
                        "-", _gravaLog, LogType.Information)
                Return ""
            Else

                ECF_Registry_Path(stCaminho)
                gravaLog("ECF_Registry_Path", "[" & stCaminho & "]", _
                    "-", _
                    "-", _gravaLog, LogType.Information)

                ' Same file flow as the date version; the path returned is again "C:\RETORNO.TXT",
                ' built before ECF_Registry_Path.
                ret = ECF_LeituraMemoriaFiscalSerialReducaoMFD(inicial, final, tipo_leitura)

                If (ret = 1) Then
                    gravaLog("ECF_LeituraMemoriaFiscalSerialReducaoMFD", "[" & inicial & "], " & _
                      "[" & final & "], " & _
                      "[" & tipo_leitura & "]", _
                        "1", "-", _gravaLog, LogType.Information)

                    Return stNomeArquivo
                Else
                    Return ""
                End If

            End If
        End Function

        ''' <summary>
        ''' Downloads an MFD mirror filtered by COO when tipo_filtros is "C" and by the second
        ''' filter type for any other value, then returns the file path when the DLL answered 1 and
        ''' the file exists, or "" otherwise.
        ''' </summary>
        Function Fendatra_EspelhoMFD(ByVal inicial As String, _
                               ByVal final As String, _
                               ByVal tipo_filtros As String) _
                               As String Implements IImpressora.Fendatra_EspelhoMFD

            '    C :  "COO"
            '    D :  "DATA"
            '    N :  "CRZ
            Dim ret As Integer
            Dim stCaminho As String = "C:\"
            Dim stNomeArquivo As String = "retorno.txt"
            Dim stArquivo As String = stCaminho & stNomeArquivo

            'Realiza o filtro com a Data / CRZ

            If tipo_filtros = "C" Then
                ' The filter letter becomes the numeric code the DLL takes: "C" gives "2",
                ' anything else "1".
                tipo_filtros = "2"
            Else
                tipo_filtros = "1"
            End If

            'O método da impressora requer os caminhos de duas formas
            'Inicial é uma variável sem retorno do caminho e nome de 
            'arquivo, por isso utilizamos o ByRef. para arquivo
            ECF_Registry_Path(stCaminho)
            gravaLog("ECF_Registry_Path", "[" & stCaminho & "]", _
                "-", _
                "-", _gravaLog, LogType.Information)

            Dim usuario As String = ""
            ' Only the bare file name is passed, while the check below looks for it under "C:\",
            ' so the file must end up in that folder for the method to report success; the user
            ' field is sent empty.
            ret = ECF_DownloadMFD(stNomeArquivo, tipo_filtros, inicial, final, usuario)
            gravaLog("ECF_LeituraMemoriaFiscalSerialReducaoMFD", "[" & stNomeArquivo & "], " & _
                                                        "[" & tipo_filtros & "], " & _
                                                        "[" & inicial & "], " & _
                                                        "[" & final & "]", _
                    ret.ToString, _
                    "-", _gravaLog, LogType.Information)

            ' Both the DLL code and the file's presence are required, so a reported success with
            ' no file still returns "".
            If (ret = 1) And System.IO.File.Exists(stArquivo) Then
                Return stArquivo
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Builds an Ato Cotepe file for tipo_geracao 0 (MF), 1 (MFD) or 2 (TDM). Steps: read the
        ''' serial number (throws if empty), download the fiscal memory for types 0 and 2 (throws on
        ''' failure), normalize COO bounds, map the type to the DLL's filter code, generate the
        ''' target name, reproduce the data into it, strip its EAD line and return the path, or ""
        ''' if the file was not produced.
        ''' </summary>
        Function Fendatra_AtoCotepe1704(ByVal inicial As String, _
                              ByVal final As String, _
                              ByVal tipo_filtros As String, _
                              ByVal tipo_geracao As Integer) _
                              As String Implements IImpressora.Fendatra_AtoCotepe1704


            Dim ret As Integer
            Dim stCaminho As String = "C:\"
            Dim numeroSerieImpressora As String = String.Empty
            Dim arquivoMf As String = String.Empty
            Dim arquivo1704Final As String

            numeroSerieImpressora = Fendatra_NumeroSerieImpressora()

            If String.IsNullOrEmpty(numeroSerieImpressora) Then
                Throw New Exception("Não foi possível obter o número de série da impressora.")
            End If

            ' The path written back by the DLL is what arquivoMf is built from below; the final
            ' file name instead uses a fixed "C:\".
            ECF_Registry_Path(stCaminho)

            ' Para arquivos TDM o caminho no servidor não é necessário.
            If ((tipo_geracao = 0) OrElse (tipo_geracao = 2)) Then
                ' For type 1 this block is skipped and arquivoMf stays "", which is passed as the
                ' binary file argument below.
                arquivoMf = String.Concat(stCaminho, "MFISCAL.MF")
                ret = ECF_DownloadMF(arquivoMf)
                gravaLog("ECF_DownloadMF", String.Concat("[", arquivoMf, "]"), ret.ToString(), "-", _gravaLog, LogType.Information)

                If (ret <> 1) OrElse (Not System.IO.File.Exists(arquivoMf)) Then
                    Throw New Exception("Não foi possível realizar o download da Memória Fiscal do ECF.")
                End If
            End If

            ' Para o TDM o tipo de filtro continua sendo do inicial e final continuam sendo o COO.
            ' Para tipo COO é necessário colocar os zeros iniciais ou finais conforme o tipo de 
            ' arquivo a ser criado.

            If (tipo_filtros = "C") Then
                ' COO bounds are only rewritten for filter "C": type 0 drops leading zeros
                ' ("0001234" becomes "1234"), other types pad to seven digits ("1234" becomes
                ' "0001234"). Integer.Parse throws on non-numeric bounds.
                If (tipo_geracao = 0) Then
                    inicial = Integer.Parse(inicial).ToString()
                    final = Integer.Parse(final).ToString()
                Else
                    inicial = inicial.PadLeft(7, "0"c)
                    final = final.PadLeft(7, "0"c)
                End If
            End If

            Dim tipoFiltros As String = String.Empty
            Dim tipoArquivo As String = String.Empty

            ' The filter code sent to the DLL depends only on the file type, not on tipo_filtros:
            ' "2" for MF and MFD, "3" for TDM. An unknown type throws here, after the fiscal
            ' memory step has already been skipped for it.
            Select Case tipo_geracao
                Case 0
                    tipoFiltros = "2"
                    tipoArquivo = "MF"
                Case 1
                    tipoFiltros = "2"
                    tipoArquivo = "MFD"
                Case 2
                    tipoFiltros = "3"
                    tipoArquivo = "TDM"
                Case Else
                    Throw New ArgumentException("O tipo de geração especificado não é válido.")
            End Select

            ' The file name is generated for the fixed folder "C:\" from the file type and the
            ' serial number.
            arquivo1704Final = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704(tipoArquivo, numeroSerieImpressora, "C:\")
            ret = ECF_ReproduzirMemoriaFiscalMFD(tipoFiltros, inicial, final, arquivo1704Final, arquivoMf)

            gravaLog("ECF_ReproduzirMemoriaFiscalMFD", String.Concat("[", tipoFiltros, "], [", inicial, "], [", final, "], [", arquivo1704Final, "], [", arquivoMf, "]"), _
                     ret.ToString(), "-", gravaLogI, LogType.Information)

            If (ret <> 1) OrElse (Not System.IO.File.Exists(arquivo1704Final)) Then
                Return ""
            Else
                ' The EAD line is removed only from a file that exists and was reported as
                ' produced.
                FuncoesAuxiliares.RemoveLinhaEad(arquivo1704Final)
                Return arquivo1704Final
            End If
        End Function

        ''' <summary>
        ''' Same flow as Fendatra_AtoCotepe1704, with enum values in place of the numeric type and
        ''' the filter letter.
        ''' </summary>
        Function Fendatra_AtoCotepe1704Binario(ByVal inicial As String, _
                              ByVal final As String, _
                              ByVal tipo_filtros As TipoFiltroAtoCotepe1704, _
                              ByVal tipo_geracao As TipoArquivoAtoCotepe1704, _
                              ByVal destino_arquivos As String) _
                              As String Implements IImpressora.Fendatra_AtoCotepe1704Binario

            Dim ret As Integer
            Dim stCaminho As String = "C:\"
            Dim numeroSerieImpressora As String = String.Empty
            Dim arquivoMf As String = String.Empty
            Dim arquivo1704Final As String

            numeroSerieImpressora = Fendatra_NumeroSerieImpressora()

            If String.IsNullOrEmpty(numeroSerieImpressora) Then
                Throw New Exception("Não foi possível obter o número de série da impressora.")
            End If

            ECF_Registry_Path(stCaminho)

            ' Para arquivos TDM o caminho no servidor não é necessário.
            If ((tipo_geracao = 0) OrElse (tipo_geracao = TipoArquivoAtoCotepe1704.TDM)) Then
                arquivoMf = String.Concat(stCaminho, "MFISCAL.MF")
                ret = ECF_DownloadMF(arquivoMf)
                gravaLog("ECF_DownloadMF", String.Concat("[", arquivoMf, "]"), ret.ToString(), "-", _gravaLog, LogType.Information)

                If (ret <> 1) OrElse (Not System.IO.File.Exists(arquivoMf)) Then
                    Throw New Exception("Não foi possível realizar o download da Memória Fiscal do ECF.")
                End If
            End If

            ' Para o TDM o tipo de filtro continua sendo do inicial e final continuam sendo o COO.
            ' Para tipo COO é necessário colocar os zeros iniciais ou finais conforme o tipo de 
            ' arquivo a ser criado.

            If (tipo_filtros = TipoFiltroAtoCotepe1704.COO) Then
                ' Only the MF type drops leading zeros from COO bounds; MFD and TDM pad them to
                ' seven digits.
                If (tipo_geracao = TipoArquivoAtoCotepe1704.MF) Then
                    inicial = Integer.Parse(inicial).ToString()
                    final = Integer.Parse(final).ToString()
                Else
                    inicial = inicial.PadLeft(7, "0"c)
                    final = final.PadLeft(7, "0"c)
                End If
            End If

            Dim tipoFiltros As String = String.Empty
            Dim tipoArquivo As String = String.Empty

            Select Case tipo_geracao
                Case TipoArquivoAtoCotepe1704.MF
                    tipoFiltros = "2"
                    tipoArquivo = "MF"
                Case TipoArquivoAtoCotepe1704.MFD
                    tipoFiltros = "2"
                    tipoArquivo = "MFD"
                Case TipoArquivoAtoCotepe1704.TDM
                    tipoFiltros = "3"
                    tipoArquivo = "TDM"
                Case Else
                    Throw New ArgumentException("O tipo de geração especificado não é válido.")
            End Select

            arquivo1704Final = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704(tipoArquivo, numeroSerieImpressora, "C:\")
            ret = ECF_ReproduzirMemoriaFiscalMFD(tipoFiltros, inicial, final, arquivo1704Final, arquivoMf)

            gravaLog("ECF_ReproduzirMemoriaFiscalMFD", String.Concat("[", tipoFiltros, "], [", inicial, "], [", final, "], [", arquivo1704Final, "], [", arquivoMf, "]"), _
                     ret.ToString(), "-", gravaLogI, LogType.Information)

            If (ret <> 1) OrElse (Not System.IO.File.Exists(arquivo1704Final)) Then
                Return ""
            Else
                FuncoesAuxiliares.RemoveLinhaEad(arquivo1704Final)
                Return arquivo1704Final
            End If
        End Function


        ''' <summary>
        ''' Generates the CAT52 file for a date and returns its expected path, or "" when the DLL
        ''' fails or the file is not found. The file name is "SW", a one-character model code, the
        ''' last five characters of the serial number, a dot, then day, month and the two-digit
        ''' year, each passed through NumeroFormatoCat52. Return codes -3 and -8 additionally show a
        ''' message box.
        ''' </summary>
        Function Fendatra_Cat52(ByVal data As String) As String Implements IImpressora.Fendatra_Cat52
            Dim ret As Integer
            Dim tipoEcf As String = "D"

            ret = ECF_VerificaModeloEcf()
            ' Maps the model number returned by the DLL to the character used in the file name;
            ' values not listed, and 6, keep the starting "D".
            Select Case ret
                Case 1
                    tipoEcf = "A"
                Case 2
                    tipoEcf = "B"
                Case 3
                    tipoEcf = "C"
                Case 4
                    tipoEcf = "D"
                Case 5
                    tipoEcf = "A"
                Case 6

                Case 50
                    tipoEcf = "6"
                Case 51
                    tipoEcf = "8"
                Case 52
                    tipoEcf = "9"
                Case 53
                    tipoEcf = "7"
                Case 54
                    tipoEcf = "5"
                Case 55
                    tipoEcf = "3"
                Case 56
                    tipoEcf = "4"
                Case 57
                    tipoEcf = "2"
            End Select

            Dim numeroSerie As String = Fendatra_NumeroSerieImpressora()
            ' data is converted with the current culture, and the same text is passed unchanged to
            ' the DLL below.
            Dim dataArquivo As Date = Convert.ToDateTime(data)
            ' Fixed folder where the file is expected to appear; the DLL is not told this path,
            ' since its path argument is sent empty.
            Dim nomeArquivoTmp As String = "C:\SWEDA\RFD\" & _
                 "S E F A Z - ArqDigital = [CD] & [Transmitir]\"
            Dim nomeArquivo As String = nomeArquivoTmp & _
                 String.Format("SW{0}{1}.{2}{3}{4}", tipoEcf, _
                 numeroSerie.Substring(numeroSerie.Length - 5, 5), _
                 FuncoesAuxiliares.NumeroFormatoCat52(dataArquivo.Day), _
                 FuncoesAuxiliares.NumeroFormatoCat52(dataArquivo.Month), _
                 FuncoesAuxiliares.NumeroFormatoCat52(CInt(dataArquivo.Year.ToString.Substring(2, 2))))

            ret = ECF_GeraRegistrosCAT52MFD("", data)
            gravaLog("ECF_GeraRegistrosCAT52MFD", "[, " & data & "]", ret.ToString, _
            "-", _gravaLog, LogType.Information)

            ' The And evaluates both sides, so the file check runs even when ret is not 1.
            If (ret = 1) And System.IO.File.Exists(nomeArquivo) Then
                FuncoesAuxiliares.RemoveLinhaEad(nomeArquivo)
                Return nomeArquivo
            Else
                ' These two codes are the only ones given a user message; every other failure
                ' returns "" silently.
                If (ret = -3) Or (ret = -8) Then
                    MsgBox("Não foi possível gerar o arquivo porque não existe movimentação na data informada.")
                End If
                Return ""
            End If
        End Function

        Function Fendatra_LeituraX() As Integer Implements IImpressora.Fendatra_LeituraX
            ' Mapped like the other single-command methods: 0 on success.
            Return Fendatra_TrataRetorno(ECF_LeituraX())
        End Function

        Function Fendatra_ReducaoZ() As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim fRetorno As Integer
            Dim sData, sHora As String

            sData = ""
            sHora = ""

            ' Date and time are sent empty.
            fRetorno = ECF_ReducaoZ(sData, sHora)
            gravaLog("ECF_ReducaoZ", "[], []", _
                     fRetorno.ToString, _
                     "-", _gravaLog, LogType.Information)


            Dim retorno As Integer = Fendatra_TrataRetorno(fRetorno)

            Return retorno
        End Function

        ''' <summary>
        ''' Runs the Z reduction and, only when it succeeds, configures daylight saving time,
        ''' encoding that outcome in the result: 2 when the configuration succeeded and 3 when it
        ''' failed. A failed reduction returns its mapped code (1 or -2) and the configuration is
        ''' not attempted.
        ''' </summary>
        Function Fendatra_ReducaoZ(ByVal ativarHorarioVerao As Boolean) As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim retorno As Integer
            Dim horarioVerao As Integer = 0

            retorno = Me.Fendatra_ReducaoZ()

            If (retorno = 0) Then
                ' Worked values: retorno 0 plus (0 + 2) gives 2 on configuration success; 0 plus
                ' (1 + 2) gives 3 on failure.
                horarioVerao += IIf(Me.Fendatra_ConfigurarHorarioVerao(ativarHorarioVerao), 0, 1) + 2
            End If

            Return retorno + horarioVerao
        End Function

        ''' <summary>
        ''' Returns the raw DLL code, not the code mapped by Fendatra_TrataRetorno.
        ''' </summary>
        Protected Overrides Function ImprimirTexto(ByVal texto As String) As Integer
            ' Sends the text as one managerial report command.
            Return ECF_RelatorioGerencial(texto)
        End Function

        ''' <summary>
        ''' Configures the bar code and then prints the code as CODE39; only the print call's raw
        ''' code is returned, while the configuration result is only logged.
        ''' </summary>
        Protected Overrides Function ImprimirCodigoBarras(ByVal codigo As String) As Integer
            Dim ret As Integer = 0

            ' The literals map, in order, to the declared parameters Altura, Largura,
            ' PosicaoCaracteres, Fonte and Margem.
            ret = ECF_ConfiguraCodigoBarrasMFD(60, 0, 2, 0, 5)

            gravaLog("ECF_ConfiguraCodigoBarrasMFD", "60, 0, 2, 0, 5", ret.ToString(), String.Empty, Me.gravaLogI, LogType.Information)

            ' The code is upper-cased before printing, and the same upper-cased text is logged.
            ret = ECF_CodigoBarrasCODE39MFD(UCase(codigo))

            gravaLog("ECF_CodigoBarrasCODE39MFD", UCase(codigo), ret.ToString(), String.Empty, Me.gravaLogI, LogType.Information)

            Return ret
        End Function

        ''' <summary>
        ''' Builds a ";"-separated record of the last Z reduction. Each printer read is checked in
        ''' turn, and the first failure returns an "[ERRO] …" text instead of "", so callers must
        ''' check for that prefix. The comma-separated reduction data supplies CRO (field 1), CRZ
        ''' (field 2), the 16 totalizers of 14 characters in field 16, the rate codes in field 35
        ''' and other totals in fields 15 and 17 to 28; the ISS index list decides which totalizers
        ''' count as ISS and which as ICMS.
        ''' </summary>
        Function Fendatra_DadosUltimaReducao(ByVal StrCaminhoArquivo As String) As String Implements IImpressora.Fendatra_DadosUltimaReducao
            Dim stRetorno As String
            Dim stNumeroECF As String
            Dim stNumeroSerie As String
            Dim stCRZ As String
            Dim stCRO As String
            Dim sbHora As New StringBuilder(6)
            Dim sbData As New StringBuilder(6)
            Dim sbDataMovimento As New StringBuilder(6)
            Dim sbCOOInicial As New StringBuilder(6)
            Dim sbCOOFinal As New StringBuilder(6)
            ' Large enough for the whole comma-separated reduction record that the code later
            ' indexes up to field 35.
            Dim sbDados As New StringBuilder(1278)
            Dim arrDados() As String
            Dim vl_ICMS As Decimal = 0
            Dim vl_ISSQN As Decimal = 0
            Dim vl_vendaBruta As Decimal = 0
            Dim dadosTotalizadoresFiscais As String
            Dim sbAliquotasIss As New StringBuilder(BUFFERMIN)
            Dim aliquotasIss() As String
            Dim i As Integer = 1
            Dim j As Integer = 1
            Dim ret As Integer

            ret = ECF_DadosUltimaReducaoMFD(sbDados)
            gravaLog("ECF_DadosUltimaReducaoMFD", "[" & sbDados.ToString & "]", _
             ret.ToString, _
             "Requisita dados da Redução Z da impressora", _gravaLog, LogType.Information)
            If (ret <> 1) Then
                Return "[ERRO] Não foi possível requisitar os dados da Redução Z da impressora"
            End If

            ' Field positions are fixed from here on, so the record must have at least 36 fields
            ' for the indexing below.
            arrDados = Split(sbDados.ToString(), ",")

            stCRO = arrDados(1)
            stCRZ = arrDados(2)
            ' The ECF number is read only after the reduction data came back, and an empty result
            ' stops the method.
            stNumeroECF = Fendatra_NumeroECF()
            gravaLog("Fendatra_NumeroECF", _
                     "-", stNumeroECF.ToString, _
                     "Verificando número ECF", _gravaLog, LogType.Information)

            If stNumeroECF = "" Then
                Return "[ERRO] Não foi possível verificar o número de ECF da impressora"
            End If
            stNumeroSerie = Fendatra_NumeroSerieImpressora()
            gravaLog("Fendatra_NumeroSerieImpressora", _
                      "-", stNumeroSerie.ToString, _
                      "Verificando número de série da impressora", _gravaLog, LogType.Information)
            If stNumeroSerie = "" Then
                Return "[ERRO] Não foi possível verificar o número de série da impressora"
            End If
            ' Date and time each come back as text of up to six characters, later split into parts
            ' with Mid.
            ret = ECF_DataHoraReducao(sbData, sbHora)
            gravaLog("ECF_DataHoraReducao", "[" & sbData.ToString & "], " & _
                     "[" & sbHora.ToString & "]", _
                     ret.ToString, _
                     "Requisitando a data e a hora da última Redução Z", _gravaLog, LogType.Information)
            If (ret <> 1) Then
                Return "[ERRO] Não foi possível requisitar a data e hora da última Redução Z"
            End If
            ret = ECF_DataMovimentoUltimaReducaoMFD(sbDataMovimento)
            gravaLog("ECF_DataMovimentoUltimaReducaoMFD", "[" & sbDataMovimento.ToString & "]", _
                     ret.ToString, _
                     "Requisitando a data do movimento da última Redução Z", _gravaLog, LogType.Information)
            If (ret <> 1) Then
                Return "[ERRO] Não foi possível requisitar a data do movimento da última Redução Z"
            End If
            ret = ECF_InicioFimCOOsMFD(sbCOOInicial, sbCOOFinal)
            gravaLog("ECF_InicioFimCOOsMFD", "[" & sbCOOInicial.ToString & "], " & _
                     "[" & sbCOOFinal.ToString & "]", _
                     ret.ToString, _
                     "Requisitando o COO inicial e final da última Redução Z", _gravaLog, LogType.Information)
            If (ret <> 1) Then
                Return "[ERRO] Não foi possível requisitar o COO Inicial e Final."
            End If

            ' Carrega as alíquotas ISS cadastradas no ECF.
            ret = ECF_VerificaIndiceAliquotasIss(sbAliquotasIss)
            gravaLog("ECF_VerificaIndiceAliquotasIss", "[" & sbAliquotasIss.ToString & "]", ret.ToString, "-", _gravaLog, LogType.Information)
            If (ret <> 1) Then
                Return "[ERRO] Não foi possível carregar as alíquotas ISS cadastradas no ECF."
            End If

            ' Recebe um array com total de 32 valores inteiros (valores no buffer
            ' considerando 32 alíquotas)
            aliquotasIss = Split(sbAliquotasIss.ToString(), ",")

            '   ICMS
            vl_ICMS = 0
            ' vl_ICMS ends up as fields 17 + 18 + 19 plus every totalizer whose index is
            ' not in the ISS list. Values are parsed as integers in printer units; they are never
            ' divided. For example, "00000000012345" adds 12345.
            vl_ICMS = vl_ICMS + Decimal.Parse(arrDados(17))
            vl_ICMS = vl_ICMS + Decimal.Parse(arrDados(18))
            vl_ICMS = vl_ICMS + Decimal.Parse(arrDados(19))
            dadosTotalizadoresFiscais = arrDados(16)

            i = 1
            j = 1
            ' i runs 1, 15, 29, …, 211, which is 16 passes, one per 14-character totalizer, with j
            ' as the matching 1-based index. Example: with ISS indexes "03" and "07", totalizers 3
            ' and 7 are skipped here and the other 14 are added to ICMS.
            While (i < (32 * 7))
                ' A condição "IndexOf(aliquotasIss, CStr(j)) = -1" significa que se não encontrar
                ' a alíquota sendo verificada na lista de alíquotas de ISS, então é considerado
                ' como alíquota de ICMS, precisando ter o valor da mesma acumulada no Grande Total.
                ' Essa separação é necessária pois o retorno dos valores para alíquotas ICMS e ISS
                ' são obtidos separadamente (valores para alíquoras ICMS em uma posição na string
                ' que vem da impressora, equanto os de ISS vem em outra).
                If System.Array.IndexOf(aliquotasIss, j.ToString().PadLeft(2, "0"c)) = -1 Then
                    ' Mid is 1-based, so i = 15 reads characters 15 to 28, the second totalizer.
                    vl_ICMS = vl_ICMS + Decimal.Parse(Mid(dadosTotalizadoresFiscais, i, 14))
                End If
                i = i + 14
                j = j + 1
            End While

            '   ISSQN
            vl_ISSQN = 0
            ' vl_ISSQN ends up as fields 20 + 21 + 22 plus every totalizer whose index is in the
            ' ISS list. This is the mirror image of the loop above.
            vl_ISSQN = vl_ISSQN + Decimal.Parse(arrDados(20))
            vl_ISSQN = vl_ISSQN + Decimal.Parse(arrDados(21))
            vl_ISSQN = vl_ISSQN + Decimal.Parse(arrDados(22))
            i = 1
            j = 1
            ' Same 16 passes as the ICMS loop, adding only totalizers whose two-digit index is in
            ' the ISS list, so every totalizer lands in exactly one of the two totals.
            While (i < (32 * 7))
                ' A condição "Not IndexOf(aliquotasIss, CStr(j)) Then" significa que se for encontrado
                ' o valor da alíquota que está sendo verificada na lista de alíquotas de ISS, então vai
                ' ser considerado como um valor de ISSQN e precisa ter o seu total acumulado em vl_ISSQN.
                If Not (System.Array.IndexOf(aliquotasIss, j.ToString().PadLeft(2, "0"c)) = -1) Then
                    vl_ISSQN = vl_ISSQN + Decimal.Parse(Mid(dadosTotalizadoresFiscais, i, 14))
                End If
                i = i + 14
                j = j + 1
            End While

            '   VENDA BRUTA
            vl_vendaBruta = 0
            ' vl_vendaBruta is the sum of both totals above plus fields 23, 24, 27 and 28. It is
            ' written in the output slot commented as gross sales (VENDA BRUTA).
            vl_vendaBruta = vl_vendaBruta + vl_ICMS
            vl_vendaBruta = vl_vendaBruta + vl_ISSQN
            vl_vendaBruta = vl_vendaBruta + Decimal.Parse(arrDados(27))
            vl_vendaBruta = vl_vendaBruta + Decimal.Parse(arrDados(28))
            vl_vendaBruta = vl_vendaBruta + Decimal.Parse(arrDados(23))
            vl_vendaBruta = vl_vendaBruta + Decimal.Parse(arrDados(24))

            ' String de retorno
            '   Data Hora
            stRetorno = ""
            ' The first four characters are kept and "20" is inserted before the last two, so a
            ' six-character value AABBCC becomes AABB20CC; the time follows after ":".
            stRetorno = stRetorno & Mid(sbData.ToString, 1, 4) & "20" & Mid(sbData.ToString, 5, 2) & ":"
            stRetorno = stRetorno & Mid(sbHora.ToString, 1, 6) & ";"
            '   Data Movimento
            stRetorno = stRetorno & Mid(sbDataMovimento.ToString, 1, 4) & "20" & Mid(sbDataMovimento.ToString, 5, 2) & ";"
            '   ECF
            stRetorno = stRetorno & stNumeroECF & ";"
            '   Numero serie
            stRetorno = stRetorno & stNumeroSerie & ";"
            '   CRO
            stRetorno = stRetorno & stCRO & ";"
            '   CRZ
            stRetorno = stRetorno & stCRZ & ";"
            '   COOI
            stRetorno = stRetorno & sbCOOInicial.ToString & ";"
            '   COOF
            stRetorno = stRetorno & sbCOOFinal.ToString & ";"
            ' From here the output order is: field 15, vl_vendaBruta, 27, 23, vl_ISSQN, 28, 24,
            ' vl_ICMS, 25, 26. After those come the ICMS list and then the ISS list.
            stRetorno = stRetorno & arrDados(15) & ";"
            '   VENDA BRUTA = GT + ICMS+ ISSQN
            stRetorno = stRetorno & vl_vendaBruta.ToString & ";"
            stRetorno = stRetorno & arrDados(27) & ";"
            stRetorno = stRetorno & arrDados(23) & ";"
            stRetorno = stRetorno & vl_ISSQN.ToString & ";"
            stRetorno = stRetorno & arrDados(28) & ";"
            stRetorno = stRetorno & arrDados(24) & ";"
            stRetorno = stRetorno & vl_ICMS.ToString & ";"
            stRetorno = stRetorno & arrDados(25) & ";"
            stRetorno = stRetorno & arrDados(26) & ";"

            '   ICMS
            Dim ePrimeiro As Boolean = True
            i = 1
            Dim posAliq = 1
            j = 1
            ' i steps by 4 through the four-character rate codes of field 35 while posAliq steps
            ' by 14 through the totalizers, so pass j pairs code j with totalizer j; i < 64 gives
            ' 16 passes. Only non-zero totalizers outside the ISS list are written, as
            ' "code:value" joined by "|", e.g. "1800:00000000012345".
            While (i < (4 * 16))
                If (Decimal.Parse(Mid(dadosTotalizadoresFiscais, posAliq, 14)) <> 0) _
                    And System.Array.IndexOf(aliquotasIss, j.ToString().PadLeft(2, "0"c)) = -1 Then
                    If Not ePrimeiro Then stRetorno = stRetorno & "|"
                    stRetorno = stRetorno & Mid(arrDados(35), i, 4) & ":" & Mid(dadosTotalizadoresFiscais, posAliq, 14)
                    ePrimeiro = False
                End If
                i = i + 4
                posAliq = posAliq + 14
                j = j + 1
            End While
            If ePrimeiro Then
                stRetorno = stRetorno & "I:" & arrDados(17)
            Else
                stRetorno = stRetorno & "|I:" & arrDados(17)
            End If

            stRetorno = stRetorno & "|F:" & arrDados(19)
            stRetorno = stRetorno & "|N:" & arrDados(18)
            stRetorno = stRetorno & ";"

            '   ISSQN
            ePrimeiro = True
            i = 1
            posAliq = 1
            j = 1
            ' Mirror of the ICMS list: non-zero totalizers whose index is in the ISS list,
            ' followed by I, F and N from fields 20, 22 and 21. This last list ends without a
            ' trailing ";".
            While (i < (4 * 16))
                ' "IndexOf(aliquotasIss, CStr(j)) <> -1" significa que para alíquotas existentes nos índices
                ' de ISS, as mesmas vem no CRZ.
                If Not (Decimal.Parse(Mid(dadosTotalizadoresFiscais, posAliq, 14)) = 0) _
                And Not (System.Array.IndexOf(aliquotasIss, j.ToString().PadLeft(2, "0"c)) = -1) Then
                    If Not ePrimeiro Then stRetorno = stRetorno & "|"
                    ' Grava as alíquotas de ISS.
                    stRetorno = stRetorno & Mid(arrDados(35), i, 4) & ":" & Mid(dadosTotalizadoresFiscais, posAliq, 14)
                    ePrimeiro = False
                End If
                i = i + 4
                posAliq = posAliq + 14
                j = j + 1
            End While

            If ePrimeiro Then
                stRetorno = stRetorno & "I:" & arrDados(20)
            Else
                stRetorno = stRetorno & "|I:" & arrDados(20)
            End If
            stRetorno = stRetorno & "|F:" & arrDados(22)
            stRetorno = stRetorno & "|N:" & arrDados(21)

            ' Assigning to the function name sets the return value.
            Fendatra_DadosUltimaReducao = stRetorno


        End Function


        ''' <summary>
        ''' Returns 0 when the printer reports an open receipt ("1"), 1 for any other answer and 2
        ''' when the status call fails.
        ''' </summary>
        Function Fendatra_CupomFiscalAberto() As Integer Implements IImpressora.Fendatra_CupomFiscalAberto

            ' Capacity and maximum capacity are both 1, so only the first character of the answer
            ' is kept.
            Dim s As New StringBuilder(1, 1)
            Dim r As Integer

            r = ECF_StatusCupomFiscal(s)
            gravaLog("ECF_StatusCupomFiscal", "-", "[" & s.ToString & "]", "-", _gravaLog, LogType.Information)

            If r <> 1 Then Return 2

            If s.ToString = "1" Then
                Return 0
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Returns the six-character date and the six-character time joined by "###", or "" when
        ''' the read fails; logging only happens on success. Substring(0, 6) requires the DLL to
        ''' fill at least six characters in each buffer.
        ''' </summary>
        Function Fendatra_DataHora() As String Implements IImpressora.Fendatra_DataHora

            Dim ret As Integer
            Dim data As New StringBuilder(6)
            Dim hora As New StringBuilder(6)

            ret = ECF_DataHoraImpressora(data, hora)
            If ret <> 1 Then
                Return ""
            End If

            gravaLog("ECF_DataHoraImpressora", "[" & data.ToString & "], " & _
                     "[" & hora.ToString & "]", _
                    ret.ToString, _
                    "-", _gravaLog, LogType.Information)

            Return data.ToString.Substring(0, 6) & "###" & hora.ToString.Substring(0, 6)
        End Function

        ''' <summary>
        ''' Returns 0 when the first status bit (key 0 in DescricaoSt1St2) is set, 1 when it is
        ''' clear and 2 when the status read failed, which shows up as text whose length is not 16.
        ''' </summary>
        Function Fendatra_FimDePapel() As Integer Implements IImpressora.Fendatra_FimDePapel
            Dim st As String = VerificaRetornoImpressora()

            gravaLog("VerificaRetornoImpressora", "-", st, "-", _gravaLog, LogType.Information)

            If st.Length = 16 Then
                If Mid(st, 1, 1) = "1" Then
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 2
            End If
        End Function

        ''' <summary>
        ''' Has only two results: 0 when the second status bit is set and 1 otherwise, so a failed
        ''' status read returns the same 1 as a printer with enough paper.
        ''' </summary>
        Function Fendatra_PoucoPapel() As Integer Implements IImpressora.Fendatra_PoucoPapel
            Dim st As String = VerificaRetornoImpressora()

            gravaLog("VerificaRetornoImpressora", "-", st, "-", _gravaLog, LogType.Information)

            If st.Length = 16 AndAlso Mid(st, 2, 1) = "1" Then
                Return 0
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Returns 0 when the fifth fiscal flag character is "1", 1 when it is "0" and 2 when the
        ''' flags read failed and the text is not eight characters long.
        ''' </summary>
        Function Fendatra_ImpressoraBloqueada() As Integer Implements IImpressora.Fendatra_ImpressoraBloqueada
            Dim st As String

            st = VerificaFlagsFiscais()
            gravaLog("VerificaFlagsFiscais", "-", st, "-", _gravaLog, LogType.Information)
            If st.Length = 8 Then
                If Mid(st, 5, 1) = "1" Then
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 2
            End If
        End Function

        Function Fendatra_LeituraXPendente() As Integer Implements IImpressora.Fendatra_LeituraXPendente
            'descartado para este. Retorna ok fixo
            Return 1
        End Function

        ''' <summary>
        ''' Makes up to five reads with no delay between them and returns the first successful,
        ''' non-zero COO padded by strZero to six characters and trimmed; after five misses it
        ''' returns "". Integer.Parse throws if a successful read leaves non-numeric text.
        ''' </summary>
        Function Fendatra_NumeroCupomFiscal() As String Implements IImpressora.Fendatra_NumeroCupomFiscal
            Dim ret As Integer
            Dim contaTentativas As Integer = 0

            Do
                contaTentativas = contaTentativas + 1
                Dim sbCoo As New StringBuilder(6)
                ret = ECF_NumeroCupom(sbCoo)
                gravaLog("ECF_NumeroCupom", "[" & sbCoo.ToString & "]", _
                     ret.ToString, _
                     "-", _gravaLog, LogType.Information)
                If ret = 1 Then
                    ' A zero COO counts as a miss and triggers another attempt.
                    If Integer.Parse(sbCoo.ToString) <> 0 Then
                        Return strZero(sbCoo.ToString, 6).Trim
                    End If
                End If

                ' Se não está imprimindo, é inútil continuar tentando ler o COO
                If contaTentativas >= 5 Then
                    Return ""
                End If
            Loop

        End Function

        ''' <summary>
        ''' Returns the ECF number padded by strZero to four characters, or "" when the read fails.
        ''' </summary>
        Function Fendatra_NumeroECF() As String Implements IImpressora.Fendatra_NumeroECF
            Dim ret As Integer

            Dim sbCaixa As New StringBuilder(4)

            ret = ECF_NumeroCaixa(sbCaixa)
            gravaLog("ECF_NumeroCaixa", "[" & sbCaixa.ToString & "]", _
                     ret.ToString, _
                     "-", _gravaLog, LogType.Information)
            If ret = 1 Then
                Return strZero(sbCaixa.ToString, 4)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Tries the serial number up to five times, sleeping 500 ms after each failed attempt,
        ''' including the fifth, so a printer that never answers blocks for about 2.5 seconds before
        ''' "" is returned. On success the text is cut to at most 20 characters.
        ''' </summary>
        Function Fendatra_NumeroSerieImpressora() As String Implements IImpressora.Fendatra_NumeroSerieImpressora
            Dim ret As Integer
            Dim stNumeroSerieAux As String
            Dim cont As Integer = 0
            Dim nss As New StringBuilder(20)

            'O método para a leitura do número de ECF, dá mensagem de erro algumas 
            'vezes, pois precisa de um tempo de transição entre uma requisição e
            'outra

            Do
                ret = ECF_NumeroSerieMFD(nss)

                gravaLog("ECF_NumeroSerieMFD", "[" & nss.ToString & "]", _
                                                                       ret.ToString, _
                                                             "-", _gravaLog, LogType.Information)

                ' Waits only after a failure; the counter then decides whether the loop condition
                ' allows another attempt.
                If ret <> 1 Then Threading.Thread.Sleep(500)
                cont = cont + 1
            Loop While ret <> 1 And cont < 5

            If ret = 1 Then
                stNumeroSerieAux = nss.ToString
                If stNumeroSerieAux.Length > 20 Then
                    stNumeroSerieAux = stNumeroSerieAux.Substring(0, 20)
                End If
                Return stNumeroSerieAux
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Returns 0 when the printer reports a pending Z reduction ("1") and 1 otherwise; the
        ''' call's return code is ignored, so a failed read also gives 1.
        ''' </summary>
        Function Fendatra_ReducaoZPendente() As Integer Implements IImpressora.Fendatra_ReducaoZPendente
            Dim res As New StringBuilder(2)


            ECF_VerificaZPendente(res)
            gravaLog("ECF_VerificaZPendente", "[" & res.ToString & "]", _
                     "-", _
                     "-", _gravaLog, LogType.Information)
            If res.ToString = "1" Then
                Return 0
            Else
                Return 1
            End If
        End Function


        ''' <summary>
        ''' Returns the intervention counter through the StringBuilder overload of
        ''' ECF_NumeroIntervencoes, padded by strZero to four characters, or "" on failure.
        ''' </summary>
        Function Fendatra_Reinicio() As String Implements IImpressora.Fendatra_Reinicio
            Dim ret As Integer

            Dim sbNumeroIntervencoes As New StringBuilder(4)

            ret = ECF_NumeroIntervencoes(sbNumeroIntervencoes)
            gravaLog("ECF_NumeroIntervencoes", "[" & sbNumeroIntervencoes.ToString & "]", _
                     ret.ToString, _
                     "-", _gravaLog, LogType.Information)
            If ret = 1 Then
                Return strZero(sbNumeroIntervencoes.ToString, 4)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Converts the raw subtotal from hundredths to a decimal number and forces "." as the
        ''' separator: "00000000012345" becomes 123.45, which the current culture may render as
        ''' "123,45" and the Replace turns into "123.45". Fendatra_FechaCupom passes this text to
        ''' ValorFormasPagamentoFechaCupom; "" is returned when the read fails.
        ''' </summary>
        Function Fendatra_SubTotal() As String Implements IImpressora.Fendatra_SubTotal
            Dim ret As Integer
            Dim stSubTotal As New StringBuilder(14)

            ret = ECF_SubTotal(stSubTotal)
            If ret = 1 Then
                gravaLog("ECF_SubTotal", "[" & stSubTotal.ToString & "]", _
                    "1", _
                    "-", _gravaLog, LogType.Information)
                Return (CDbl(stSubTotal.ToString) / 100.0).ToString.Replace(",", ".")
            Else
                Return ""
            End If
        End Function

        Function Fendatra_GrandeTotal() As String Implements IImpressora.Fendatra_GrandeTotal

            ' Eighteen spaces give the DLL room to write the total; since the return code is
            ' ignored, a call that writes nothing yields "" after Trim.
            Dim grandeTotal As String = Space(18)
            ECF_GrandeTotal(grandeTotal)
            gravaLog("ECF_GrandeTotal", "[" & grandeTotal & "]", _
                     "-", _
                     "-", _gravaLog, LogType.Information)
            Return grandeTotal.Trim

        End Function

        ''' <summary>
        ''' Reads one named counter into a six-character buffer and returns it trimmed. "CRZ",
        ''' "CRO", "CDC" and "NFC" keep only the first four characters of the buffer; the other
        ''' counters keep all six. Any other name throws ArgumentException, and DLL return codes are
        ''' not checked.
        ''' </summary>
        Function Fendatra_ObterContador(ByVal contador As String) As String Implements IImpressora.Fendatra_ObterContador

            Dim res As String = Space(6)

            Select Case contador
                Case "COO"
                    ECF_RetornaCOO(res)
                    gravaLog("ECF_RetornaCOO", "[" & res & "]", _
                             "-", _
                             "-", _gravaLog, LogType.Information)
                Case "CRZ"
                    ECF_NumeroReducoes(res)
                    gravaLog("ECF_NumeroReducoes", "[" & res & "]", _
                             "-", _
                             "-", _gravaLog, LogType.Information)
                    res = res.Substring(0, 4)
                Case "CRO"
                    ' Uses the String overload of ECF_NumeroIntervencoes, unlike
                    ' Fendatra_Reinicio, which uses the StringBuilder form.
                    ECF_NumeroIntervencoes(res)
                    gravaLog("ECF_NumeroIntervencoes", "[" & res & "]", _
                             "-", _
                             "-", _gravaLog, LogType.Information)
                    res = res.Substring(0, 4)
                Case "GNF"
                    ECF_NumeroOperacoesNaoFiscais(res)
                    gravaLog("ECF_NumeroOperacoesNaoFiscais", "[" & res & "]", _
                             "-", _
                             "-", _gravaLog, LogType.Information)
                Case "CDC"
                    ECF_ContadorComprovantesCreditoMFD(res)
                    gravaLog("ECF_ContadorComprovantesCreditoMFD", "[" & res & "]", _
                             "-", _
                             "-", _gravaLog, LogType.Information)
                    res = res.Substring(0, 4)
                Case "NFC"
                    ECF_ContadorOperacoesNaoFiscaisCanceladasMFD(res)
                    gravaLog("ECF_ContadorOperacoesNaoFiscaisCanceladasMFD", _
                             "[" & res & "]", _
                             "-", _
                             "-", _gravaLog, LogType.Information)
                    res = res.Substring(0, 4)
                Case "GRG"
                    ECF_ContadorRelatoriosGerenciaisMFD(res)
                    gravaLog("ECF_ContadorRelatoriosGerenciaisMFD", _
                             "[" & res & "]", _
                             "-", _
                             "-", _gravaLog, LogType.Information)
                Case "CCF"
                    ECF_ContadorCupomFiscalMFD(res)
                    gravaLog("ECF_ContadorCupomFiscalMFD", _
                             "[" & res & "]", _
                             "-", _
                             "-", _gravaLog, LogType.Information)
                Case Else
                    Throw New ArgumentException("O contador especificado não é válido.")
            End Select

            Return res.Trim()
        End Function

        ''' <summary>
        ''' Inserts a comma before the last two digits of the trimmed gross sales text: "123456"
        ''' becomes "1234,56". "0" and any text shorter than three characters, such as "45", return
        ''' "".
        ''' </summary>
        Function Fendatra_VendaBruta() As String Implements IImpressora.Fendatra_VendaBruta

            Dim stVendaBruta As String = Space(18)
            ECF_VendaBruta(stVendaBruta)
            gravaLog("ECF_VendaBruta", "[" & stVendaBruta.ToString & "]", _
                     "-", _
                     "-", _gravaLog, LogType.Information)
            Dim s As String = stVendaBruta.Trim
            If s <> "0" And s.Length >= 3 Then
                Return s.Substring(0, s.Length - 2) & "," & s.Substring(s.Length - 2, 2)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Returns "A" only when the call succeeds and the flag is "0"; every other case, including
        ''' a failed call, returns "T". Fendatra_IniciaComunicacao stores the result in
        ''' _arredondamento.
        ''' </summary>
        Function Fendatra_VerificaTruncamento() As String Implements IImpressora.Fendatra_VerificaTruncamento
            Dim ret As Integer
            Dim flagTrunc As New StringBuilder(1)

            ' Verifica se existe truncamento
            ret = ECF_VerificaTruncamento(flagTrunc)
            gravaLog("ECF_VerificaTruncamento", "[" & flagTrunc.ToString & "]", _
                 ret.ToString, _
                 "-", _gravaLog, LogType.Information)

            If (ret = 1) AndAlso (flagTrunc.ToString.Trim() = "0") Then
                Return "A"
            Else
                Return "T"
            End If
        End Function

        ''' <summary>
        ''' Sends "1" to turn daylight saving time on and "0" to turn it off, and returns True only
        ''' when the DLL answers 1; Fendatra_ReducaoZ(Boolean) turns that result into its 2 or 3
        ''' code.
        ''' </summary>
        Function Fendatra_ConfigurarHorarioVerao(ByVal ativar As Boolean) As Boolean Implements IImpressora.Fendatra_ConfigurarHorarioVerao
            Dim ret As Integer
            Dim val As String

            If (ativar = True) Then
                val = "1"
                ' Ativar o uso de horário de verão.
                ret = ECF_CfgHorarioVerao(val)
            Else
                val = "0"
                ' Desativar o uso de horário de verão.
                ret = ECF_CfgHorarioVerao(val)
            End If

            gravaLog("ECF_CfgHorarioVerao", "[" & ativar & "]", _
                     ret.ToString, _
                     "-", _gravaLog, LogType.Information)
            If ret = 1 Then
                Return True
            Else
                Return False
            End If
        End Function

        Function Fendatra_HorarioVerao() As Boolean Implements IImpressora.Fendatra_HorarioVerao
            Dim ret As Integer
            Dim verao As New StringBuilder(2)

            ret = ECF_VerificaHorarioVerao(verao)
            ' An Integer used as a condition is True for any non-zero value, so any non-zero
            ' return code leads to reading the buffer, which must then hold "1".
            If ret Then
                Return verao.ToString.Trim.Equals("1")
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Reads the free percentage as text into six spaces, removes "%" and parses the rest with
        ''' the current culture; surrounding spaces are accepted, so "  42%" gives 42. A failed
        ''' parse, or a failed call that leaves only spaces, returns 0.
        ''' </summary>
        Function FendatraRecuperarPercentualMemoriaFiscalDisponivel() As Decimal Implements IImpressora.FendatraRecuperarPercentualMemoriaFiscalDisponivel
            Dim percentualLivre As Decimal = 0

            ' "  0%"
            Dim resultado As String = Space(6)
            Dim ret As Integer = ECF_PercentualLivreMFD(resultado)
            ' "0"
            resultado = resultado.Replace("%", "")
            Decimal.TryParse(resultado.ToString(), percentualLivre)


            Return percentualLivre
        End Function

        ''' <summary>
        ''' Issues a non-fiscal receipt with no link to a fiscal one. All non-negative values are
        ''' summed and recorded as one entry under totalizador. Closing starts with a D/$/0,00
        ''' adjustment, then the payments are sent from the first non-negative index onward,
        ''' skipping zero and negative values. Each step runs only if the previous one returned 1. If no value
        ''' is non-negative, retorno stays 0 and the mapped result is 1 (failure).
        ''' </summary>
        Function Fendatra_CupomNaoFiscalNaoVinculado(ByVal totalizador As String, _
                                                     ByVal valor As String, _
                                                     ByVal FormaPagamento As String, _
                                                     ByVal IndiceVinculado As String, _
                                                     ByVal TextoLivre As String _
                                                     ) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalNaoVinculado

            Dim formas() As String = FormaPagamento.Replace("###", Chr(27)).Split(Chr(27))
            Dim valores() As String = valor.Replace("###", Chr(27)).Split(Chr(27))
            Dim indiceUmValorMaiorDeZero As Integer = -1
            Dim i As Integer
            Dim valorTotalNaoFiscal As Double = 0
            Dim retorno As Integer

            ' Every non-negative value is added to the total and rewritten as two-decimal text
            ' with '.' removed; "10###-1###5" gives a total of 15, starting index 0, and payments
            ' of 10 and 5, while the "-1" keeps its original text and is later skipped because it
            ' is not positive.
            For i = 0 To valores.Length - 1
                If (CDbl(valores(i)) >= 0) Then
                    valorTotalNaoFiscal += CDbl(valores(i).Replace(".", ","))
                    valores(i) = FormatNumber(CDbl(valores(i).Replace(".", ",")), 2).Replace(".", "")
                    If indiceUmValorMaiorDeZero = -1 Then
                        indiceUmValorMaiorDeZero = i
                    End If
                End If
            Next


            If (indiceUmValorMaiorDeZero >= 0) Then

                TextoLivre = TextoLivre.Replace("<br>", "<BR>")
                TextoLivre = TextoLivre.Replace("<BR>", vbNewLine)

                ' Limita o tamanho do texto livre
                If TextoLivre.Length > 490 Then
                    TextoLivre = TextoLivre.Substring(0, 490)
                End If

                Dim tipoDocumentoCNF As String = ""
                Dim nomeDocumentoCNF As String = ""

                ' Abrindo um recebimento não fiscal sem vínculo
                retorno = ECF_AbreRecebimentoNaoFiscalMFD(tipoDocumentoCNF, nomeDocumentoCNF, "")
                gravaLog("ECF_AbreRecebimentoNaoFiscalMFD", "[], [], []", _
                    retorno.ToString, _
                    "Retorno da impressora; Abrindo cupom não fiscal;", _
                    _gravaLog, LogType.Information)


                If (retorno = 1) Then

                    Dim valorTotalNaoFiscalSW As String
                    ' The single recorded amount is the sum of all non-negative values, formatted
                    ' the same way as each payment.
                    valorTotalNaoFiscalSW = FormatNumber(valorTotalNaoFiscal, 2).Replace(".", "")

                    ' Direciona o cupom fiscal aberto para a função de totalização.
                    retorno = ECF_EfetuaRecebimentoNaoFiscalMFD(totalizador, valorTotalNaoFiscalSW)
                    gravaLog("ECF_EfetuaRecebimentoNaoFiscalMFD", "[" & totalizador & "], " & _
                                                            "[" & FormatNumber(valorTotalNaoFiscal, 2).Replace(".", "") & "]", _
                         retorno.ToString, "Retorno da impressora.", _
                          _gravaLog, LogType.Information)

                    If (retorno = 1) Then

                        Dim tipoAcrescimoDescontoSW As String = "D"
                        Dim acrescimoDescontoSW As String = "$"
                        Dim descricao As String = "0,00"
                        Dim informado As String = "0,00"

                        ' Closing always starts with a discount of 0,00 given as a value, so no
                        ' adjustment is applied to the receipt.
                        retorno = ECF_IniciaFechamentoRecebimentoNaoFiscalMFD(tipoAcrescimoDescontoSW, acrescimoDescontoSW, descricao, informado)
                        gravaLog("ECF_IniciaFechamentoRecebimentoNaoFiscalMFD", "[D], [$], [0,00], [0,00]", _
                                 retorno.ToString, "Retorno da impressora.", _
                                  _gravaLog, LogType.Information)
                        For i = indiceUmValorMaiorDeZero To formas.Length - 1
                            ' Only positive payments are sent; after any call returns something
                            ' other than 1 the loop ends and the receipt is left open.
                            If (retorno = 1) AndAlso (CDbl(valores(i)) > 0) Then

                                retorno = ECF_EfetuaFormaPagamentoMFD(formas(i), valores(i), "", "")
                                gravaLog("ECF_EfetuaFormaPagamentoMFD", "[" & formas(i) & "], " & _
                                                "[" & valores(i) & "], " & _
                                                "[], " & _
                                                "[]", _
                                                          retorno.ToString, "Retorno da impressora.", _
                                                           _gravaLog, LogType.Information)
                            ElseIf (retorno <> 1) Then
                                Exit For
                            End If
                        Next

                        ' Após tudo feito, termina o cupom.
                        If (retorno = 1) Then
                            ' Closes with the free text only when every previous step returned 1.
                            retorno = ECF_FechaRecebimentoNaoFiscalMFD(TextoLivre)
                            gravaLog("ECF_FechaRecebimentoNaoFiscalMFD", "[" & TextoLivre & "]", retorno.ToString, "Retorno da impressora.", _gravaLog, LogType.Information)
                        End If
                    End If

                End If

            End If

            ' retorno holds the result of the last step attempted, so the mapped code reflects
            ' where the sequence stopped.
            Return Fendatra_TrataRetorno(retorno)
        End Function

        ''' <summary>
        ''' Sends a cash withdrawal for a positive value and returns the mapped code; for zero or a
        ''' negative value no command is sent and the raw 1 is returned.
        ''' </summary>
        Function Fendatra_Sangria(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Sangria
            Dim fRetorno As Integer

            ' Não executa o comando de pagamento caso o valor for igual a zero.
            If (CDbl(valor) > 0) Then
                ' Realiza a sangria de um cupom não fiscal
                valor = valor.Replace(".", ",")
                ' The value is converted to comma decimals and formatted to two places: "50.5"
                ' becomes "50,50" in a comma-decimal culture.
                Dim valorSangriaSW As String = FormatNumber(CDbl(valor), 2)
                fRetorno = ECF_Sangria(valorSangriaSW)
                gravaLog("ECF_Sangria", "[" & FormatNumber(CDbl(valor), 2) & "]", _
                         fRetorno.ToString, _
                         "-", _gravaLog, LogType.Information)

                Return Fendatra_TrataRetorno(fRetorno)
            End If

            Return 1 ' Finge um sucesso
        End Function

        ''' <summary>
        ''' Same flow as Fendatra_Sangria for a cash supply, with the payment method sent empty;
        ''' this method writes no log entry.
        ''' </summary>
        Function Fendatra_Suprimento(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Suprimento
            Dim fRetorno As Integer

            ' Não executa o comando de pagamento caso o valor for igual a zero.
            If (CDbl(valor) > 0) Then
                ' Realiza um suprimento de um cupom não fiscal
                valor = valor.Replace(".", ",")
                Dim valorSuprimentoSW As String = FormatNumber(CDbl(valor), 2)
                Dim formaPagamento As String = ""
                fRetorno = ECF_Suprimento(valorSuprimentoSW, formaPagamento)

                Return Fendatra_TrataRetorno(fRetorno)
            End If

            Return 1 ' Finje um sucesso
        End Function


        ''' <summary>
        ''' Tries to open the drawer up to ten times, waiting 500 ms after each failure, including
        ''' the last, so a drawer that never answers takes about five seconds; the last return code
        ''' is mapped.
        ''' </summary>
        Function Fendatra_AbreGaveta() As Integer Implements IImpressora.Fendatra_AbreGaveta
            Dim ret As Integer = 0

            For i As Integer = 0 To 9
                ret = ECF_AcionaGaveta()
                gravaLog("ECF_AcionaGaveta", "-", ret.ToString, "-", Me.gravaLogI, LogType.Information)
                If (ret = 1) Then
                    Exit For
                Else
                    Threading.Thread.Sleep(500)
                    Continue For
                End If
            Next

            Return Fendatra_TrataRetorno(ret)
        End Function

        Function Fendatra_Autenticacao() As Integer Implements IImpressora.Fendatra_Autenticacao
            ' Mapped like the other single-command methods: 0 on success.
            Return Fendatra_TrataRetorno(ECF_Autenticacao())
        End Function

        ''' <summary>
        ''' Trims the name and cuts it to 15 characters before programming it; "  Cartão de Crédito
        ''' Visa " is trimmed to 23 characters and sent as its first 15. An empty name sends nothing
        ''' and leaves ret at 0, which maps to 1 (failure).
        ''' </summary>
        Function Fendatra_CadastraFormaPagamento(ByVal FormaPagamento As String) As Integer Implements IImpressora.Fendatra_CadastraFormaPagamento
            Dim ret As Integer = 0

            ' As formas de pagamento não podem mais ter o mesmo nome.
            FormaPagamento = Trim(FormaPagamento)

            If (FormaPagamento <> "") Then
                If FormaPagamento.Length > 15 Then FormaPagamento = FormaPagamento.Substring(0, 15)
                ret = ECF_ProgramaFormasPagamento(FormaPagamento)
                gravaLog("ECF_ProgramaFormasPagamento", "[" & FormaPagamento & "]", _
                     ret.ToString, _
                     "-", _gravaLog, LogType.Information)
            End If

            Return Fendatra_TrataRetorno(ret)
        End Function

#End Region

#End Region

    End Class
End Namespace

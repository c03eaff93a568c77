' Declares the fiscal printer contract. Three enums pin the integer codes used by the
' AtoCotepe1704 and VendeItem calls. A Friend interface names every operation with a Fendatra_
' prefix, and a Public interface uses unprefixed names and adds inicializa, which receives the
' model, log, state file and line-printing settings. Most amounts, quantities, dates and indices
' are passed as String, so formatting them is left to the caller. Results come back as Integer or
' String, with a few Boolean or Decimal exceptions.
Namespace ECF
''' <summary>
''' Filter kinds accepted by AtoCotepe1704Binario; the values are fixed at 0 to 2 so the underlying
''' Integer stays the same if members are reordered or the enum is cast.
''' </summary>
Public Enum TipoFiltroAtoCotepe1704
  Data = 0
  COO = 1
  CRZ = 2
End Enum

''' <summary>
''' File kinds for the tipo_geracao parameter of the Binario variants; the older AtoCotepe1704 takes
''' tipo_geracao as a plain Integer, so these explicit values matter whenever a caller casts between
''' the two.
''' </summary>
Public Enum TipoArquivoAtoCotepe1704
  MF = 0
  MFD = 1
  TDM = 2
End Enum

''' <summary>
''' Selects the tax kind in the VendeItem overload that has tipo_aliquota; the shorter overload
''' takes no such argument.
''' </summary>
Public Enum TipoAliquota
    ISS = 0
    ICMS = 1
End Enum

''' <summary>
''' Declared without an access modifier, so it is Friend and visible only inside this assembly;
''' every method except FendatraRecuperarPercentualMemoriaFiscalDisponivel carries the Fendatra_
''' prefix, and the three properties carry none.
''' </summary>
Interface IImpressora

    ''' <summary>
    ''' The only member that takes an Integer result as input; its output is also Integer, the same
    ''' type most other members here return.
    ''' </summary>
    Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer
    ' Inicialização
    Function Fendatra_CarregamentoDependencias() As Integer
    Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer
    Function Fendatra_FinalizaComunicacao() As Integer
    Function Fendatra_VerificaImpressoraLigada() As Integer
    Function Fendatra_ImprimeCabecalho() As Integer

    ' CUPOM
    Function Fendatra_IniciaCupom(ByVal Nome As String, ByVal Cpf As String, ByVal Endereco As String) As Integer
    ''' <summary>
    ''' The two VendeItem overloads differ only by tipo_aliquota, inserted right after Aliquota, so
    ''' a positional call to the longer one shifts every later argument by one place.
    ''' </summary>
    Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, ByVal Aliquota As String, ByVal Percentual_desconto As String, ByVal unidade_medida As String, ByVal tipo_desconto As String) As Integer
    Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, ByVal Aliquota As String, ByVal tipo_aliquota As TipoAliquota, ByVal Percentual_desconto As String, ByVal unidade_medida As String, ByVal tipo_desconto As String) As Integer
    ''' <summary>
    ''' Returns String, unlike the Integer results of the other cupom operations; payment forms and
    ''' their values each arrive as a single String.
    ''' </summary>
    Function Fendatra_FechaCupom(ByVal formasPagamento As String, ByVal valoresFormasPagamento As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, ByVal textoComplementar As String, ByVal IndiceVinculado As String, ByVal Nome As String, ByVal Cpf As String) As String
    Function Fendatra_CancelaUltimoItem() As Integer
    Function Fendatra_CancelaItem(ByVal NumeroItem As String) As Integer
    Function Fendatra_CancelaCupomFiscal() As Integer

    ' RELATORIOS
    Function Fendatra_LeituraX() As Integer
    ''' <summary>
    ''' ReducaoZ is overloaded here, and the second form adds only the ativarHorarioVerao flag.
    ''' </summary>
    Function Fendatra_ReducaoZ() As Integer
    Function Fendatra_ReducaoZ(ByVal ativarHorarioVerao As Boolean) As Integer
    Function Fendatra_RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, ByVal TipoRelatorio As String) As Integer
    Function Fendatra_LeituraMemoriaFiscalPorData(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String
    Function Fendatra_LeituraMemoriaFiscalPorReducao(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String
    Function Fendatra_DadosUltimaReducao(ByVal StrCaminhoArquivo As String) As String
    Function Fendatra_EspelhoMFD(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String) As String
    ''' <summary>
    ''' AtoCotepe1704 takes the filter as String and the generation kind as Integer, while
    ''' AtoCotepe1704Binario takes the two enums above and adds destino_arquivos.
    ''' </summary>
    Function Fendatra_AtoCotepe1704(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String, ByVal tipo_geracao As Integer) As String
    Function Fendatra_AtoCotepe1704Binario(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As TipoFiltroAtoCotepe1704, ByVal tipo_geracao As TipoArquivoAtoCotepe1704, ByVal destino_arquivos As String) As String
    Function Fendatra_Cat52(ByVal data As String) As String

    ' INFORMACOES
    Function Fendatra_NumeroECF() As String
    Function Fendatra_NumeroSerieImpressora() As String
    Function Fendatra_Reinicio() As String
    Function Fendatra_NumeroCupomFiscal() As String
    Function Fendatra_SubTotal() As String
    Function Fendatra_DataHora() As String

    ' STATUS
    Function Fendatra_LeituraXPendente() As Integer
    Function Fendatra_LeituraXSerial() As Integer
    Function Fendatra_InicioFimCOOsMFD() As String
    Function Fendatra_ReducaoZPendente() As Integer
    Function Fendatra_ImpressoraBloqueada() As Integer
    Function Fendatra_CupomFiscalAberto() As Integer
    Function Fendatra_FimDePapel() As Integer
    Function Fendatra_PoucoPapel() As Integer

    ' TOTALIZADORES
    Function Fendatra_GrandeTotal() As String
    Function Fendatra_ObterContador(ByVal contador As String) As String
    Function Fendatra_VendaBruta() As String

    Function Fendatra_VerificaTruncamento() As String
    ''' <summary>
    ''' Returns Boolean here but Integer in IImpressorasFiscais, so code bridging the two interfaces
    ''' has to convert between the result types.
    ''' </summary>
    Function Fendatra_ConfigurarHorarioVerao(ByVal ativar As Boolean) As Boolean
    Function Fendatra_HorarioVerao() As Boolean
    ''' <summary>
    ''' The only member that returns Decimal, and the only method lacking the underscore after
    ''' Fendatra.
    ''' </summary>
    Function FendatraRecuperarPercentualMemoriaFiscalDisponivel() As Decimal

    ' UTILIDADES
    Function Fendatra_Sangria(ByVal valor As String, ByVal indice As String) As Integer
    Function Fendatra_Suprimento(ByVal valor As String, ByVal indice As String) As Integer
    Function Fendatra_CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal Texto As String, ByVal NumeroCupom As String) As Integer
    Function Fendatra_CupomNaoFiscalNaoVinculado(ByVal totalizador As String, ByVal valor As String, ByVal FormaPagamento As String, ByVal IndiceVinculado As String, ByVal TextoLivre As String) As Integer
    Function Fendatra_AbreGaveta() As Integer
    Function Fendatra_Autenticacao() As Integer
    Function Fendatra_CadastraFormaPagamento(ByVal FormaPagamento As String) As Integer

    'PROPRIEDADES
    Property gravaLogI() As Boolean
    Property arquivoDeEstadoI() As String
    Property impressaoLinhaI() As Boolean

End Interface

''' <summary>
''' Public interface with unprefixed names, but it does not match IImpressora one to one. It adds
''' inicializa, RecuperaCooParaCancelar, ValorDoParametro and atualizaEmArquivo. It lacks
''' TrataRetorno, ImprimeCabecalho, Autenticacao, CadastraFormaPagamento and the properties.
''' </summary>
Public Interface IImpressorasFiscais
    ''' <summary>
    ''' nomeAplicativo is Optional with a default value, so callers may pass only the four required
    ''' strings.
    ''' </summary>
    Sub inicializa(ByVal modeloEcf As String, ByVal log As String, ByVal arquivoEstado As String, ByVal impressaoPorLinha As String, Optional ByVal nomeAplicativo As String = "Fendatra POS")

    function CarregamentoDependencias() as integer
    function IniciaComunicacao(byval porta as string) As Integer
    function FinalizaComunicacao() As Integer
    function VerificaImpressoraLigada() As Integer
    function IniciaCupom(byval Nome as string, byval Cpf as string, byval Endereco as string) As Integer
    function VendeItem(byval Codigo as string, byval descricao as string, byval qtde as string, byval qtde_tipo as string, byval valor_unitario as string, byval valor_unitario_decimais as string, byval Aliquota as string, byval Percentual_desconto as string, byval unidade_medida as String, byval tipo_desconto as string) As Integer
	''' <summary>
	''' The enum is written with its fully qualified name, which resolves to the TipoAliquota
	''' declared above only when the project root namespace places ECF under Fendatra.ERP.
	''' </summary>
	function VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais as string, ByVal Aliquota As String, ByVal tipo_aliquota As Fendatra.ERP.ECF.TipoAliquota,	ByVal Percentual_desconto As String, ByVal unidade_medida As String, ByVal tipo_desconto As String) As integer

    function FechaCupom(byval formasPagamento as string, byval valoresFormasPagamento as string, byval TipoAcrescimoDesconto as string, byval ValorAcrescimoDesconto as string, byval textoComplementar as string, byval IndiceVinculado as string, byval Nome as string, byval Cpf as string) As string
    function CancelaUltimoItem() As Integer
    function CancelaItem(byval NumeroItem as string) As Integer
    function CancelaCupomFiscal() As integer

    function LeituraX() As integer
    function LeituraXSerial() As Integer
    function InicioFimCOOsMFD() As String
    function ReducaoZ() As integer
    ''' <summary>
    ''' Here the Boolean form is named ReduzaoZ instead of overloading ReducaoZ as IImpressora does,
    ''' so implementers must supply it as a separate member.
    ''' </summary>
    function ReduzaoZ(ByVal ativarHorarioVerao As Boolean) As Integer
    function RelatorioGerencial(byval Texto as string, byval Totalizador as string, byval TipoRelatorio as string) As Integer
    function LeituraMemoriaFiscalPorData(byval inicial as string, byval final as string, byval tipo_leitura as string, byval impressao as string) As String
    function LeituraMemoriaFiscalPorReducao(byval inicial as string, byval final as string, byval tipo_leitura as string, byval impressao as string) As String
    function DadosUltimaReducao(byval StrCaminhoArquivo as string) As String
    function EspelhoMFD(byval inicial as string, byval final as string, byval tipo_filtros as string) As String
    function AtoCotepe1704(byval inicial as string, byval final as string, byval tipo_filtros as string, byval tipo_geracao as Integer) As String
    Function AtoCotepe1704Binario(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As TipoFiltroAtoCotepe1704, ByVal tipo_geracao As TipoArquivoAtoCotepe1704, ByVal destino_arquivos As String) As String

    function Cat52(byval data as string) As string
    function NumeroECF() As string
    function NumeroSerieImpressora() as string
    function Reinicio() As string
    function NumeroCupomFiscal() As string
    function SubTotal() as string
    function DataHora() As string

    function LeituraXPendente() As Integer
    function ReducaoZPendente() As integer
    function ImpressoraBloqueada() As Integer
    function CupomFiscalAberto() As Integer
    function FimDePapel() As Integer
    function PoucoPapel() As integer

    function GrandeTotal() As String
    function ObterContador(byval contador as string) As string
    function VendaBruta() As string

    'se PAF
	function VerificaTruncamento() as string
	function RecuperaCooParaCancelar() as string
	function ConfigurarHorarioVerao(ByVal ativar As Boolean) As Integer
	function HorarioVeraoAtivo() As Boolean
	function RecuperarPercentualMemoriaFiscalDisponivel() As Decimal

    'se nao PAF
    function Sangria(byval valor as string, byval indice as string) As Integer
    function Suprimento(byval valor as string, byval indice as string) As Integer
    function CupomNaoFiscalVinculado(byval FormaPagamento as string, byval ValorForma as string, byval Texto as string, byval NumeroCupom as string) As integer
    function CupomNaoFiscalNaoVinculado(byval totalizador as string, byval valor as string, byval FormaPagamento as string, byval IndiceVinculado as string, byval TextoLivre as string) As Integer
    function AbreGaveta() As Integer

    ''' <summary>
    ''' Both take a Caminho and a delimitador string; ValorDoParametro also takes a Parametro and
    ''' returns String, while atualizaEmArquivo takes StrConteudo and returns Integer.
    ''' </summary>
    function ValorDoParametro(Caminho as String, Parametro as String, delimitador as String) as String
    function atualizaEmArquivo(Caminho as String, StrConteudo as String, delimitador as String) as Integer

End Interface
End Namespace

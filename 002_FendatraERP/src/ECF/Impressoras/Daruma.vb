' Drives a fiscal printer through Daruma32.dll, plus one DarumaFrameWork.dll export, behind the
' IImpressora interface: coupons, items, cancellations, cash movements, readings, counters and
' fiscal file exports. Most public methods make one DLL call, log it through gravaLog with the
' gravaLogI flag, and pass the raw code to Fendatra_TrataRetorno, which turns the DLL's 1 into 0.
' ImpressoraTermica asks the DLL for the model on each call and sends file exports, MFD queries
' and some counters down thermal-only paths. A sale runs Fendatra_IniciaCupom, Fendatra_VendeItem
' per item, then Fendatra_FechaCupom, and the exports share C:\Fendatra\ as the DLL output folder.
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO

Imports Fendatra.ERP.ECF.Impressoras.Proxy

Namespace ECF.Impressoras

    ''' <summary>
    ''' Fiscal printer driver over Daruma32.dll. Public methods mostly return 0 for success and 1
    ''' for error through Fendatra_TrataRetorno, while the DLL calls themselves return 1 for
    ''' success. Thermal and other models take different paths, chosen by ImpressoraTermica.
    ''' </summary>
    Partial Friend Class Daruma

        Inherits ImpressoraFiscal
        Implements IImpressora


        'gravaLogI, arquivoDeEstadoI e impressaoLinhaI implementam a interface IImpressora usando os campos locais de controle.
        Private Overloads Property gravaLogI As Boolean Implements IImpressora.gravaLogI
            Get
                If IsNothing(_gravaLog) Then _gravaLog = False
                Return _gravaLog
            End Get
            Set(ByVal value As Boolean)
                _gravaLog = value
            End Set
        End Property

        ''' <summary>
        ''' An empty or Nothing path turns off the estado=2 writes in Fendatra_FechaCupom.
        ''' </summary>
        Private Overloads Property arquivoDeEstadoI() As String Implements IImpressora.arquivoDeEstadoI
            Get

                Return _arquivoDeEstado

            End Get
            Set(ByVal value As String)
                _arquivoDeEstado = value
            End Set
        End Property

        Private Overloads Property impressaoLinhaI As Boolean Implements IImpressora.impressaoLinhaI
            Get
                If IsNothing(_impressaoLinha) Then _impressaoLinha = False
                Return _impressaoLinha
            End Get
            Set(ByVal Value As Boolean)
                _impressaoLinha = Value
            End Set
        End Property


        ''' <summary>
        ''' Backing flag for gravaLogI. Every gravaLog call in this class passes it as the enable
        ''' flag, except the two in Fendatra_AcresceItem, which pass True.
        ''' </summary>
        Private _gravaLog As Boolean
        Private _arquivoDeEstado As String
        Private _arredondamento As String
        ''' <summary>
        ''' Written only after a successful Daruma_FI_COO read in Fendatra_ReducaoZ, as the integer
        ''' text of the first COO, so '000123' is stored as '123'. It is later concatenated into the
        ''' Fendatra_DadosUltimaReducao output.
        ''' </summary>
        Private _cooInicialMovimentacao As String
        Private _impressaoLinha As Boolean

        ''' <summary>
        ''' 48 is the character code of '0', so Chr(bit + BUFFERMIN) yields '0' or '1'. The same
        ''' constant caps the consumer name at 48 characters in Fendatra_FechaCupom.
        ''' </summary>
        Private Const BUFFERMIN As Integer = 48
        ''' <summary>
        ''' Used as the 300 ms pause between status retries in Fendatra_CupomFiscalAberto.
        ''' </summary>
        Private Const BUFFERMAX As Integer = 300

        Private _darumaInfo As DarumaInfo


        'TERMICAS
        Private Declare Function Daruma_FI_NumeroOperacoesNaoFiscais Lib "Daruma32.dll" (ByVal Dados As StringBuilder) As Integer
        ''' <summary>
        ''' Each Declare binds by name to a DLL export, and Declare without a charset marshals
        ''' strings as ANSI. StringBuilder parameters are output buffers the DLL fills. Callers give
        ''' each one the capacity of the field they read back, for example 6 for the coupon number,
        ''' 20 for the serial number and 1164 for the reduction block.
        ''' </summary>
        Private Declare Function Daruma_FI_NumeroReducoes Lib "Daruma32.dll" (ByVal Dados As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_GrandeTotal Lib "Daruma32.dll" (ByVal Dados As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_LeituraX Lib "Daruma32.dll" () As Integer

        Private Declare Function Daruma_FI_ReducaoZ Lib "Daruma32.dll" (ByVal Data As String, ByVal Hora As String) As Integer
        Private Declare Function Daruma_FI_VerificaImpressoraLigada Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_NumeroCupom Lib "Daruma32.dll" (ByVal NumeroCupom As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_CancelaCupom Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_CancelaItemAnterior Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_CancelaItemGenerico Lib "Daruma32.dll" (ByVal NumeroItem As String) As Integer
        Private Declare Function Daruma_FI_AcionaGaveta Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_AbreCupom Lib "Daruma32.dll" (ByVal CGC_CPF As String) As Integer
        Private Declare Function Daruma_FI_DataHoraImpressora Lib "Daruma32.dll" (ByVal Data As System.Text.StringBuilder, ByVal Hora As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_VendeItem Lib "Daruma32.dll" (ByVal Codigo As String, ByVal descricao As String, ByVal Aliquota As String, ByVal TipoQuantidade As String, ByVal quantidade As String, ByVal CasasDecimais As Integer, ByVal ValorUnitario As String, ByVal TipoDesconto As String, ByVal Desconto As String) As Integer
        Private Declare Function Daruma_FI_Suprimento Lib "Daruma32.dll" (ByVal valor As String, ByVal FormaPagamento As String) As Integer
        Private Declare Function Daruma_FI_AbreComprovanteNaoFiscalVinculado Lib "Daruma32.dll" (ByVal FormaPagamento As String, ByVal valor As String, ByVal NumeroCupom As String) As Integer
        Private Declare Function Daruma_FI_UsaComprovanteNaoFiscalVinculado Lib "Daruma32.dll" (ByVal texto As String) As Integer
        Private Declare Function Daruma_FI_FechaComprovanteNaoFiscalVinculado Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_Autenticacao Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_NumeroSerie Lib "Daruma32.dll" (ByVal NumeroSerie As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_NumeroCaixa Lib "Daruma32.dll" (ByVal NumeroCaixa As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_NumeroIntervencoes Lib "Daruma32.dll" (ByVal NumeroIntervencoes As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_Sangria Lib "Daruma32.dll" (ByVal valor As String) As Integer
        Private Declare Function Daruma_FI_IniciaFechamentoCupom Lib "Daruma32.dll" (ByVal AcrescimoDesconto _
                                                                                  As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String) As Integer
        Private Declare Function Daruma_FI_EfetuaFormaPagamento Lib "Daruma32.dll" (ByVal FormaPagamento _
                                                                                 As String, ByVal ValorFormaPagamento As String) As Integer
        Private Declare Function Daruma_FI_TerminaFechamentoCupom Lib "Daruma32.dll" (ByVal Mensagem As String) As Integer

        Private Declare Function Daruma_FI_LeituraMemoriaFiscalData Lib "Daruma32.dll" (ByVal cDataInicial As String, ByVal cDataFinal As String) As Integer
        Private Declare Function Daruma_FI_LeituraMemoriaFiscalReducao Lib "Daruma32.dll" (ByVal cReducaoInicial As String, ByVal cReducaoFinal As String) As Integer
        Private Declare Function Daruma_FI_RecebimentoNaoFiscal Lib "Daruma32.dll" (ByVal IndiceTotalizador As String, ByVal valor As String, ByVal FormaPagamento As String) As Integer
        Private Declare Function Daruma_FI_DadosUltimaReducao Lib "Daruma32.dll" (ByVal DadosReducao As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_StatusCupomFiscal Lib "Daruma32.dll" (ByVal Status As System.Text.StringBuilder) As Integer
        ''' <summary>
        ''' Flag receives all fiscal flags as one integer, which VerificaFlagsFiscais expands into
        ''' eight characters.
        ''' </summary>
        Private Declare Function Daruma_FI_FlagsFiscais Lib "Daruma32.dll" (ByRef Flag As Integer) As Integer
        Private Declare Function Daruma_FI_VerificaXPendente Lib "Daruma32.dll" (ByVal XPendente As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_VerificaZPendente Lib "Daruma32.dll" (ByVal ZPendente As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_DataMovimento Lib "Daruma32.dll" (ByVal Data As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_SubTotal Lib "Daruma32.dll" (ByVal SubTotal As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_RelatorioGerencial Lib "Daruma32.dll" (ByVal Texto As String) As Integer
        Private Declare Function Daruma_FI_AbreRelatorioGerencial Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_FechaRelatorioGerencial Lib "Daruma32.dll" () As Integer
        ''' <summary>
        ''' The three ByRef integers come back as separate status bytes. VerificaRetornoImpressora
        ''' expands the second and third into bits and only logs the first.
        ''' </summary>
        Private Declare Function Daruma_FI_VerificaEstadoImpressora Lib "Daruma32.dll" (ByRef ACK As Integer, ByRef ST1 As Integer, ByRef ST2 As Integer) As Integer
        Private Declare Function Daruma_FI_AumentaDescricaoItem Lib "Daruma32.dll" (ByVal Descricao As String) As Integer
        Private Declare Function Daruma_FI_ProgramaFormasPagamento Lib "Daruma32.dll" (ByVal DescricaoFormasPgto As String) As Integer
        Private Declare Function Daruma_FI_RetornaErroExtendido Lib "Daruma32.dll" (ByVal ErroExtendido As Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_StatusComprovanteNaoFiscalVinculado Lib "Daruma32.dll" (ByVal StsCNFV As Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_RelatorioTipo60Mestre Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_RelatorioTipo60Analitico Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_StatusRelatorioGerencial Lib "Daruma32.dll" (ByVal StsGerencial As Text.StringBuilder) As Integer
        ''' <summary>
        ''' Sets the folder where the DLL writes its output files. The memory-read and MFD methods
        ''' point it at C:\Fendatra\ before each serial read or download, then look for their result
        ''' files there.
        ''' </summary>
        Private Declare Function Daruma_Registry_Path Lib "Daruma32.dll" (ByVal Path As String) As Integer
        Private Declare Function Daruma_FI_AbreRecebimentoNaoFiscal Lib "Daruma32.dll" (ByVal DescricaoTotalizador As String, _
                                                                                               ByVal AcrescimoDesconto As String, _
                                                                                               ByVal TipoAcrescimoDesconto As String, _
                                                                                               ByVal ValorAcrescimoDesconto As String, _
                                                                                               ByVal ValorRecebimento As String, _
                                                                                               ByVal TextoLivre As String) As Integer
        Private Declare Function Daruma_FI_EfetuaFormaPagamentoNaoFiscal Lib "Daruma32.dll" (ByVal FormaPagamento As String, _
                                                                                                    ByVal ValorFormaPagamento As String, _
                                                                                                    ByVal ObsLivre As String) As Integer
        Private Declare Function Daruma_FI_VerificaModeloECF Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_Sintegra_GerarRegistro60M Lib "Daruma32.dll" (ByVal DataInicio As String, _
                                                                                             ByVal DataFim As String, _
                                                                                             ByVal Retorno As Text.StringBuilder) As Integer
        Private Declare Function Daruma_Sintegra_GerarRegistro60A Lib "Daruma32.dll" (ByVal DataInicio As String, _
                                                                                             ByVal DataFim As String, _
                                                                                             ByVal Retorno As Text.StringBuilder) As Integer
        Private Declare Function Daruma_Sintegra_GerarRegistrosArq Lib "Daruma32.dll" (ByVal DataInicio As String, _
                                                                                              ByVal DataFim As String, _
                                                                                              ByVal Municipio As String, _
                                                                                              ByVal Fax As String, _
                                                                                              ByVal CodIdConvenio As String, _
                                                                                              ByVal CodIdNatureza As String, _
                                                                                              ByVal CodIdFinalidade As String, _
                                                                                              ByVal Logradouro As String, _
                                                                                              ByVal Numero As String, _
                                                                                              ByVal Complemento As String, _
                                                                                              ByVal Bairro As String, _
                                                                                              ByVal CEP As String, _
                                                                                              ByVal NomeContato As String, _
                                                                                              ByVal Telefone As String) As Integer
        Private Declare Function Daruma_FI_IdentificaConsumidor Lib "Daruma32.dll" (ByVal NomeConsumidor As String, _
                                                                                           ByVal Endereco As String, _
                                                                                           ByVal CPF_ou_CNPJ As String) As Integer
        Private Declare Function Daruma_Registry_AplMensagem1 Lib "Daruma32.dll" (ByVal Str_AplMensagem_1 As String) As Integer
        Private Declare Function Daruma_Registry_AplMensagem2 Lib "Daruma32.dll" (ByVal Str_AplMensagem_2 As String) As Integer
        Private Declare Function Daruma_FI_TipoUltimoDocumento Lib "Daruma32.dll" (ByVal TipoUltimoDoc As Text.StringBuilder) As Integer
        Private Declare Function Daruma_Registry_AlteraRegistry Lib "Daruma32.dll" (ByVal NomeChave As String, _
                                                                                           ByVal ValorChave As String) As Integer
        Private Declare Function Daruma_Registry_AlteraRegistry Lib "Daruma32.dll" (ByVal NomeProduto As String, _
                                                                                           ByVal NomeChave As String, _
                                                                                           ByVal ValorChave As String) As Integer
        ''' <summary>
        ''' The three-argument form is the one the AtoCotepe and Cat52 exports use to set the Path
        ''' and Beep keys under 'AtoCotepe' before generating files. The replies are never checked.
        ''' </summary>
        Private Declare Function Daruma_Registry_AlterarRegistry Lib "Daruma32.dll" (ByVal Produto As String, _
                                                                                            ByVal NomeChave As String, _
                                                                                            ByVal ValorChave As String) As Integer
        ''' <summary>
        ''' Takes a numeric index as text and fills Valor. The indices used in this class are '140',
        ''' '78', '45', '37', '33' and '30', and each caller sizes the buffer for the field it
        ''' reads.
        ''' </summary>
        Private Declare Function Daruma_FIMFD_RetornaInformacao Lib "Daruma32.dll" (ByVal Indice As String, _
                                                                                           ByVal Valor As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_DataHoraReducao Lib "Daruma32.dll" (ByVal Data As Text.StringBuilder, ByVal Hora As Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_MapaResumo Lib "Daruma32.dll" () As Integer
        Private Declare Function Daruma_FI_RetornoImpressora Lib "Daruma32.dll" (ByRef ACK As Integer, ByRef ST1 As Integer, ByRef ST2 As Integer) As Integer
        Private Declare Function Daruma_FI_LeituraMemoriaFiscalSerialData Lib "Daruma32.dll" (ByVal cDataInicial As String, ByVal cDataFinal As String) As Integer
        Private Declare Function Daruma_FI_LeituraMemoriaFiscalSerialReducao Lib "Daruma32.dll" (ByVal cReducaoInicial As String, ByVal cReducaoFinal As String) As Integer
        Private Declare Function Daruma_FIMFD_DownloadDaMFD Lib "Daruma32.dll" (ByVal Inicial As String, _
                                                                                  ByVal Final As String) As Integer
        Private Declare Function Daruma_Registry_MFD_LeituraMFCompleta Lib "Daruma32.dll" (ByVal Valor As String) As Integer
        Private Declare Function Daruma_FI_VendaBruta Lib "Daruma32.dll" (ByVal Valor As String) As Integer
        Private Declare Function Daruma_FI_UsaUnidadeMedida Lib "Daruma32.dll" (ByVal unidade As String) As Integer
        Private Declare Function Daruma_FI_VerificaTruncamento Lib "Daruma32.dll" (ByVal Flag As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FIMFD_GerarAtoCotepePafData Lib "Daruma32.dll" (ByVal PeriodoInicial As String, ByVal PeriodoFinal As String) As Integer
        Private Declare Function Daruma_FIMFD_GerarAtoCotepePafCOO Lib "Daruma32.dll" (ByVal PeriodoInicial As String, ByVal PeriodoFinal As String) As Integer
        Private Declare Function Daruma_FIMFD_ProgramaRelatoriosGerenciais Lib "Daruma32.dll" (ByVal NomeRelatorio As String) As Integer
        Private Declare Function Daruma_FIMFD_VerificaRelatoriosGerenciais Lib "Daruma32.dll" (ByVal Relatorios As System.Text.StringBuilder) As Integer
        Private Declare Function Daruma_FIMFD_AbreRelatorioGerencial Lib "Daruma32.dll" (ByVal NomeRelatorio As String) As Integer
        Private Declare Function Daruma_FIMFD_GerarAtoCotepeData Lib "Daruma32.dll" (ByVal DataInicial As String, ByVal DataFinal As String) As Integer
        Private Declare Function Daruma_Registry_ZAutomatica Lib "Daruma32.dll" (ByVal ZAutomatica As String) As Integer
        Private Declare Function Daruma_Registry_XAutomatica Lib "Daruma32.dll" (ByVal XAutomatica As String) As Integer
        Private Declare Function Daruma_Registry_Porta Lib "Daruma32.dll" (ByVal porta As String) As Integer
        Private Declare Function Daruma_Registry_Velocidade Lib "Daruma32.dll" (ByVal velocidade As String) As Integer
        ''' <summary>
        ''' Fills two COO buffers. Fendatra_ReducaoZ keeps only the first.
        ''' </summary>
        Private Declare Function Daruma_FI_COO Lib "Daruma32.dll" (ByVal CooInicial As Text.StringBuilder, ByVal CooFinal As Text.StringBuilder) As Integer
        Private Declare Function Daruma_FI_LerAliquotasComIndice Lib "Daruma32.dll" (ByVal aliquotas As Text.StringBuilder) As Integer
        Private Declare Function Daruma_DUAL_ImprimirTexto Lib "Daruma32.dll" (ByVal codigo As String, ByVal aguardaTermino As Integer) As Integer

        ''' <summary>
        ''' Comes from DarumaFrameWork.dll, not Daruma32.dll, and is used only by
        ''' Fendatra_AcresceItem.
        ''' </summary>
        Private Declare Function iCFLancarAcrescimoItem_ECF_Daruma Lib "DarumaFrameWork.dll" (ByVal numeroItem As String, _
                                                                                                        ByVal tipoAcrescimo As String, _
                                                                                                        ByVal valorAcrescimo As String) As Integer
        Private Declare Function Daruma_FI_CfgHorarioVerao Lib "Daruma32.dll" (ByVal ativar As Integer) As Integer
        Private Declare Function Daruma_FI_VerificaHorarioVerao Lib "Daruma32.dll" (ByVal HorarioVerao As Text.StringBuilder) As Integer





        ''' <summary>
        ''' Builds a 16-character bit string from the status bytes. Characters 1–8 hold the second
        ''' byte and 9–16 the third, each most significant bit first, because the loop writes the
        ''' low bit at the highest index and then shifts right. For example, a second byte of 5
        ''' gives '00000101' as the first eight characters. When the DLL call fails, the sixteen '0'
        ''' characters set up front come back unchanged.
        ''' </summary>
        Private Function VerificaRetornoImpressora() As String

            Dim retorno As Integer
            Dim status As New StringBuilder("0000000000000000", 16)
            Dim pByteErro1, pByteErro2, pByteErro3 As Integer
            retorno = Daruma_FI_VerificaEstadoImpressora(pByteErro1, pByteErro2, pByteErro3)
            gravaLog("Daruma_FI_VerificaEstadoImpressora", "[" & pByteErro1 & "], [" & pByteErro2 & "], [" & pByteErro3 & "]", retorno.ToString, "Verificando estado da impressora dentro da função VerificaRetornoImpressora", gravaLogI, LogType.Information)

            If retorno = 1 Then
                For cont As Integer = 7 To 0 Step -1

                    status.Chars(cont) = Chr((pByteErro2 Mod 2) + BUFFERMIN)
                    status.Chars(cont + 8) = Chr((pByteErro3 Mod 2) + BUFFERMIN)

                    pByteErro2 >>= 1
                    pByteErro3 >>= 1
                Next
            End If
            Return status.ToString

        End Function

        ''' <summary>
        ''' On success returns eight '0' or '1' characters, most significant bit first. On failure
        ''' it returns the DLL code as text, and Fendatra_ImpressoraBloqueada tells the two apart by
        ''' length 8.
        ''' </summary>
        Private Function VerificaFlagsFiscais() As String

            Dim retorno As Integer
            Dim tempFlags As New StringBuilder("00000000", 8)
            Dim tempInteiro As Integer
            retorno = Daruma_FI_FlagsFiscais(tempInteiro)
            gravaLog("Daruma_FI_FlagsFiscais", "[" & tempInteiro & "]", retorno.ToString, "Verificando flags fiscais dentro da função VerificaFlagsFiscais", gravaLogI, LogType.Information)

            If retorno = 1 Then
                ' Same expansion as VerificaRetornoImpressora. A flag value of 8 gives '00001000',
                ' and that '1' at position 5 is what Fendatra_ImpressoraBloqueada reads.
                For cont As Integer = 7 To 0 Step -1
                    tempFlags.Chars(cont) = Chr((tempInteiro Mod 2) + BUFFERMIN)
                    tempInteiro >>= 1
                Next
                Return tempFlags.ToString
            Else
                Return retorno.ToString
            End If

        End Function

        ''' <summary>
        ''' Model codes 1, 2 and 3 mean a non-thermal printer. Any other reply, including 0 or a
        ''' negative error code, counts as thermal. The answer is not cached, so each call queries
        ''' the DLL and writes a log entry. Methods such as Fendatra_NumeroSerieImpressora and
        ''' Fendatra_ObterContador pay for a fresh query on every use.
        ''' </summary>
        Private Function ImpressoraTermica() As Boolean

            Dim fRetorno As Integer
            Dim bRetorno As Boolean
            fRetorno = Daruma_FI_VerificaModeloECF

            If fRetorno = 1 Or fRetorno = 2 Or fRetorno = 3 Then
                bRetorno = False
            Else
                bRetorno = True
            End If

            gravaLog("Daruma_FI_VerificaModeloECF", "-", fRetorno.ToString, "ImpressoraTermica = " & bRetorno.ToString, gravaLogI, LogType.Information)
            Return bRetorno
        End Function

        ''' <summary>
        ''' Maps a raw DLL code to this class's convention. 1 with a zero extended error gives 0. 1
        ''' with a non-zero extended error gives 1. 999 gives -2. Any other code logs the printer
        ''' status bits and gives 1. The extended error is read into a 4-character buffer and
        ''' converted with CInt, so its text must be numeric. Fendatra_CupomFiscalAberto feeds
        ''' parsed status text through here, and Fendatra_AcresceItem calls it only to build log
        ''' text.
        ''' </summary>
        Private Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno

            Dim stringAux As New StringBuilder(4)

            If fRetorno = 1 Then
                Daruma_FI_RetornaErroExtendido(stringAux)
                gravaLog("Daruma_FI_RetornaErroExtendido", "[" & stringAux.ToString & "]", "-", "-", gravaLogI, LogType.Information)

                If CInt(stringAux.ToString) <> 0 Then
                    Return 1 'ERRO NA IMPRESSORA: CUPOM NAO CANCELADO!
                Else
                    Return 0 'OK!
                End If
            Else

                If fRetorno = 999 Then
                    'COMPROVANTE NAO FISCAL NAO VINCULADO NAO ABERTO.
                    'CRIADO CONTROLE PARA A EMISSAO DO RELATORIO GERENCIAL.
                    'CONTROLE ESTE FEITO NO METODO REFERENTE A IMPRESSAO DE CADA RELATORIO.
                    Return -2
                Else
                    'CONSULTANDO STATUS DA IMPRESSORA APOS OCORRENCIA DE ERRO.
                    gravaLog("Fendatra_TrataRetorno", "-", "-", "Status da impressora: [" & VerificaRetornoImpressora() & "]", gravaLogI, LogType.Information)
                    Return 1 'ERRO NA IMPRESSORA
                End If
            End If

        End Function

        ''' <summary>
        ''' Only checks that Daruma32.dll exists in the Windows system directory. A copy found
        ''' elsewhere on the load path still reports 1, and DarumaFrameWork.dll is not checked at
        ''' all.
        ''' </summary>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_CarregamentoDependencias
            If System.IO.File.Exists(Environment.SystemDirectory & "\Daruma32.dll") Then
                Return 0 'OK!
            Else
                Return 1 'ERRO!
            End If
        End Function

        ''' <summary>
        ''' Nothing is opened or closed here. porta is ignored, and both this method and
        ''' Fendatra_IniciaComunicacao always return 0.
        ''' </summary>
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_FinalizaComunicacao
            Return 0 'OK!
        End Function

        Public Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_IniciaComunicacao

            Return 0 'OK!

        End Function

        ''' <summary>
        ''' Treats a readable serial number as proof that the printer answers. One call can reach
        ''' the DLL up to three times: the model check, RetornaInformacao '78' on thermal models,
        ''' then Daruma_FI_NumeroSerie.
        ''' </summary>
        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_VerificaImpressoraLigada
            If Fendatra_NumeroSerieImpressora().Length = 0 Then
                Return 1 'ERRO!
            Else
                Return 0 'OK!
            End If
        End Function

        ''' <summary>
        ''' Closes the open coupon in three DLL stages. First it starts the closing with one
        ''' surcharge or discount, then it registers each payment, and last it identifies the
        ''' consumer and finishes with the footer text. Returns the coupon number read just before
        ''' the last stage. Returns '' when value validation fails, when no payment value qualifies,
        ''' or when the operator declines a retry.
        ''' </summary>
        Public Function Fendatra_FechaCupom(ByVal formasPagamento As String, ByVal valoresFormasPagamento As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, ByVal textoComplementar As String, ByVal IndiceVinculado As String, ByVal Nome As String, ByVal Cpf As String) As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_FechaCupom

            Try
                ' Fendatra_SubTotal runs here as an argument, so the printer subtotal is read
                ' before anything else. A False from ValorFormasPagamentoFechaCupom returns ''
                ' before any closing command is sent.
                If Not ValorFormasPagamentoFechaCupom(valoresFormasPagamento, Fendatra_SubTotal, TipoAcrescimoDesconto, ValorAcrescimoDesconto, gravaLogI) Then Return ""

                Dim retorno As Integer
                ' Both lists are cut on '###' by first turning it into Chr(27), so String.Split
                ' can cut on a single character. Entry i of formasPagamento pairs with entry i of
                ' valoresFormasPagamento. The payment loop indexes both up to the length of
                ' listaFp, so the values list must be at least that long.
                Dim listaFp() As String = formasPagamento.Replace("###", Chr(27)).Split(Chr(27)) 'Formas de pagamento selecionadas.
                Dim listaValores() As String = valoresFormasPagamento.Replace("###", Chr(27)).Split(Chr(27)) 'Valor selecionado no par.
                Dim i As Integer
                Dim indiceFP As Integer = -1
                ' The test is >= 0, so a zero value is also picked. For '0###50.00', indiceFP
                ' becomes 0, and the payment loop then skips the zero entry through its valor > 0
                ' check. The comparison converts the text through late binding, so a non-numeric
                ' entry throws and takes the Catch path.
                For i = 0 To listaValores.Length - 1
                    If listaValores(i) >= 0 Then
                        indiceFP = i
                        Exit For
                    End If
                Next
                If indiceFP < 0 Then
                    gravaLog("Fendatra_FechaCupom", "-", "-", "Nenhuma forma de pagamento com valor maior que zero.", gravaLogI, LogType.Information)
                    Return ""
                End If
                'Ao chegar aqui o indiceFP contém o índice da primeira forma de pagamento de valor positivo.
                Dim valorAcrescDesc As String = FormatNumber(ValorAcrescimoDesconto.Replace(".", ","), 2)
                Dim tipoAcrescDesc As String
                ' Only the exact text '1' selects a surcharge. Anything else, including '' or
                ' Nothing, is sent as a discount.
                If "1".Equals(TipoAcrescimoDesconto) Then 'acrescimo
                    tipoAcrescDesc = "A"
                Else ' desconto
                    tipoAcrescDesc = "D"
                End If

                Dim valorTxt, tipoTxt As String

                ' Retries until the DLL returns 1 or the operator answers No. There is no attempt
                ' limit, and MsgBox blocks the calling thread. The reply here is not passed
                ' through Fendatra_TrataRetorno.
                Do
                    ' '$' is the same marker Fendatra_VendeItem checks before it computes a money
                    ' amount, and here it travels with valorAcrescDesc.
                    valorTxt = "$"
                    retorno = Daruma_FI_IniciaFechamentoCupom( _
                        tipoAcrescDesc, valorTxt, valorAcrescDesc)
                    gravaLog("Daruma_FI_IniciaFechamentoCupom", "[" & tipoAcrescDesc & "], [$], [" & valorAcrescDesc & "]", retorno.ToString, "Retorno da impressora; Pagamento com acréscimo ou desconto;", gravaLogI, LogType.Information)
                    If retorno <> 1 Then
                        If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return ""
                    Else
                        ' The state file is written once, right after the closing stage starts and
                        ' before any payment is sent. The Catch block writes the same value if
                        ' anything later throws.
                        If arquivoDeEstadoI <> "" Then atualizaArquivo(arquivoDeEstadoI, "estado=2", "=") 'Só na primeira forma de pagamento atualiza o status do abertura.
                        Exit Do
                    End If
                Loop

                ' Starts at indiceFP, so entries before the first picked value are never sent.
                ' Each value is rounded to two decimals and compared with zero through late
                ' binding, so '0,00' sends nothing. Each payment has its own unbounded retry loop.
                ' Declining a retry returns '' after earlier payments were already sent.
                For i = indiceFP To listaFp.Length - 1
                    listaValores(i) = listaValores(i).Replace(".", ",")
                    Dim valor As String = FormatNumber(listaValores(i), 2)
                    If valor > 0 Then
                        Do
                            valorTxt = CStr(listaFp(i).Trim)
                            retorno = Daruma_FI_EfetuaFormaPagamento( _
                                valorTxt, valor)
                            gravaLog("Daruma_FI_EfetuaFormaPagamento", "[" & Trim(listaFp(i)) & "], [" & valor & "]", retorno.ToString, "Retorno da impressora; Pagamento;", gravaLogI, LogType.Information)
                            If retorno <> 1 Then
                                If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return ""
                            Else
                                Exit Do
                            End If
                        Loop
                    End If
                Next

                'CRIADO TRATATIVA PARA <B> EM TEXTO COMPLEMENTAR.
                textoComplementar = textoComplementar.Replace("<BR>", ControlChars.CrLf)
                ' Tag case is lowered, so '<B>' and '</B>' reach the printer as '<b>' and '</b>'.
                ' <BR> has already become CrLf at this point, so those two characters count toward
                ' the 384-character cut below.
                textoComplementar = textoComplementar.Replace("<B>", "<b>").Replace("</B>", "</b>")

                'CORTANDO O TEXTO DA MENSAGEM EM ATE 8 LINHAS DE 48 CARACTERES
                If textoComplementar.Length > 384 Then textoComplementar = textoComplementar.Substring(0, 384)

                ' The number is read before the final closing call, while the coupon is still
                ' open. Fendatra_NumeroCupomFiscal subtracts 1 when it finds no open coupon, so
                ' moving this read after closing changes the result.
                Dim numCupom As String = Fendatra_NumeroCupomFiscal()
                gravaLog("Fendatra_NumeroCupomFiscal", "-", numCupom, "Lendo o número de cupom;", gravaLogI, LogType.Information)

                Do
                    ' The name is cut to 48 characters and the document to 42, the address is sent
                    ' empty, and the identification reply is not checked. Because this sits inside
                    ' the retry loop, the consumer is identified again on every retry of the final
                    ' closing call.
                    valorTxt = Left(Nome, BUFFERMIN)
                    tipoTxt = ""
                    Dim CpfLeft As String = Left(Cpf, 42)
                    Daruma_FI_IdentificaConsumidor(valorTxt, tipoTxt, CpfLeft)
                    gravaLog("Daruma_FI_IdentificaConsumidor", "[" & Left(Nome, BUFFERMIN) & "], [], [" & Left(Cpf, 42) & "]", "-", "Identificando o consumidor;", gravaLogI, LogType.Information)

                    retorno = Daruma_FI_TerminaFechamentoCupom( _
                        textoComplementar)
                    gravaLog("Daruma_FI_TerminaFechamentoCupom", "[" & textoComplementar & "]", retorno.ToString, "Fechando o cupom;", gravaLogI, LogType.Information)
                    If retorno <> 1 Then
                        If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return ""
                    Else
                        Return numCupom
                    End If
                Loop

            Catch ex As Exception
                ' Only exceptions reach here. A declined retry returns '' through the Return
                ' statements above and does not write the state file again.
                If arquivoDeEstadoI <> "" Then atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Sends nothing to the printer and always returns 0.
        ''' </summary>
        Public Function Fendatra_ImprimeCabecalho() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_ImprimeCabecalho
            Return 0
        End Function

        ''' <summary>
        ''' Only the trimmed CPF goes to the printer here; Nome and Endereco are not used. The
        ''' consumer name is sent later, in Fendatra_FechaCupom.
        ''' </summary>
        Public Function Fendatra_IniciaCupom(ByVal Nome As String, ByVal Cpf As String, ByVal Endereco As String) As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_IniciaCupom
            Return Fendatra_TrataRetorno(Daruma_FI_AbreCupom(Cpf.Trim))
        End Function

        ''' <summary>
        ''' Sells one item. tipoAcrescDesc needs two characters: the first is 'D' for discount or
        ''' 'A' for surcharge, and the second goes to the DLL as the discount type. Only '$' as the
        ''' second character turns valorAcrescDesc into an amount; any other character leaves both
        ''' amounts at 0. The description and unit are set before the sale. A discount travels with
        ''' Daruma_FI_VendeItem, while a surcharge is applied afterwards to the item the printer
        ''' reports as last printed.
        ''' </summary>
        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, ByVal Aliquota As String, ByVal valorAcrescDesc As String, ByVal unidade_medida As String, ByVal tipoAcrescDesc As String) As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_VendeItem

            Dim retorno As Integer
            Dim stringAux As String

            ' Substring throws ArgumentOutOfRangeException here or on the printf line when
            ' tipoAcrescDesc is shorter than two characters.
            Dim tipoAcrescimoDesconto As String = tipoAcrescDesc.Substring(0, 1)
            Dim valorAcrescDesconto As Decimal
            Dim valorAcrescimo As Decimal

            Dim printf As String = tipoAcrescDesc.Substring(1, 1)

            If tipoAcrescimoDesconto = "D" Then
                If printf = "$" Then
                    ' The value from ConverteValorDecimal is rounded to two decimals. Replace
                    ' strips the grouping dots FormatNumber may add before Convert.ToDecimal
                    ' parses it, so where ',' is the decimal separator '1.234,50' becomes
                    ' '1234,50', that is 1234.50.
                    valorAcrescDesconto = Convert.ToDecimal(FormatNumber(ConverteValorDecimal(valorAcrescDesc), 2).Replace(".", ""))
                End If
            ElseIf tipoAcrescimoDesconto = "A" Then
                If printf = "$" Then
                    valorAcrescimo = Convert.ToDecimal(FormatNumber(ConverteValorDecimal(valorAcrescDesc), 2).Replace(".", ""))
                End If
            End If


            ' The quantity is moved to ',' decimals before conversion. For qtde_tipo 'I', Int
            ' truncates it, so '2.7' becomes '2', and anything above 9999 is capped at 9999. Any
            ' other type keeps three decimals, so '1.5' becomes '1,500', and anything above
            ' 9999.999 is replaced by 9999.
            qtde = qtde.Replace(".", ",")
            If "I".Equals(qtde_tipo) Then
                qtde = FormatNumber(Int(qtde), 0)
                qtde = qtde.Replace(".", "")
                If CInt(qtde) > 9999 Then qtde = 9999
            Else
                qtde = FormatNumber(CDbl(qtde), 3)
                qtde = qtde.Replace(".", "")
                If CDbl(qtde) > 9999.999 Then qtde = 9999
            End If

            ' The same decimal count formats the unit price and is passed to the DLL as
            ' CasasDecimais, so the two stay in step. A non-numeric valor_unitario_decimais throws
            ' from CInt.
            valor_unitario = FormatNumber(valor_unitario.Replace(".", ","), CInt(valor_unitario_decimais))

            descricao = Replace(descricao, "<BR>", ControlChars.CrLf)
            ' The description, with <BR> turned into CrLf, is sent here and again as the descricao
            ' argument of Daruma_FI_VendeItem. This call's reply is not checked, so a failure here
            ' does not stop the sale.
            Daruma_FI_AumentaDescricaoItem(descricao)
            gravaLog("Daruma_FI_AumentaDescricaoItem", "[" & descricao & "]", "-", "Aumentando descrição do ítem em até 200 caracteres", gravaLogI, LogType.Information)

            ' Keeps at most two characters of the unit. It pads first so short or empty text does
            ' not make Substring throw. 'LITRO' becomes 'LI', 'K' stays 'K' after the trim, and ''
            ' stays ''.
            stringAux = unidade_medida.PadRight(2, CChar(" ")).Substring(0, 2).Trim
            Daruma_FI_UsaUnidadeMedida(stringAux)
            gravaLog("Daruma_FI_UsaUnidadeMedida", "[" & unidade_medida.PadRight(2, CChar(" ")).Substring(0, 2).Trim & "]", "-", "-", gravaLogI, LogType.Information)

            ' Only the discount goes to Daruma_FI_VendeItem. For 'A' it stays 0, and the surcharge
            ' is applied after the sale through Fendatra_AcresceItem.
            stringAux = valorAcrescDesconto.ToString
            retorno = Daruma_FI_VendeItem( _
            Codigo, descricao, Aliquota, qtde_tipo, qtde, CInt(valor_unitario_decimais), valor_unitario, printf, stringAux)
            gravaLog("Daruma_FI_VendeItem", "[" & Codigo & "], [" & descricao & "], [" & Aliquota & "], [" & qtde_tipo & "], [" & qtde & "], [" & valor_unitario_decimais & "], [" & valor_unitario & "], [" & printf & "], [" & valorAcrescDesconto & "]", retorno.ToString, "Retorno da impressora; Vendendo item;", gravaLogI, LogType.Information)

            'Como impressoras Daruma não Fiscal não têm comando específico para desconto no acrescimo
            If retorno = 1 And tipoAcrescimoDesconto = "A" Then
                ' The proxy reads the last printed item number into a 3-character buffer, and that
                ' text becomes the item number for the surcharge. The surcharge's raw code
                ' replaces the sale's code, so the value mapped below reports the surcharge, not
                ' the sale.
                Dim proxy As New DarumaProxy(False)
                Dim numeroItem As New StringBuilder(3)
                proxy.rRetornarInformacao_ECF_Daruma(DarumaInfo.UltimoItemImpresso, numeroItem)
                retorno = Fendatra_AcresceItem( _
                    numeroItem.ToString _
                    , printf _
                    , valorAcrescimo)
            End If

            Return Fendatra_TrataRetorno(retorno)

        End Function

        ''' <summary>
        ''' Overload that also takes a TipoAliquota. IndiceAliquota returns 0 for every input, so
        ''' the check below always keeps the Aliquota text. The call then forwards to the other
        ''' overload with Percentual_desconto as the amount and tipo_desconto as the two-character
        ''' type.
        ''' </summary>
        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, ByVal Aliquota As String, ByVal tipo_aliquota As TipoAliquota, ByVal Percentual_desconto As String, ByVal unidade_medida As String, ByVal tipo_desconto As String) As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_VendeItem

            Dim retorno As String
            Dim aux As Integer

            retorno = IndiceAliquota(Aliquota, tipo_aliquota)
            aux = 0
            ' Text that is not an integer, or is 0, keeps the original Aliquota. Only a non-zero
            ' integer index would be sent in its place.
            If Not (Integer.TryParse(retorno, aux) = True) Or aux = 0 Then

                retorno = Aliquota

            End If

            Return Fendatra_VendeItem(Codigo, descricao, qtde, qtde_tipo, valor_unitario, valor_unitario_decimais, retorno, Percentual_desconto, unidade_medida, tipo_desconto)

        End Function

        ''' <summary>
        ''' Applies a surcharge to an item through DarumaFrameWork.dll and returns the raw code,
        ''' leaving the mapping to the caller. Both log calls pass True, so they are written
        ''' whatever gravaLogI holds. ValorAcrescimo becomes text in the current culture, so 12.5
        ''' arrives as '12,5' where ',' is the decimal separator.
        ''' </summary>
        Private Function Fendatra_AcresceItem(ByVal NumeroItem As String, ByVal TipoAcrescimo As String, ByVal ValorAcrescimo As Decimal) As Integer

            Dim retorno As Integer
            Dim tempString As String
            gravaLog("iCFLancarAcrescimoItem_ECF_Daruma", "[" & NumeroItem & "], [" & TipoAcrescimo & "], [" & ValorAcrescimo & "]", "-", "Entrando na função.", True, LogType.Information)
            tempString = ValorAcrescimo.ToString
            retorno = iCFLancarAcrescimoItem_ECF_Daruma(NumeroItem, TipoAcrescimo, tempString)
            ' Fendatra_TrataRetorno runs here only to build log text, but it still queries the
            ' printer's extended error or status.
            gravaLog("iCfLancarAcrescimoItem_ECF_Daruma", "[" & NumeroItem & "], [" & TipoAcrescimo & "], [" & ValorAcrescimo & "]", Fendatra_TrataRetorno(retorno), "Saindo da função", True, LogType.Information)

            Return retorno

        End Function

        ''' <summary>
        ''' Returns the Integer 0, which reaches the caller as the text '0' for every input. The
        ''' TipoAliquota overload of Fendatra_VendeItem treats that as no index.
        ''' </summary>
        Private Function IndiceAliquota(ByVal valor_aliquota As String, ByVal tipo_aliquota As ERP.ECF.TipoAliquota) As String

            Return 0

        End Function

        Public Function Fendatra_CancelaCupomFiscal() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_CancelaCupomFiscal

            Dim retorno As Integer
            Dim stringAux As New StringBuilder(3)

            retorno = Daruma_FI_CancelaCupom()
            gravaLog("Daruma_FI_CancelaCupom", "-", retorno.ToString, "Retorno da impressora; Cancelando cupom; Tipo de cupom: [" & stringAux.ToString & "]", gravaLogI, LogType.Information)

            Return Fendatra_TrataRetorno(retorno)

        End Function

        ''' <summary>
        ''' Cancels an item by number after strZero formats it with width 3.
        ''' Fendatra_CancelaUltimoItem instead cancels the previous item without a number.
        ''' </summary>
        Public Function Fendatra_CancelaItem(ByVal NumeroItem As String) As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_CancelaItem

            Dim retorno As Integer
            Dim tempString As String = strZero(NumeroItem, 3)
            retorno = Daruma_FI_CancelaItemGenerico(tempString)
            gravaLog("Fendatra_CancelaItem", "[" & strZero(NumeroItem, 3) & "]", retorno.ToString, "-", gravaLogI, LogType.Information)

            Return Fendatra_TrataRetorno(retorno)

        End Function

        Public Function Fendatra_CancelaUltimoItem() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_CancelaUltimoItem
            Return Fendatra_TrataRetorno(Daruma_FI_CancelaItemAnterior())
        End Function

        ''' <summary>
        ''' Reads fiscal memory between two dates. On thermal models, tipo_leitura 'C' sets the
        ''' full-read registry option to '1' and anything else sets it to '0'. Other models always
        ''' print the reading and return '', whatever tipo_leitura and impressao hold. Replies of
        ''' the print calls are not checked.
        ''' </summary>
        Public Function Fendatra_LeituraMemoriaFiscalPorData(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_LeituraMemoriaFiscalPorData

            If ImpressoraTermica() = True Then

                Dim finalCaminhoRetorno As String = "C:\Fendatra\"
                Dim caminhoRetorno As String = finalCaminhoRetorno & "RETORNO.TXT"
                Dim caminhoRetornoCopia As String = finalCaminhoRetorno & "RETORNO_COPIA.TXT"

                Dim tempString As String
                If tipo_leitura = "C" Then
                    tempString = "1"
                    Daruma_Registry_MFD_LeituraMFCompleta(tempString)
                    gravaLog("Daruma_Registry_MFD_LeituraMFCompleta", "[1]", "-", "-", gravaLogI, LogType.Information)
                Else
                    tempString = "0"
                    Daruma_Registry_MFD_LeituraMFCompleta(tempString)
                    gravaLog("Daruma_Registry_MFD_LeituraMFCompleta", "[0]", "-", "-", gravaLogI, LogType.Information)
                End If

                ' Only 'S' prints the reading and returns ''. Any other value, including lowercase
                ' 's', takes the serial path. That path points the DLL at C:\Fendatra\ and, after
                ' a successful read, copies RETORNO.TXT to RETORNO_COPIA.TXT.
                If impressao = "S" Then

                    Daruma_FI_LeituraMemoriaFiscalData(inicial, final)
                    gravaLog("Daruma_FI_LeituraMemoriaFiscalData", "[" & inicial & "], [" & final & "]", "-", "-", gravaLogI, LogType.Information)
                    Return ""

                Else

                    Daruma_Registry_Path(finalCaminhoRetorno)
                    gravaLog("Daruma_Registry_Path", "[" & finalCaminhoRetorno & "]", "-", "-", gravaLogI, LogType.Information)

                    ' Only a reply of 1 triggers the copy. The copy's path is returned without
                    ' checking that the file exists.
                    If Daruma_FI_LeituraMemoriaFiscalSerialData(inicial, final) = 1 Then

                        CopiaArquivoViaCMD(caminhoRetorno, caminhoRetornoCopia)

                        Return caminhoRetornoCopia

                    Else

                        Return ""

                    End If

                End If

            Else

                Daruma_FI_LeituraMemoriaFiscalData(inicial, final)
                gravaLog("Daruma_FI_LeituraMemoriaFiscalData", "[" & inicial & "], [" & final & "]", "-", "-", gravaLogI, LogType.Information)
                Return ""

            End If

        End Function

        ''' <summary>
        ''' Returns 1 without calling the printer.
        ''' </summary>
        Public Function Fendatra_LeituraXSerial() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_LeituraXSerial
            Return 1
        End Function

        ''' <summary>
        ''' Returns the Integer 1, which the String return type turns into '1', without calling the
        ''' printer.
        ''' </summary>
        Public Function Fendatra_InicioFimCOOsMFD() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_InicioFimCOOsMFD
            Return 1
        End Function

        ''' <summary>
        ''' Same flow as Fendatra_LeituraMemoriaFiscalPorData, but the range is reduction numbers
        ''' and the reduction-based DLL calls are used. The thermal serial path also logs the copy.
        ''' </summary>
        Public Function Fendatra_LeituraMemoriaFiscalPorReducao(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_LeituraMemoriaFiscalPorReducao

            If ImpressoraTermica() = True Then

                Dim finalCaminhoRetorno As String = "C:\Fendatra\"
                Dim caminhoRetorno As String = finalCaminhoRetorno & "RETORNO.TXT"
                Dim caminhoRetornoCopia As String = finalCaminhoRetorno & "RETORNO_COPIA.TXT"

                Dim tempString As String
                If tipo_leitura = "C" Then
                    tempString = "1"
                    Daruma_Registry_MFD_LeituraMFCompleta(tempString)
                    gravaLog("Daruma_Registry_MFD_LeituraMFCompleta", "[1]", "-", "-", gravaLogI, LogType.Information)
                Else
                    tempString = "0"
                    Daruma_Registry_MFD_LeituraMFCompleta(tempString)
                    gravaLog("Daruma_Registry_MFD_LeituraMFCompleta", "[0]", "-", "-", gravaLogI, LogType.Information)
                End If

                If impressao = "S" Then

                    Daruma_FI_LeituraMemoriaFiscalReducao(inicial, final)
                    gravaLog("Daruma_FI_LeituraMemoriaFiscalReducao", "[" & inicial & "], [" & final & "]", "-", "-", gravaLogI, LogType.Information)
                    Return ""

                Else

                    Daruma_Registry_Path(finalCaminhoRetorno)
                    gravaLog("Daruma_Registry_Path", "[" & finalCaminhoRetorno & "]", "-", "-", gravaLogI, LogType.Information)

                    If Daruma_FI_LeituraMemoriaFiscalSerialReducao(inicial, final) = 1 Then

                        CopiaArquivoViaCMD(caminhoRetorno, caminhoRetornoCopia)
                        gravaLog("CopiaArquivoViaCMD", "[" & caminhoRetorno & "], [" & caminhoRetornoCopia & "]", "-", "-", gravaLogI, LogType.Information)

                        Return caminhoRetornoCopia

                    Else

                        Return ""

                    End If

                End If

            Else

                Daruma_FI_LeituraMemoriaFiscalReducao(inicial, final)
                gravaLog("Daruma_FI_LeituraMemoriaFiscalReducao", "[" & inicial & "], [" & final & "]", "-", "-", gravaLogI, LogType.Information)
                Return ""

            End If

        End Function


        ''' <summary>
        ''' Thermal printers only. Downloads the MFD range into C:\Fendatra and returns the path of
        ''' a copy, or ''. Any tipo_filtros other than 'C' means dates sent as dd/MM/yy, unlike the
        ''' ddMMyyyy used by the AtoCotepe methods.
        ''' </summary>
        Public Function Fendatra_EspelhoMFD(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String) As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_EspelhoMFD

            If ImpressoraTermica() = True Then

                Dim pasta As String = "C:\Fendatra\"
                Dim nomeArquivo As String = pasta & "retorno.txt"
                Dim nomeArquivoCopia As String = pasta & "retorno_copia.txt"

                Dim retorno As Integer

                If tipo_filtros = "C" Then
                    ' COO bounds are parsed as integers and zero-padded to six digits, so '123'
                    ' becomes '000123'. Non-numeric text throws FormatException before the DLL is
                    ' called.
                    inicial = Integer.Parse(inicial).ToString.PadLeft(6, CChar("0"))
                    final = Integer.Parse(final).ToString.PadLeft(6, CChar("0"))
                Else
                    inicial = Convert.ToDateTime(inicial).ToString("dd/MM/yy")
                    final = Convert.ToDateTime(final).ToString("dd/MM/yy")
                End If

                ' The download writes into the folder set here, and the result file is looked up
                ' there as retorno.txt.
                Daruma_Registry_Path(pasta)
                gravaLog("Daruma_Registry_Path", "[" & pasta & "]", "-", "-", gravaLogI, LogType.Information)

                retorno = Daruma_FIMFD_DownloadDaMFD(inicial, final)
                gravaLog("Daruma_FIMFD_DownloadDaMFD", "[" & inicial & "], [" & final & "]", retorno.ToString, "-", gravaLogI, LogType.Information)

                ' And does not short-circuit, so File.Exists runs even when the DLL failed. The
                ' copy is made only when the reply is 1 and the file exists. -109 and -110 show
                ' their own messages, and any other failure returns '' with no message.
                If retorno = 1 And File.Exists(nomeArquivo) Then

                    CopiaArquivoViaCMD(nomeArquivo, nomeArquivoCopia)
                    gravaLog("CopiaArquivoViaCMD", "[" & nomeArquivo & "], [" & nomeArquivoCopia & "]", "-", "-", gravaLogI, LogType.Information)
                    Return nomeArquivoCopia

                Else

                    If retorno = -109 Then

                        MsgBox("Período final é maior do que a última Redução Z emitida. Por favor, selecione outro período.")

                    ElseIf retorno = -110 Then

                        MsgBox("O período informado não possui movimentação. Por favor selecione um período onde exista movimentação.")

                    End If
                    Return ""

                End If

            Else

                Return ""

            End If

        End Function

        ''' <summary>
        ''' Thermal printers only. Generates the AtoCotepe file through the DLL in C:\Fendatra and
        ''' returns the path of the renamed copy, or ''. Throws for an unknown tipo_geracao or when
        ''' the serial number cannot be read.
        ''' </summary>
        Public Function Fendatra_AtoCotepe1704(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String, ByVal tipo_geracao As Integer) As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_AtoCotepe1704

            If ImpressoraTermica() = False Then

                Return ""

            Else

                Dim pasta As String = "C:\Fendatra\"
                Dim NomeArquivoBinario As String
                Dim NomeArquivoRetorno As String = pasta & "ATOCOTEPE_DARUMA.TXT"


                Dim tipoArquivo As String
                Dim numeroSerie As String
                Dim retorno As Integer

                ' Maps 0, 1 and 2 to the type text handed to GeraNomeArquivoAtoCotepe1704. This
                ' check and the serial-number check both run before any registry change, so a
                ' rejected call leaves the DLL settings as they were.
                Select Case tipo_geracao
                    Case 0
                        tipoArquivo = "MF"
                    Case 1
                        tipoArquivo = "MFD"
                    Case 2
                        tipoArquivo = "TDM"
                    Case Else
                        Throw New ArgumentException( _
                            "O tipo de geração especificado não é válido.")
                End Select

                numeroSerie = Fendatra_NumeroSerieImpressora()
                If String.IsNullOrEmpty(numeroSerie) Then
                    Throw New Exception( _
                        "Não foi possível obter o número de série da impressora.")
                End If

                NomeArquivoBinario = GeraNomeArquivoAtoCotepe1704(tipoArquivo, numeroSerie, pasta)

                'Coloca pasta padrão para gerar os arquivos
                Daruma_Registry_AlterarRegistry("AtoCotepe", "Path", pasta)
                gravaLog("Daruma_Registry_AlterarRegistry", "[AtoCotepe], [Path], [" & pasta & "]", "-", "-", gravaLogI, LogType.Information)

                ' Beep is set to '0' before generation. Both registry replies are ignored.
                Daruma_Registry_AlterarRegistry("AtoCotepe", "Beep", "0")
                gravaLog("Daruma_Registry_AlterarRegistry", "[AtoCotepe], [Beep], [0]", "-", "-", gravaLogI, LogType.Information)

                ' Only 'C' selects a COO range. Any other tipo_filtros, including '', is treated
                ' as dates.
                If tipo_filtros = "C" Then

                    inicial = Integer.Parse(inicial).ToString.PadLeft(6, CChar("0"))
                    final = Integer.Parse(final).ToString.PadLeft(6, CChar("0"))
                    retorno = Daruma_FIMFD_GerarAtoCotepePafCOO(inicial, final)

                Else

                    ' Dates go to the DLL as ddMMyyyy. Convert.ToDateTime parses with the current
                    ' culture, and unparsable text throws after the registry keys have already
                    ' changed.
                    inicial = Convert.ToDateTime(inicial).ToString("ddMMyyyy")
                    final = Convert.ToDateTime(final).ToString("ddMMyyyy")
                    retorno = Daruma_FIMFD_GerarAtoCotepePafData(inicial, final)

                End If

                ' The DLL output is expected as ATOCOTEPE_DARUMA.TXT in C:\Fendatra\. It is copied
                ' to the generated name, and the original is deleted with any error ignored.
                ' RemoveLinhaEad then edits the copy before its path is returned.
                If retorno = 1 And File.Exists(NomeArquivoRetorno) Then

                    CopiaArquivoViaCMD(NomeArquivoRetorno, NomeArquivoBinario)
                    gravaLog("CopiaArquivoViaCMD", "[" & NomeArquivoRetorno & "], [" & NomeArquivoBinario & "]", "-", "-", gravaLogI, LogType.Information)
                    Try
                        File.Delete(NomeArquivoRetorno)
                    Catch
                    End Try
                    RemoveLinhaEad(NomeArquivoBinario)
                    Return NomeArquivoBinario
                Else

                    If retorno = -109 Then

                        MsgBox("Período final é maior do que a última Redução Z emitida. Por favor, selecione outro período.")

                    ElseIf retorno = -110 Then

                        MsgBox("O período informado não possui movimentação. Por favor selecione um período onde exista movimentação.")

                    End If

                    Return ""

                End If

            End If

        End Function

        ''' <summary>
        ''' Binary-file variant. Only TipoArquivoAtoCotepe1704.MFD goes ahead; MF and TDM return ''
        ''' before any DLL call, and non-thermal models also return ''. Setup and range formatting
        ''' match Fendatra_AtoCotepe1704. The result is every .mfd file found in C:\Fendatra\,
        ''' copied into destino_arquivos under the generated base name and then deleted from the
        ''' source folder.
        ''' </summary>
        Public Function Fendatra_AtoCotepe1704Binario(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As ERP.ECF.TipoFiltroAtoCotepe1704, ByVal tipo_geracao As ERP.ECF.TipoArquivoAtoCotepe1704, ByVal destino_arquivos As String) As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_AtoCotepe1704Binario

            If ImpressoraTermica() = False Then

                Return ""

            Else

                Dim pasta As String = "C:\Fendatra\"
                Dim NomeArquivoRetorno As String = pasta & "ATOCOTEPE_DARUMA.TXT"
                Dim retorno As Integer
                Dim tipoArquivo As String

                Select Case tipo_geracao
                    Case TipoArquivoAtoCotepe1704.MF
                        Return ""
                    Case TipoArquivoAtoCotepe1704.MFD
                        tipoArquivo = "MFD"
                    Case TipoArquivoAtoCotepe1704.TDM
                        Return ""
                    Case Else
                        Throw New ArgumentException( _
                            "O tipo de geração especificado não é válido.")
                End Select


                Dim numeroSerie As String = Fendatra_NumeroSerieImpressora()
                If String.IsNullOrEmpty(numeroSerie) Then
                    Throw New Exception( _
                        "Não foi possível obter o número de série da impressora.")
                End If

                Dim NomeArquivoBinario As String = GeraNomeArquivoAtoCotepe1704(tipoArquivo, numeroSerie, pasta)
                ' Keeps only the file name from the generated path, the text after the last '\'.
                Dim nomeAdaptado As String = NomeArquivoBinario.Split("\")(NomeArquivoBinario.Split("\").Length - 1)

                'Coloca pasta padrão para gerar os arquivos
                Daruma_Registry_AlterarRegistry("AtoCotepe", "Path", pasta)
                gravaLog("Daruma_Registry_AlterarRegistry", "[AtoCotepe], [Path], [" & pasta & "]", "-", "-", gravaLogI, LogType.Information)

                Daruma_Registry_AlterarRegistry("AtoCotepe", "Beep", "0")
                gravaLog("Daruma_Registry_AlterarRegistry", "[AtoCotepe], [Beep], [0]", "-", "-", gravaLogI, LogType.Information)

                ' Any TipoFiltroAtoCotepe1704 other than COO is treated as a date range.
                If tipo_filtros = TipoFiltroAtoCotepe1704.COO Then

                    inicial = Integer.Parse(inicial).ToString.PadLeft(6, CChar("0"))
                    final = Integer.Parse(final).ToString.PadLeft(6, CChar("0"))
                    retorno = Daruma_FIMFD_GerarAtoCotepePafCOO(inicial, final)

                Else

                    inicial = Convert.ToDateTime(inicial).ToString("ddMMyyyy")
                    final = Convert.ToDateTime(final).ToString("ddMMyyyy")
                    retorno = Daruma_FIMFD_GerarAtoCotepePafData(inicial, final)

                End If

                If retorno = 1 And File.Exists(NomeArquivoRetorno) Then

                    ' Drops the last four characters of the name, so 'ABC.TXT' becomes 'ABC'.
                    ' destino_arquivos is concatenated directly, so it must end with a path
                    ' separator.
                    nomeAdaptado = nomeAdaptado.Substring(0, nomeAdaptado.Length - 4)
                    Dim CaminhoDestino As String = ""
                    ' Takes every .mfd file in C:\Fendatra, not only those from this call.
                    ' Directory.GetFiles gives no guaranteed order, so the (1), (2) suffixes are
                    ' not tied to any file sequence.
                    Dim ArqsGeradosPorData() As String = Directory.GetFiles(pasta, "*.mfd")
                    ' With several files, each gets a 1-based suffix: three files become
                    ' name(1).mfd, name(2).mfd and name(3).mfd, and the path returned is the last
                    ' one written. The Else branch expects at least one .mfd file. File.Copy
                    ' without overwrite throws when a destination already exists.
                    If ArqsGeradosPorData.Length > 1 Then
                        'Se forem gerados vários arquivos, seus nomes deveram conter o sufixo sequencial (1), (2), etc. 
                        For i As Integer = 1 To ArqsGeradosPorData.Length
                            CaminhoDestino = destino_arquivos & nomeAdaptado & "(" & i.ToString & ").mfd"
                            File.Copy(ArqsGeradosPorData(i - 1), CaminhoDestino)
                        Next
                    Else
                        CaminhoDestino = destino_arquivos & nomeAdaptado & ".mfd"
                        File.Copy(ArqsGeradosPorData(0), CaminhoDestino)
                    End If
                    ' All deletes share one Try, so the first failing delete silently leaves the
                    ' remaining source files in place.
                    Try
                        File.Delete(NomeArquivoRetorno)
                        ' Depois de copiados, os arquivos da pasta origem são excluídos.
                        For Each arq In ArqsGeradosPorData
                            File.Delete(arq)
                        Next
                    Catch
                    End Try

                    Return CaminhoDestino

                Else

                    If retorno = -109 Then

                        MsgBox("Período final é maior do que a última Redução Z emitida. Por favor, selecione outro período.")

                    ElseIf retorno = -110 Then

                        MsgBox("O período informado não possui movimentação. Por favor selecione um período onde exista movimentação.")

                    End If

                    Return ""

                End If

            End If

        End Function
        ''' <summary>
        ''' Generates an AtoCotepe file for a single day on thermal models. Returns the path of a
        ''' '_copia' copy after RemoveLinhaEad, or ''. The expected DLL file name is built before
        ''' generation from 'DR100001', the last five characters of the serial number, and the day,
        ''' month and two-digit year passed through NumeroFormatoCat52. A serial number shorter than
        ''' five characters, including '', makes Substring throw.
        ''' </summary>
        Public Function Fendatra_Cat52(ByVal data As String) As String Implements ERP.ECF.IImpressora.Fendatra_Cat52

            If ImpressoraTermica() = True Then

                Dim pasta As String = "C:\Fendatra\"
                Dim DtBase As Date = Convert.ToDateTime(data)
                Dim numeroSerie As String = Fendatra_NumeroSerieImpressora()
                Dim NomeArquivoRetorno As String = pasta
                Dim retorno As Integer

                ' The year digits are characters 3–4 of the four-digit year text, passed through
                ' CInt, so a year ending in 07 reaches NumeroFormatoCat52 as 7.
                NomeArquivoRetorno = NomeArquivoRetorno & String.Format("DR100001{0}.{1}{2}{3}", numeroSerie.Substring(numeroSerie.Length - 5, 5), NumeroFormatoCat52(DtBase.Day), NumeroFormatoCat52(DtBase.Month), NumeroFormatoCat52(CInt(DtBase.Year.ToString.Substring(2, 2))))
                Dim NomeArquivoRetornoFinal As String = NomeArquivoRetorno & "_copia"

                Daruma_Registry_AlterarRegistry("AtoCotepe", "Path", pasta)
                gravaLog("Daruma_Registry_AlterarRegistry", "[AtoCotepe], [Path], [" & pasta & "]", "-", "-", gravaLogI, LogType.Information)

                Daruma_Registry_AlterarRegistry("AtoCotepe", "Beep", "0")
                gravaLog("Daruma_Registry_AlterarRegistry", "[AtoCotepe], [Beep], [0]", "-", "-", gravaLogI, LogType.Information)

                data = DtBase.ToString("ddMMyyyy")
                ' The same date is sent as both start and end, so only that day is covered.
                retorno = Daruma_FIMFD_GerarAtoCotepeData(data, data)
                gravaLog("Daruma_FIMFD_GerarAtoCotepeData", "[" & data & ", " & data & "]", "-", retorno, gravaLogI, LogType.Information)

                If retorno = 1 And File.Exists(NomeArquivoRetorno) Then

                    CopiaArquivoViaCMD(NomeArquivoRetorno, NomeArquivoRetornoFinal)
                    gravaLog("CopiaArquivoViaCMD", "[" & NomeArquivoRetorno & "], [" & NomeArquivoRetornoFinal & "]", "-", "-", gravaLogI, LogType.Information)
                    RemoveLinhaEad(NomeArquivoRetornoFinal)
                    Return NomeArquivoRetornoFinal
                Else

                    If retorno = -109 Then

                        MsgBox("Período final é maior do que a última Redução Z emitida. Por favor, selecione outro período.")

                    ElseIf retorno = -110 Then

                        MsgBox("O período informado não possui movimentação. Por favor selecione um período onde exista movimentação.")

                    End If

                    Return ""

                End If

            Else

                Return ""

            End If

        End Function

        Public Function Fendatra_LeituraX() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_LeituraX
            Return Fendatra_TrataRetorno(Daruma_FI_LeituraX())
        End Function

        ''' <summary>
        ''' Reads the COO pair before issuing the reduction and keeps the first value for
        ''' Fendatra_DadosUltimaReducao. If that read fails, the value from an earlier call on this
        ''' instance stays.
        ''' </summary>
        Public Function Fendatra_ReducaoZ() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_ReducaoZ

            Dim data As String()
            Dim retorno As Integer
            ' Each buffer is pre-filled with six spaces, so it starts with length 6 for the DLL to
            ' write into.
            Dim cooInicialMovimentacaoS As StringBuilder = New StringBuilder(StrDup(6, " "))
            Dim cooInicialMovimentacaoF As StringBuilder = New StringBuilder(StrDup(6, " "))

            retorno = Daruma_FI_COO(cooInicialMovimentacaoS, cooInicialMovimentacaoF)
            Dim cooInicialVal As Integer
            gravaLog("Daruma_FI_COO", "[" & cooInicialMovimentacaoS.ToString & "], [" & cooInicialMovimentacaoF.ToString & "]", retorno, "-", gravaLogI, LogType.Information)
            If retorno = 1 Then
                If Integer.TryParse(cooInicialMovimentacaoS.ToString, cooInicialVal) Then _cooInicialMovimentacao = cooInicialVal.ToString
            End If

            ' The reduction is stamped with the computer's clock, not the printer's. 'ddMMyy
            ' HHmmss' is split at the space into the date and time arguments.
            data = Split(DateTime.Now.ToString("ddMMyy HHmmss"), " ")
            Return Fendatra_TrataRetorno(Daruma_FI_ReducaoZ(data(0), data(1)))

        End Function

        ''' <summary>
        ''' Returns the code from Fendatra_ReducaoZ unchanged when the reduction fails, so 1 or -2.
        ''' When the reduction maps to 0, daylight-saving setup runs next, and the result becomes 2
        ''' if the printer accepted it or 3 if not. A successful call never returns 0, so callers
        ''' must read 2 as full success.
        ''' </summary>
        Public Function Fendatra_ReducaoZ(ByVal ativarHorarioVerao As Boolean) As Integer Implements ERP.ECF.IImpressora.Fendatra_ReducaoZ
            Dim retornoHorarioVerao As Integer = 0
            Dim retornoReducao As Integer
            retornoReducao = Fendatra_ReducaoZ()
            If retornoReducao = 0 Then
                ' IIf yields 0 when Fendatra_ConfigurarHorarioVerao returns True and 1 otherwise,
                ' and 2 is always added on top: 0 + 0 + 2 = 2, or 0 + 1 + 2 = 3.
                retornoHorarioVerao += IIf(Fendatra_ConfigurarHorarioVerao(ativarHorarioVerao), 0, 1) + 2 'Por alguma razão a impressora já configura um dia à frente
            End If
            Return (retornoReducao + retornoHorarioVerao)

        End Function

        ''' <summary>
        ''' Returns the raw DLL code, not mapped through Fendatra_TrataRetorno.
        ''' </summary>
        Protected Overrides Function ImprimirTexto(ByVal texto As String) As Integer
            Return Daruma_FI_RelatorioGerencial(texto)
        End Function

        ''' <summary>
        ''' Prints a Code 128 barcode by wrapping the upper-cased code in the tag markup shown. The
        ''' markup goes to Daruma_DUAL_ImprimirTexto with aguardaTermino 0, and the raw DLL status
        ''' is returned without Fendatra_TrataRetorno.
        ''' </summary>
        Protected Overrides Function ImprimirCodigoBarras(ByVal codigo As String) As Integer
            Dim status As Integer = 0

            Dim temp As String = _
            String.Format("<code128><h60><w2><txt>{0}</txt></w2></h60></code128>", UCase(codigo))
            status = Daruma_DUAL_ImprimirTexto(temp, 0)
            gravaLog("Daruma_DUAL_ImprimirTexto", _
                String.Format("<code128><h60><w2><txt>{0}</txt></w2></h60></code128>", UCase(codigo)), _
                status.ToString, _
                String.Empty, _
                gravaLogI, LogType.Information)
            Return status

        End Function

        ''' <summary>
        ''' Builds a semicolon-separated summary of the last Z reduction. It uses the block from
        ''' RetornaInformacao '140' plus the ECF number, serial number, and reduction date and time.
        ''' Each of these is checked in that order, and the first failure returns an '[ERRO]'
        ''' message instead. Positions below are 1-based Mid offsets into the block. The
        ''' 14-character amounts go through Double.Parse as written, with no division by 100.
        ''' </summary>
        Public Function Fendatra_DadosUltimaReducao(ByVal StrCaminhoArquivo As String) As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_DadosUltimaReducao

            Dim cont, cont2 As Integer

            Dim status As Integer
            Dim DadosReducao As New StringBuilder(1164)
            Dim TipoUltimaReducao As New StringBuilder(500)
            Dim DataUltimaRed As New StringBuilder(6),
                HoraUltimaRed As New StringBuilder(6)
            Dim stringAux As String = ""

            If ImpressoraTermica() = True Then

                ' The 1164-character buffer must hold the whole block. The Mid offsets used below
                ' reach position 940.
                status = Daruma_FIMFD_RetornaInformacao("140", DadosReducao)
                gravaLog("Daruma_FIMFD_RetornaInformacao", "[140], [" & DadosReducao.ToString & "]", status.ToString, "Requisita dados da Redução Z da impressora", gravaLogI, LogType.Information)

                If status <> 1 Then Return "[ERRO] Não foi possível requisitar os dados da Redução Z da impressora"

                Dim numeroECF As String = Fendatra_NumeroECF()
                gravaLog("Fendatra_NumeroECF", "-", numeroECF.ToString, "Verificando número ECF", gravaLogI, LogType.Information)

                If numeroECF = "" Then Return "[ERRO] Não foi possível verificar o número de ECF da impressora"

                Dim numeroSerie As String = Fendatra_NumeroSerieImpressora()
                gravaLog("Fendatra_NumeroSerieImpressora", "-", numeroSerie.ToString, "Verificando número de série da impressora", gravaLogI, LogType.Information)

                If numeroSerie = "" Then Return "[ERRO] Não foi possível verificar o número de série da impressora"

                status = Daruma_FI_DataHoraReducao(DataUltimaRed, HoraUltimaRed)
                gravaLog("Daruma_FI_DataHoraReducao", "[" & DataUltimaRed.ToString & "], [" & HoraUltimaRed.ToString & "]", status.ToString, "Requisitando a data e a hora da última Redução Z", gravaLogI, LogType.Information)

                If status <> 1 Then Return "[ERRO] Não foi possível requisitar a data e hora da última Redução Z"

                '---------------------------------------------------------------------------------------------------------------
                '---------------------------------------------------------------------------------------------------------------
                '---------------------------------------------------------------------------------------------------------------

                'PRIMEIRO TOTALIZADOR -> CMV
                Dim TotalizadorCMV As Double
                TotalizadorCMV = 0
                ' Sixteen slots are walked. Each has a one-character flag every 5 positions from
                ' 843 and a 14-character amount every 14 positions from 129. Slot k pairs flag
                ' 843+5k with amount 129+14k, so the last slot, k = 15, reads flag 918 and amount
                ' 339–352, and cont reaching 923 ends the loop. Amounts in slots flagged '1' are
                ' summed here.
                cont = 843 'CORRESPONDE A UNIDADE DA PRIMEIRA ALIQUOTA
                cont2 = 129 'PRIMEIRO TOTALIZADOR NA LISTAGEM.
                Do While cont < 923
                    If Mid(DadosReducao.ToString, cont, 1) = "1" Then
                        TotalizadorCMV = TotalizadorCMV + (Double.Parse(Mid(DadosReducao.ToString, cont2, 14)))
                    End If
                    cont = cont + 5
                    cont2 = cont2 + 14
                Loop
                ' Three fixed 14-character amounts, at 381, 353 and 409, are added after the slot
                ' loop. A block shorter than these offsets gives Mid an empty result, and
                ' Double.Parse throws on it.
                TotalizadorCMV = TotalizadorCMV + (Double.Parse(Mid(DadosReducao.ToString, 381, 14))) 'CANCELAMENTOS
                TotalizadorCMV = TotalizadorCMV + (Double.Parse(Mid(DadosReducao.ToString, 353, 14))) 'DESCONTO
                TotalizadorCMV = TotalizadorCMV + (Double.Parse(Mid(DadosReducao.ToString, 409, 14))) 'ACRESCIMO

                'SEGUNDO TOTALIZADOR -> MARGEM
                Dim TotalizadorMargem As Double
                ' Same walk as above, this time summing slots flagged '2', plus the fixed amounts
                ' at 465, 437 and 493.
                TotalizadorMargem = 0
                cont = 843       'CORRESPONDE A UNIDADE DA PRIMEIRA ALIQUOTA
                cont2 = 129 'PRIMEIRO TOTALIZADOR NA LISTAGEM.
                Do While cont < 923
                    If Mid(DadosReducao.ToString, cont, 1) = "2" Then
                        TotalizadorMargem = TotalizadorMargem + (Double.Parse(Mid(DadosReducao.ToString, cont2, 14)))
                    End If
                    cont = cont + 5
                    cont2 = cont2 + 14
                Loop
                TotalizadorMargem = TotalizadorMargem + (Double.Parse(Mid(DadosReducao.ToString, 465, 14))) 'CANCELAMENTOS
                TotalizadorMargem = TotalizadorMargem + (Double.Parse(Mid(DadosReducao.ToString, 437, 14))) 'DESCONTO
                TotalizadorMargem = TotalizadorMargem + (Double.Parse(Mid(DadosReducao.ToString, 493, 14))) 'ACRESCIMO

                '---------------------------------------------------------------------------------------------------------------
                '---------------------------------------------------------------------------------------------------------------
                '---------------------------------------------------------------------------------------------------------------

                Dim FatBrutoDiario As Double
                FatBrutoDiario = 0

                ' FatBrutoDiario sums both totalizers and the four fixed amounts at 73, 87, 45 and
                ' 59. Those four are also reported on their own further down.
                FatBrutoDiario = FatBrutoDiario + TotalizadorCMV
                FatBrutoDiario = FatBrutoDiario + TotalizadorMargem

                '---------------------------------------------------------------------------------------------------------------
                '---------------------------------------------------------------------------------------------------------------
                '---------------------------------------------------------------------------------------------------------------

                FatBrutoDiario = FatBrutoDiario + (Double.Parse(Mid(DadosReducao.ToString, 73, 14)))
                FatBrutoDiario = FatBrutoDiario + (Double.Parse(Mid(DadosReducao.ToString, 87, 14)))

                FatBrutoDiario = FatBrutoDiario + (Double.Parse(Mid(DadosReducao.ToString, 45, 14)))
                FatBrutoDiario = FatBrutoDiario + (Double.Parse(Mid(DadosReducao.ToString, 59, 14)))

                'MONTANDO O RETORNO DOS TOTALIZADORES NA OPERAÇÃO -> DadosUltimaReducao
                stringAux = stringAux & (Mid(DataUltimaRed.ToString, 1, 4) & "20" & Mid(DataUltimaRed.ToString, 5, 2)) & ":" & (Mid(HoraUltimaRed.ToString, 1, 6)) & ";"
                ' The date field just before this one joins characters 1–4 of the reduction date,
                ' '20' and characters 5–6, so 'aabbcc' becomes 'aabb20cc', then ':' and the six
                ' time characters. Later fields follow in a fixed order that consumers split on
                ' ';', so inserting or moving a field shifts every later one.
                stringAux = stringAux & (Mid(DadosReducao.ToString, 1, 8)) & ";"                            'Contador_ReducaoZ
                stringAux = stringAux & numeroECF & ";"                                                     'ECF_Numero 
                stringAux = stringAux & numeroSerie & ";"                                                   'ECF_Fabricacao
                stringAux = stringAux & (Mid(DadosReducao.ToString, 923, 4)) & ";"                          'CRO
                stringAux = stringAux & (Mid(DadosReducao.ToString, 927, 4)) & ";"                          'NumeroCupomInicial
                ' _cooInicialMovimentacao is only set by Fendatra_ReducaoZ on this same instance.
                ' Otherwise it is Nothing and concatenates as an empty field, which keeps the
                ' field count intact.
                stringAux = stringAux & _cooInicialMovimentacao & ";"
                stringAux = stringAux & (Mid(DadosReducao.ToString, 935, 6)) & ";"                          'NumeroCupomFinal
                stringAux = stringAux & (Mid(DadosReducao.ToString, 9, 18)) & ";"                           'Venda_Bruta_Diaria 
                stringAux = stringAux & FatBrutoDiario.ToString & ";"                                       'GrandeTotal
                stringAux = stringAux & (Mid(DadosReducao.ToString, 73, 14)) & ";"                          'TOTAL_DESCONTO_ISSQN
                stringAux = stringAux & (Mid(DadosReducao.ToString, 45, 14)) & ";"                          'TOTAL_CANCELAMENTO_ISSQN
                stringAux = stringAux & TotalizadorMargem.ToString & ";"                                    'TOTAL_BASE_ICMS  (ISENTOS, NÃO TRIBUTADOS, CMV)
                stringAux = stringAux & (Mid(DadosReducao.ToString, 87, 14)) & ";"                          'TOTAL_ACRESCIMO_ISSQN
                stringAux = stringAux & (Mid(DadosReducao.ToString, 59, 14)) & ";"                          'TOTAL_CANCELAMENTO_ICMS
                stringAux = stringAux & TotalizadorCMV.ToString & ";"                                       'TOTAL_BASE_ISSQN  (SOMATORIO DAS ALIQUOTAS DE ISSQN)
                stringAux = stringAux & (Mid(DadosReducao.ToString, 101, 14)) & ";"                         'TOTAL_DESCONTO_ICMS
                stringAux = stringAux & (Mid(DadosReducao.ToString, 115, 14)) & ";"                         'TOTAL_ACRESCIMO_ICMS

                '------------------------------------------------------------------------------------------------------------------------------
                '------------------------------------------------------------------------------------------------------------------------------

                'RETORNANDO OS TOTALIZADORES QUE NÃO COMPONHA ALIQUOTAS (PROVAVELMENTE TOTALIZADORES PROGRAMADOS PELA LOJA)

                'LISTANDO TOTALIZADORES PROGRAMADOS SEM FORMA DE AGRUPAMENTO (CMV)

                cont = 843       'CORRESPONDE A UNIDADE DA PRIMEIRA ALIQUOTA
                cont2 = 129 'PRIMEIRO TOTALIZADOR NA LISTAGEM.

                ' Second-to-last part: each slot flagged '1' is written as the four characters
                ' after its flag, ':', then its amount, with entries joined by '|'. LimitarVirgula
                ' suppresses the separator before the first entry. Flags '1' in slots 0 and 2 give
                ' 'xxxx:amount0|yyyy:amount2'.
                Dim LimitarVirgula As Boolean = True

                Do While cont < 923

                    If (Mid(DadosReducao.ToString, cont, 1)) = "1" Then '"1"=> Totalizadores de ICMS Totalizados por aliquota

                        If LimitarVirgula = False Then stringAux = stringAux & "|"

                        stringAux = stringAux & (Mid(DadosReducao.ToString, cont + 1, 4)) & ":" & (Mid(DadosReducao.ToString, cont2, 14))

                        LimitarVirgula = False

                    End If

                    cont = cont + 5
                    cont2 = cont2 + 14

                Loop

                ' The three fixed amounts always follow with a leading '|'. When no slot is
                ' flagged '1', this part starts with '|I:'.
                stringAux = stringAux & "|I:" & (Mid(DadosReducao.ToString, 381, 14)) 'CANCELAMENTO
                stringAux = stringAux & "|F:" & (Mid(DadosReducao.ToString, 353, 14)) 'DESCONTO
                stringAux = stringAux & "|N:" & (Mid(DadosReducao.ToString, 409, 14)) 'ACRESCIMO

                stringAux = stringAux & ";"

                'LISTANDO TOTALIZADORES PROGRAMADOS SEM FORMA DE AGRUPAMENTO (MARGEM)

                cont = 843       'CORRESPONDE A UNIDADE DA PRIMEIRA ALIQUOTA
                cont2 = 129 'PRIMEIRO TOTALIZADOR NA LISTAGEM.
                ' Same listing for slots flagged '2'. This last part ends without a trailing ';'.
                LimitarVirgula = True

                Do While cont < 923
                    If (Mid(DadosReducao.ToString, cont, 1)) = "2" Then '"2"=> Totalizadores de ISSQN
                        If LimitarVirgula = False Then stringAux = stringAux & "|"
                        stringAux = stringAux & (Mid(DadosReducao.ToString, cont + 1, 4)) & ":" & (Mid(DadosReducao.ToString, cont2, 14))
                        LimitarVirgula = False
                    End If
                    cont = cont + 5
                    cont2 = cont2 + 14
                Loop

                stringAux = stringAux & "|I:" & (Mid(DadosReducao.ToString, 465, 14)) 'CANCELAMENTO
                stringAux = stringAux & "|F:" & (Mid(DadosReducao.ToString, 437, 14)) 'DESCONTO
                stringAux = stringAux & "|N:" & (Mid(DadosReducao.ToString, 493, 14)) 'ACRESCIMO

                Return (stringAux)

            Else

                Return "[ERRO] A impressora não suporta essa função."

            End If

        End Function

        ''' <summary>
        ''' The status text is fed to Fendatra_TrataRetorno as if it were a DLL code. '1' becomes 0
        ''' when the extended error is zero, '999' becomes -2, and any other value becomes 1.
        ''' Returns 2 when the status could not be read at all. Fendatra_NumeroCupomFiscal reads 0
        ''' as a coupon being open.
        ''' </summary>
        Public Function Fendatra_CupomFiscalAberto() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_CupomFiscalAberto

            Dim retorno As Integer
            Dim status As New System.Text.StringBuilder(2)

            Dim contaTentativa As Integer = 0

            ' Up to five attempts. After each failure, the fifth included, the thread sleeps 300
            ' ms, so a printer that never answers blocks for about 1.5 seconds before 2 is
            ' returned.
            Do
                contaTentativa += 1
                retorno = Daruma_FI_StatusCupomFiscal(status)
                gravaLog("Daruma_FI_StatusCupomFiscal", "[" & status.ToString & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
                If retorno <> 1 Then Thread.Sleep(BUFFERMAX)
            Loop While contaTentativa < 5 AndAlso retorno <> 1

            ' The Length check keeps an empty reply away from CInt.
            If retorno = 1 AndAlso status.Length > 0 Then
                Dim tempInt As Integer = CInt(status.ToString)
                Return Fendatra_TrataRetorno(tempInt)
            Else
                Return 2 'ERRO NA COMUNICAO COM A IMPRESSORA!
            End If

        End Function

        ''' <summary>
        ''' Returns the first six characters of the date buffer and of the time buffer, joined by
        ''' '###', or '' when the call fails. Substring requires both buffers to hold at least six
        ''' characters.
        ''' </summary>
        Public Function Fendatra_DataHora() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_DataHora
            Dim retorno As Integer
            Dim tempData As New StringBuilder(6)
            Dim tempHora As New StringBuilder(6)
            retorno = Daruma_FI_DataHoraImpressora(tempData, tempHora)
            gravaLog("Daruma_FI_DataHoraImpressora", "[" & tempData.ToString & "], [" & tempHora.ToString & "]", retorno.ToString, "-", gravaLogI, LogType.Information)

            If retorno = 1 Then
                Return tempData.ToString.Substring(0, 6) & "###" & tempHora.ToString.Substring(0, 6)
            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' Reads character 1, the most significant bit of the second status byte. '1' gives 0 and
        ''' '0' gives 1, so a byte of 128 or more reports 0.
        ''' </summary>
        Public Function Fendatra_FimDePapel() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_FimDePapel

            Dim stringRetorno As String = VerificaRetornoImpressora()
            gravaLog("VerificaRetornoImpressora", "-", stringRetorno, "-", gravaLogI, LogType.Information)

            If stringRetorno.Length = 16 Then
                If Mid(stringRetorno, 1, 1) = "1" Then
                    Return 0 'OK!
                Else
                    Return 1 'PAPEL ACABOU!
                End If
            Else
                Return 2 'ERRO NA COMUNICACAO COM A IMPRESSORA!
            End If
        End Function

        ''' <summary>
        ''' Reads character 2, the bit worth 64 in the second status byte. A byte of 64 gives
        ''' '01000000' and a return of 0. Every other case, including a failed read, gives 1.
        ''' </summary>
        Public Function Fendatra_PoucoPapel() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_PoucoPapel
            Dim stringRetorno As String = VerificaRetornoImpressora()
            gravaLog("VerificaRetornoImpressora", "-", stringRetorno, "-", gravaLogI, LogType.Information)
            If stringRetorno.Length = 16 AndAlso Mid(stringRetorno, 2, 1) = "1" Then
                Return 0 'POUCO PAPEL
            Else
                Return 1 'NAO ESTA POUCO PAPEL
            End If
        End Function

        ''' <summary>
        ''' Character 5 of the fiscal flags is the bit worth 8, so flags of 8 give '00001000' and a
        ''' return of 0. Text of any other length, which is what a failed read returns, gives 2.
        ''' </summary>
        Public Function Fendatra_ImpressoraBloqueada() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_ImpressoraBloqueada

            Dim stringRetorno As String = VerificaFlagsFiscais()
            gravaLog("VerificaFlagsFiscais", "-", stringRetorno, "-", gravaLogI, LogType.Information)

            If stringRetorno.Length = 8 Then
                If Mid(stringRetorno, 5, 1) = "1" Then
                    Return 0  'IMPRESSORA BLOQUEADA!
                Else
                    Return 1
                End If
            Else
                Return 2 'ERRO NA COMUNICACAO!
            End If

        End Function

        ''' <summary>
        ''' The trimmed flag '1' gives 0. Any other text gives 1, including an empty buffer after a
        ''' failed call, because the reply is not checked.
        ''' </summary>
        Public Function Fendatra_LeituraXPendente() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_LeituraXPendente
            Dim tempString As New StringBuilder(2)
            Daruma_FI_VerificaXPendente(tempString)
            gravaLog("Daruma_FI_VerificaXPendente", "[" & tempString.ToString & "]", "-", "-", gravaLogI, LogType.Information)
            If tempString.ToString.Trim = "1" Then
                Return 0 'LEITURA X
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Returns the counter as is while a coupon is open (Fendatra_CupomFiscalAberto = 0) and
        ''' minus 1 otherwise, including when that status check fails with 2. Returns '' when the
        ''' counter cannot be read.
        ''' </summary>
        Public Function Fendatra_NumeroCupomFiscal() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_NumeroCupomFiscal
            Dim tempRetorno As String
            Dim tempString As New StringBuilder(6)
            tempRetorno = Daruma_FI_NumeroCupom(tempString)
            gravaLog("Daruma_FI_NumeroCupom", "[" & tempString.ToString & "]", tempRetorno.ToString, "-", gravaLogI, LogType.Information)

            If tempRetorno = 1 Then
                ' This status check can add up to about 1.5 seconds of retries. For example, a
                ' counter of '000124' with no coupon open becomes 123 before strZero formats it to
                ' width 6. CInt needs the counter text to be numeric.
                tempRetorno = Fendatra_CupomFiscalAberto()
                Dim cupom As String
                If tempRetorno = 0 Then
                    cupom = tempString.ToString
                Else
                    cupom = (CInt(tempString.ToString) - 1).ToString
                End If
                Return strZero(cupom, 6)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Reads the register number into a 4-character buffer and formats it through strZero with
        ''' width 4. Returns '' on failure, which makes Fendatra_DadosUltimaReducao stop with an
        ''' error.
        ''' </summary>
        Public Function Fendatra_NumeroECF() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_NumeroECF
            Dim tempString As New StringBuilder(4)
            If Daruma_FI_NumeroCaixa(tempString) = 1 Then
                Return strZero(tempString.ToString, 4)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Thermal printers are asked first through RetornaInformacao '78'. On failure, or on other
        ''' models, the same 20-character buffer goes to Daruma_FI_NumeroSerie. Returns '' when both
        ''' fail, which Fendatra_VerificaImpressoraLigada reports as 1.
        ''' </summary>
        Public Function Fendatra_NumeroSerieImpressora() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_NumeroSerieImpressora

            Dim retorno As Integer
            Dim tempString As New StringBuilder(20)

            If ImpressoraTermica() Then

                retorno = Daruma_FIMFD_RetornaInformacao("78", tempString)
                gravaLog("Daruma_FIMFD_RetornaInformacao", "[78], [" & tempString.ToString & "]", retorno.ToString, "", gravaLogI, LogType.Information)

                If retorno = 1 Then
                    Return tempString.ToString.Trim
                End If

            End If

            retorno = Daruma_FI_NumeroSerie(tempString)
            gravaLog("Daruma_FI_NumeroSerie", "[" & tempString.ToString & "]", retorno.ToString, "", gravaLogI, LogType.Information)

            If retorno = 1 Then
                Return tempString.ToString.Trim
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Unlike Fendatra_LeituraXPendente, the flag is compared without Trim, so only the exact
        ''' text '1' gives 0.
        ''' </summary>
        Public Function Fendatra_ReducaoZPendente() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_ReducaoZPendente
            Dim tempString As New StringBuilder(2)
            Daruma_FI_VerificaZPendente(tempString)
            gravaLog("Daruma_FI_VerificaZPendente", "[" & tempString.ToString & "]", "-", "-", gravaLogI, LogType.Information)
            If tempString.ToString = "1" Then
                Return 0 'DEVE SER FEITA REDUCAO Z
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Returns the intervention counter formatted through strZero with width 4. The CRO case of
        ''' Fendatra_ObterContador returns the same DLL value unformatted.
        ''' </summary>
        Public Function Fendatra_Reinicio() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_Reinicio
            Dim tempString As New StringBuilder(4)
            If Daruma_FI_NumeroIntervencoes(tempString) = 1 Then
                Return strZero(tempString.ToString, 4)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' The 14-character reply is divided by 100, so '00000000012345' gives 123.45.
        ''' Double.ToString uses the current culture, and any ',' is then replaced so the result
        ''' uses '.', as in '123.45'. Whole values lose their decimals: 12300 gives '123'.
        ''' </summary>
        Public Function Fendatra_SubTotal() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_SubTotal
            Dim tempString As New StringBuilder(14)

            If Daruma_FI_SubTotal(tempString) = 1 Then
                Dim tempNumero As Double = (CDbl(tempString.ToString) / 100)
                Return tempNumero.ToString.Replace(",", ".") 'TROCANDO A VIRGULA POR PONTO PARA RETORNAR STRING SEPARADA PELO PONTO!!!
            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' Left-pads the reply with zeros to 18 characters and keeps the first 18, so '12345'
        ''' becomes '000000000000012345'. Returns '' on failure.
        ''' </summary>
        Overloads Function Fendatra_GrandeTotal() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_GrandeTotal
            Dim tempRetorno As Integer
            Dim tempString As New StringBuilder(18)
            tempRetorno = Daruma_FI_GrandeTotal(tempString)
            gravaLog("Daruma_FI_GrandeTotal", "[], [" & tempString.ToString, "-", "-", gravaLogI, LogType.Information)
            If tempRetorno <> 1 Then
                Return ""
            Else
                Return Trim(tempString.ToString.PadLeft(18, CChar("0")).Substring(0, 18))
            End If
        End Function

        ''' <summary>
        ''' COO reuses Fendatra_NumeroCupomFiscal, so it is minus 1 when no coupon is open. CRZ, CRO
        ''' and GNF ignore the DLL reply and return the buffer as filled, which is empty on failure.
        ''' CDC, NFC, GRG and CCF exist only on thermal printers and throw NotImplementedException
        ''' otherwise. Unknown names throw ArgumentException.
        ''' </summary>
        Overloads Function Fendatra_ObterContador(ByVal contador As String) As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_ObterContador

            ' One 6-character buffer serves every case. CDC keeps the first four characters, or
            ' gives '' when fewer came back. NFC pads to four, and GRG and CCF pad to six, so '12'
            ' becomes '000012'.
            Dim tempString As New StringBuilder(6)

            Select Case contador
                Case "COO"
                    Return Fendatra_NumeroCupomFiscal()
                Case "CRZ"
                    Daruma_FI_NumeroReducoes(tempString)
                    gravaLog("Daruma_FI_NumeroReducoes", "[], [" & tempString.ToString, "-", "-", gravaLogI, LogType.Information)
                    Return tempString.ToString
                Case "CRO"
                    Daruma_FI_NumeroIntervencoes(tempString)
                    gravaLog("Daruma_FI_NumeroIntervencoes", "[], [" & tempString.ToString, "-", "-", gravaLogI, LogType.Information)
                    Return tempString.ToString
                Case "GNF"
                    Daruma_FI_NumeroOperacoesNaoFiscais(tempString)
                    gravaLog("Daruma_FI_NumeroOperacoesNaoFiscais", "[], [" & tempString.ToString, "-", "-", gravaLogI, LogType.Information)
                    Return tempString.ToString
                Case "CDC"
                    If ImpressoraTermica() Then
                        Dim retorno = Daruma_FIMFD_RetornaInformacao("45", tempString)
                        gravaLog("Daruma_FIMFD_RetornaInformacao", "[45], [" & tempString.ToString, "-", "-", gravaLogI, LogType.Information)
                        If tempString.Length >= 4 Then
                            Return tempString.ToString.Substring(0, 4)
                        Else
                            Return ""
                        End If
                    Else
                        Throw New NotImplementedException("ECFs matriciais não possuem essa informação")
                    End If
                Case "NFC"
                    If ImpressoraTermica() Then
                        Dim retorno = Daruma_FIMFD_RetornaInformacao("37", tempString)
                        gravaLog("Daruma_FIMFD_RetornaInformacao", "[37], [" & tempString.ToString, "-", "-", gravaLogI, LogType.Information)
                        Return tempString.ToString.PadLeft(4, CChar("0")).Substring(0, 4)
                    Else
                        Throw New NotImplementedException("ECFs matriciais não possuem essa informação")
                    End If
                Case "GRG"
                    If ImpressoraTermica() Then
                        Dim retorno = Daruma_FIMFD_RetornaInformacao("33", tempString)
                        gravaLog("Daruma_FIMFD_RetornaInformacao", "[33], [" & tempString.ToString, "-", "-", gravaLogI, LogType.Information)
                        Return tempString.ToString.PadLeft(6, CChar("0")).Substring(0, 6)
                    Else
                        Throw New NotImplementedException("ECFs matriciais não possuem essa informação")
                    End If
                Case "CCF"
                    If ImpressoraTermica() Then
                        Dim retorno = Daruma_FIMFD_RetornaInformacao("30", tempString)
                        gravaLog("Daruma_FIMFD_RetornaInformacao", "[30], [" & tempString.ToString, "-", "-", gravaLogI, LogType.Information)
                        Return tempString.ToString.PadLeft(6, CChar("0")).Substring(0, 6)
                    Else
                        Throw New NotImplementedException("ECFs matriciais não possuem essa informação")
                    End If
                Case Else
                    Throw New ArgumentException("O contador especificado não é válido.")
            End Select
        End Function

        ''' <summary>
        ''' The 18-space string is the output buffer. After trimming, the last two digits become
        ''' decimals after ',', so '123456' gives '1234,56' and '100' gives '1,00'. A reply of '0',
        ''' or one shorter than three characters, gives ''.
        ''' </summary>
        Public Function Fendatra_VendaBruta() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_VendaBruta
            Dim tempString As String = Space(18)
            Daruma_FI_VendaBruta(tempString)
            Dim tempRetorno As String = tempString.Trim
            If tempRetorno <> "0" And tempRetorno.Length >= 3 Then
                Return tempRetorno.Substring(0, tempRetorno.Length - 2) & "," & tempRetorno.Substring(tempRetorno.Length - 2, 2)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' 'A' comes back only when the call succeeds and the flag is '0'. A failed call, or any
        ''' other flag, gives 'T'.
        ''' </summary>
        Public Function Fendatra_VerificaTruncamento() As String Implements Fendatra.ERP.ECF.IImpressora.Fendatra_VerificaTruncamento
            Dim fRetorno As Integer
            Dim sRetorno As New StringBuilder(1)
            fRetorno = Daruma_FI_VerificaTruncamento(sRetorno)
            gravaLog("Daruma_FI_VerificaTruncamento", "[" & sRetorno.ToString & "]", fRetorno.ToString, "-", gravaLogI, LogType.Information)
            If fRetorno = 1 AndAlso sRetorno.ToString.Trim = "0" Then
                Return "A"
            Else
                Return "T"
            End If
        End Function

        ''' <summary>
        ''' True maps to 1 and False to 0 for the DLL, and True is returned only for a DLL reply of
        ''' 1. Fendatra_ReducaoZ(Boolean) calls this after a successful reduction.
        ''' </summary>
        Public Function Fendatra_ConfigurarHorarioVerao(ByVal ativar As Boolean) As Boolean Implements Fendatra.ERP.ECF.IImpressora.Fendatra_ConfigurarHorarioVerao
            Dim fRetorno As Integer
            Dim iAtivar As Integer
            If ativar Then iAtivar = 1 Else iAtivar = 0
            fRetorno = Daruma_FI_CfgHorarioVerao(iAtivar)
            gravaLog("Daruma_FI_CfgHorarioVerao", "[" & iAtivar & "]", fRetorno.ToString, "-", gravaLogI, LogType.Information)
            If fRetorno = 1 Then Return True Else Return False
        End Function

        ''' <summary>
        ''' Only a successful call with the exact flag '1' returns True. A failed call reads as not
        ''' in daylight-saving time.
        ''' </summary>
        Public Function Fendatra_HorarioVerao() As Boolean Implements ERP.ECF.IImpressora.Fendatra_HorarioVerao
            Dim fRetorno As Integer
            Dim sRetorno As New StringBuilder(2)
            fRetorno = Daruma_FI_VerificaHorarioVerao(sRetorno)
            gravaLog("Daruma_FI_VerificaHorarioVerao", "[" & sRetorno.ToString & "]", fRetorno.ToString, "-", gravaLogI, LogType.Information)
            If fRetorno = 1 Then
                Return sRetorno.ToString = "1" 'Se for "1" está em Horário de Verão.
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Starts at 100, but Decimal.TryParse sets its result to 0 when it fails, so an unparsable
        ''' reply gives 0, not 100. The reply gets ',' after its third character: '09550' becomes
        ''' '095,50', which is 95.50 where ',' is the decimal separator. A reply shorter than three
        ''' characters makes Insert throw.
        ''' </summary>
        Overloads Function FendatraRecuperarPercentualMemoriaFiscalDisponivel() As Decimal Implements Fendatra.ERP.ECF.IImpressora.FendatraRecuperarPercentualMemoriaFiscalDisponivel

            Dim Memoria As Decimal
            Memoria = New Decimal(100)

            Dim auxBuffer As System.Text.StringBuilder
            auxBuffer = New System.Text.StringBuilder(5)
            Dim proxy As New DarumaProxy(False)

            proxy.rRetornarInformacao_ECF_Daruma(DarumaInfo.MemoriaFiscalRestante, auxBuffer)

            Decimal.TryParse(auxBuffer.ToString.Insert(3, ","), Memoria)

            Return Memoria

        End Function

        ''' <summary>
        ''' Issues a non-fiscal receipt for a totalizer. Values and payment names are
        ''' '###'-separated lists paired by index. Each value is rounded to two decimals with
        ''' grouping dots removed, and their sum is the receipt total. Where ',' is the decimal
        ''' separator, '10.5###4.5' sends '10,50' and '4,50' with a total of '15,00'. Other models
        ''' send one receipt carrying the total and only the last payment name.
        ''' </summary>
        Function Fendatra_CupomNaoFiscalNaoVinculado(ByVal totalizador As String, _
                                                     ByVal valor As String, _
                                                     ByVal FormaPagamento As String, _
                                                     ByVal IndiceVinculado As String, _
                                                     ByVal TextoLivre As String) As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_CupomNaoFiscalNaoVinculado
            Dim retorno As Integer
            Dim listaFPTexto() As String
            Dim listaValorTexto() As String

            Dim valorDouble As Double = 0
            Dim valorTotal As String
            listaFPTexto = Split(FormaPagamento, "###")
            listaValorTexto = Split(valor, "###")
            Dim i As Integer

            'Calculando o total
            For i = 0 To listaValorTexto.Length - 1
                valorDouble += CDbl(listaValorTexto(i).Replace(".", ","))
                listaValorTexto(i) = FormatNumber(CDbl(listaValorTexto(i).Replace(".", ",")), 2).Replace(".", "")
            Next
            valorTotal = FormatNumber(valorDouble, 2).Replace(".", "")

            If ImpressoraTermica() Then

                ' Both '<BR>' and '<br>' become CrLf here, while Fendatra_FechaCupom converts only
                ' '<BR>'. The CrLf characters count toward the 336-character cut.
                TextoLivre = TextoLivre.Replace("<BR>", ControlChars.CrLf).Replace("<br>", ControlChars.CrLf)
                'VERIFICAR SE TEXTO E GRANDE!
                'CORTANDO O TEXTO DA MENSAGEM EM ATE 7 LINHAS DE 48 CARACTERES
                If TextoLivre.Length > 336 Then TextoLivre = TextoLivre.Substring(0, 336)

                ' The receipt opens with a zero discount: 'D', '$', '0,00'. Payments are sent in
                ' order while each reply is 1, and the first failure stops the loop; that code is
                ' what Fendatra_TrataRetorno maps. listaFPTexto needs at least as many entries as
                ' listaValorTexto.
                retorno = Daruma_FI_AbreRecebimentoNaoFiscal(totalizador, "D", "$", "0,00", _
                                                             valorTotal, TextoLivre)
                gravaLog("Daruma_FI_AbreRecebimentoNaoFiscal", "[" & totalizador & "], [D], [$], [0,00], [" & valorTotal & "], [" & TextoLivre & "]", retorno.ToString, "Retorno da impressora. Cupom não fiscal.", gravaLogI, LogType.Information)

                For i = 0 To listaValorTexto.Length - 1 'MOVE-SE PELO ARRAY DE FORMAS PAGAMENTO QUE ORIENTA AS FORMAS DE PAGAMENTO.
                    If retorno = 1 Then
                        retorno = Daruma_FI_EfetuaFormaPagamentoNaoFiscal(listaFPTexto(i), listaValorTexto(i), "")
                        gravaLog("Daruma_FI_EfetuaFormaPagamentoNaoFiscal", "[" & listaFPTexto(i) & "], [" & listaValorTexto(i) & "], []", retorno.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
                    Else
                        Exit For
                    End If
                Next

            Else

                retorno = Daruma_FI_RecebimentoNaoFiscal( _
                    totalizador, _
                    valorTotal, _
                    listaFPTexto(UBound(listaFPTexto)))
                gravaLog("Daruma_FI_RecebimentoNaoFiscal", "[" & totalizador & "], [" & valorTotal & "], [" & listaFPTexto(UBound(listaFPTexto)) & "]", retorno.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
            End If

            Return Fendatra_TrataRetorno(retorno)

        End Function

        ''' <summary>
        ''' A value of zero or less returns 1 without calling the printer. A positive value has '.'
        ''' swapped for ',' and is rounded to two decimals before Daruma_FI_Sangria. CDbl throws on
        ''' non-numeric text.
        ''' </summary>
        Public Function Fendatra_Sangria(ByVal valor As String, ByVal indice As String) As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_Sangria
            If CDbl(valor) > 0 Then
                valor = Replace(valor, ".", ",")
                valor = FormatNumber(CDbl(valor), 2)
                Return Fendatra_TrataRetorno(Daruma_FI_Sangria(valor))
            Else
                Return 1
            End If
        End Function


        ''' <summary>
        ''' Same as Fendatra_Sangria, but always records the deposit as 'Dinheiro'. indice is not
        ''' used.
        ''' </summary>
        Public Function Fendatra_Suprimento(ByVal valor As String, ByVal indice As String) As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_Suprimento
            'Testando valor > 0, só imprime o suprimento se o valor informado for maior que zero.
            If CDbl(valor) > 0 Then
                valor = Replace(valor, ".", ",")
                valor = FormatNumber(CDbl(valor), 2)
                Return Fendatra_TrataRetorno(Daruma_FI_Suprimento(valor, "Dinheiro"))
            Else
                Return 1
            End If
        End Function


        ''' <summary>
        ''' Tries up to ten times, with cont running from 0 to 9. It sleeps 500 ms after every
        ''' failure including the last, so an unresponsive printer blocks for about five seconds
        ''' before the last code is mapped.
        ''' </summary>
        Public Function Fendatra_AbreGaveta() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_AbreGaveta
            Dim retorno As Integer
            Dim cont As Integer = 0
            Do
                retorno = Daruma_FI_AcionaGaveta
                gravaLog("Daruma_FI_AcionaGaveta", "-", retorno.ToString, "-", gravaLogI, LogType.Information)
                If retorno = 1 Then Exit Do
                System.Threading.Thread.Sleep(500)
                cont += 1
            Loop While cont <= 9

            Return Fendatra_TrataRetorno(retorno)

        End Function

        Public Function Fendatra_Autenticacao() As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_Autenticacao
            Return Fendatra_TrataRetorno(Daruma_FI_Autenticacao())
        End Function

        ''' <summary>
        ''' The name is trimmed and cut to 15 characters. An empty name sends nothing, but retorno 0
        ''' then maps to 1 in Fendatra_TrataRetorno, and the status query there still runs.
        ''' </summary>
        Public Function Fendatra_CadastraFormaPagamento(ByVal FormaPagamento As String) As Integer Implements Fendatra.ERP.ECF.IImpressora.Fendatra_CadastraFormaPagamento
            Dim retorno As Integer = 0

            FormaPagamento = Trim(FormaPagamento)

            If FormaPagamento <> "" Then
                If FormaPagamento.Length > 15 Then FormaPagamento = FormaPagamento.Substring(0, 15)
                retorno = Daruma_FI_ProgramaFormasPagamento(FormaPagamento)
                gravaLog("Daruma_FI_ProgramaFormasPagamento", "[" & FormaPagamento & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
            End If

            Return Fendatra_TrataRetorno(retorno)

        End Function

    End Class

End Namespace

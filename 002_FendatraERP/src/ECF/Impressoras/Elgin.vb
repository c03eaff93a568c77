' Implements the IImpressora contract for a fiscal printer by calling functions declared from
' Elgin.dll, turning the application's string arguments into the formats those functions take and
' mapping their integer results through Fendatra_TrataRetorno. Fendatra_IniciaComunicacao opens
' the port and records the rounding mode. A sale then runs through Fendatra_IniciaCupom, one
' Fendatra_VendeItem per item and Fendatra_FechaCupom, while status queries decode bit strings
' built by VerificaFlagsFiscais and VerificaRetornoImpressora. Fendatra_ReducaoZ and
' Fendatra_DadosUltimaReducao share the _cooInicialMovimentacao field, and the fiscal file exports
' first dump the printer memories under C:\Fendatra before converting them. Most operations that
' print finish by cutting the paper through AcionaGuilhotina, and every gravaLog call receives the
' logging switch held in _gravaLog.
Imports System
Imports System.Text
Imports System.Threading
Imports Fendatra.ERP.ECF

Imports System.IO

Imports System.Environment

Namespace ECF.Impressoras
    ''' <summary>
    ''' Maps IImpressora onto Elgin.dll, whose calls return 1 on success. Public methods mostly
    ''' return 0 for success, 1 for failure and -2 for demo mode, through Fendatra_TrataRetorno.
    ''' Flag queries use 0 for yes, 1 for no and 2 for unreadable. Amounts have "." swapped for ","
    ''' before FormatNumber, so they parse as intended only under a comma-decimal culture.
    ''' </summary>
    Partial Friend Class Elgin : Inherits ImpressoraFiscal
        Implements IImpressora

        ''' <summary>
        ''' Logging switch passed as the enable argument of every gravaLog call in this class,
        ''' either through gravaLogI or directly as in Fendatra_AcresceItem.
        ''' </summary>
        Private _gravaLog As Boolean
        ''' <summary>
        ''' Path of a state file. Only Fendatra_FechaCupom writes to it, and only when the path is
        ''' not empty, setting "estado=2" through atualizaArquivo.
        ''' </summary>
        Private _arquivoDeEstado As String
        ''' <summary>
        ''' Holds "A" or "T", set by Fendatra_IniciaComunicacao.
        ''' </summary>
        Private _arredondamento As String
        ''' <summary>
        ''' Set by Fendatra_ReducaoZ and read by Fendatra_DadosUltimaReducao. It stays Nothing until
        ''' a Z with a readable COO runs on this instance.
        ''' </summary>
        Private _cooInicialMovimentacao As String
        ''' <summary>
        ''' Stored and returned through impressaoLinhaI. No printing code in this class reads it.
        ''' </summary>
        Private _impressaoLinha As Boolean

        ''' <summary>
        ''' Serves two purposes: as an offset it turns a bit value 0 or 1 into the character "0" or
        ''' "1" through Chr(bit + 48), and elsewhere it is the capacity given to the ISS index
        ''' buffer.
        ''' </summary>
        Const BUFFERMIN = 48
        Const BUFFERMAX = 492


        ''' <summary>
        ''' Each declaration binds a function exported by Elgin.dll. The integer these functions
        ''' return is compared with 1 for success throughout this class, and Fendatra_TrataRetorno
        ''' additionally maps 999 to demo mode.
        ''' </summary>
        Private Declare Function Elgin_AbrePortaSerial Lib "Elgin.dll" () As Integer
        Private Declare Function Elgin_FechaPortaSerial Lib "Elgin.dll" () As Integer
        Private Declare Function Elgin_VerificaImpressoraLigada Lib "Elgin.dll" () As Integer


        Private Declare Function Elgin_AbreCupom Lib "Elgin.dll" (ByVal CGC_CPF As String) As Integer
        Private Declare Function Elgin_AbreCupomMFD Lib "Elgin.dll" (ByVal CGC_CPF As String, ByVal Nome As String, ByVal Endereco As String) As Integer

        Private Declare Function Elgin_VendeItem Lib "Elgin.dll" (ByVal Codigo As String, ByVal Descricao As String, ByVal Aliquota As String, ByVal TipoQuantidade As String, ByVal Quantidade As String, ByVal CasasDecimais As Integer, ByVal ValorUnitario As String, ByVal TipoDesconto As String, ByVal Desconto As String) As Integer

        Private Declare Function Elgin_CancelaItemAnterior Lib "Elgin.dll" () As Integer
        Private Declare Function Elgin_CancelaItemGenerico Lib "Elgin.dll" (ByVal NumeroItemAAA As String) As Integer

        Private Declare Function Elgin_CancelaCupom Lib "Elgin.dll" () As Integer

        Private Declare Function Elgin_FechaCupom Lib "Elgin.dll" (ByVal FormaPagamento As String, ByVal AcrescimoDesconto As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, ByVal ValorPago As String, ByVal Mensagem As String) As Integer
        Private Declare Function Elgin_IniciaFechamentoCupom Lib "Elgin.dll" (ByVal AcrescimoDesconto As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String) As Integer
        Private Declare Function Elgin_EfetuaFormaPagamento Lib "Elgin.dll" (ByVal FormaPagamento As String, ByVal ValorFormaPagamento As String) As Integer
        Private Declare Function Elgin_TerminaFechamentoCupom Lib "Elgin.dll" (ByVal Mensagem As String) As Integer

        Private Declare Function Elgin_AumentaDescricaoItem Lib "Elgin.dll" (ByVal Descricao As String) As Integer

        Private Declare Function Elgin_LeituraX Lib "Elgin.dll" () As Integer
        Private Declare Function Elgin_ReducaoZ Lib "Elgin.dll" (ByVal Data As String, ByVal Hora As String) As Integer

        Private Declare Function Elgin_RelatorioGerencial Lib "Elgin.dll" (ByVal Texto As String) As Integer
        Private Declare Function Elgin_FechaRelatorioGerencial Lib "Elgin.dll" () As Integer
        Private Declare Function Elgin_FechaRelatorioXouZ Lib "Elgin.dll" () As Integer

        Private Declare Function Elgin_LeituraMemoriaFiscalData Lib "Elgin.dll" (ByVal DataInicial As String, ByVal DataFinal As String, ByVal FlagLeitura As String) As Integer
        Private Declare Function Elgin_LeituraMemoriaFiscalSerialData Lib "Elgin.dll" (ByVal DataInicial As String, ByVal DataFinal As String, ByVal FlagLeitura As String) As Integer
        Private Declare Function Elgin_LeituraMemoriaFiscalReducao Lib "Elgin.dll" (ByVal ReducaoInicial As String, ByVal ReducaoFinal As String, ByVal FlagLeitura As String) As Integer
        Private Declare Function Elgin_LeituraMemoriaFiscalSerialReducao Lib "Elgin.dll" (ByVal ReducaoInicial As String, ByVal ReducaoFinal As String, ByVal FlagLeitura As String) As Integer

        Private Declare Function Elgin_RecebimentoNaoFiscal Lib "Elgin.dll" (ByVal IndiceTotalizador As String, ByVal Valor As String, ByVal FormaPagamento As String) As Integer

        Private Declare Function Elgin_AbreComprovanteNaoFiscalVinculado Lib "Elgin.dll" (ByVal FormaPagamento As String, ByVal Valor As String, ByVal NumeroCupom As String) As Integer

        Private Declare Function Elgin_UsaComprovanteNaoFiscalVinculado Lib "Elgin.dll" (ByVal Texto As String) As Integer

        Private Declare Function Elgin_FechaComprovanteNaoFiscalVinculado Lib "Elgin.dll" () As Integer

        Private Declare Function Elgin_Sangria Lib "Elgin.dll" (ByVal Valor As String) As Integer

        Private Declare Function Elgin_Suprimento Lib "Elgin.dll" (ByVal Valor As String, ByVal FormaPagamento As String) As Integer

        ''' <summary>
        ''' StringBuilder parameters are output buffers filled by the DLL. Each caller chooses the
        ''' capacity, for example 6 for the coupon number, 20 for the serial number and 1278 for the
        ''' last Z data.
        ''' </summary>
        Private Declare Function Elgin_NumeroSerie Lib "Elgin.dll" (ByVal NumeroSerie As StringBuilder) As Integer
        Private Declare Function Elgin_SubTotal Lib "Elgin.dll" (ByVal SubTotal As StringBuilder) As Integer
        Private Declare Function Elgin_NumeroCupom Lib "Elgin.dll" (ByVal NumeroCupom As StringBuilder) As Integer
        Private Declare Function Elgin_NumeroIntervencoes Lib "Elgin.dll" (ByVal NumeroIntervencoes As StringBuilder) As Integer
        Private Declare Function Elgin_UltimoItemVendido Lib "Elgin.dll" (ByVal NumeroItem As StringBuilder) As Integer
        Private Declare Function Elgin_NumeroCaixa Lib "Elgin.dll" (ByVal NumeroCaixa As StringBuilder) As Integer
        Private Declare Function Elgin_NumeroSubstituicoesProprietario Lib "Elgin.dll" (ByVal Dados As StringBuilder) As Integer
        ''' <summary>
        ''' ByRef integer receives the fiscal flag byte that VerificaFlagsFiscais expands into eight
        ''' "0"/"1" characters.
        ''' </summary>
        Private Declare Function Elgin_FlagsFiscais Lib "Elgin.dll" (ByRef Flag As Integer) As Integer
        Private Declare Function Elgin_DataHoraImpressora Lib "Elgin.dll" (ByVal Data As StringBuilder, ByVal Hora As StringBuilder) As Integer

        ''' <summary>
        ''' ACK, ST1 and ST2 come back ByRef. VerificaRetornoImpressora expands ST1 and ST2 into a
        ''' sixteen-character bit string.
        ''' </summary>
        Private Declare Function Elgin_VerificaEstadoImpressora Lib "Elgin.dll" (ByRef ACK As Integer, ByRef ST1 As Integer, ByRef ST2 As Integer) As Integer

        Private Declare Function Elgin_VerificaSensorPoucoPapelMFD Lib "Elgin.dll" (ByVal Flag As StringBuilder) As Integer

        Private Declare Function Elgin_Autenticacao Lib "Elgin.dll" () As Integer
        Private Declare Function Elgin_AcionaGaveta Lib "Elgin.dll" () As Integer

        Private Declare Function Elgin_DataMovimento Lib "Elgin.dll" (ByVal Data As StringBuilder) As Integer

        Private Declare Function Elgin_DataHoraReducao Lib "Elgin.dll" (ByVal Data As StringBuilder, ByVal Hora As StringBuilder) As Integer

        Private Declare Function Elgin_EfetuaRecebimentoNaoFiscalMFD Lib "Elgin.dll" (ByVal IndiceTotalizador As String, ByVal ValorRecebimento As String) As Integer
        ''' <summary>
        ''' Fills an error code and a message buffer. Fendatra_TrataRetorno only logs them and bases
        ''' its result on the code it was given.
        ''' </summary>
        Private Declare Function Elgin_RetornoImpressora Lib "Elgin.dll" (ByRef i As Integer, ByVal ErrorMsg As StringBuilder) As Integer
        Private Declare Function Elgin_AbreRelatorioGerencialMFD Lib "Elgin.dll" (ByVal Indice As String) As Integer
        Private Declare Function Elgin_GrandeTotal Lib "Elgin.dll" (ByVal GT As StringBuilder) As Integer
        Private Declare Function Elgin_VerificaZPendente Lib "Elgin.dll" (ByRef Flag As Integer) As Integer

        Private Declare Function Elgin_ProgramaFormaPagamentoMFD Lib "Elgin.dll" (ByVal Descricao As String, ByVal Vinculado As String) As Integer

        Private Declare Function Elgin_AbreRecebimentoNaoFiscalMFD Lib "Elgin.dll" (ByVal CGC As String, ByVal Nome As String, ByVal Endereco As String) As Integer

        Private Declare Function Elgin_IniciaFechamentoRecebimentoNaoFiscalMFD Lib "Elgin.dll" (ByVal AcrescimoDesconto As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimo As String, ByVal ValorDesconto As String) As Integer

        Private Declare Function Elgin_EfetuaFormaPagamentoMFD Lib "Elgin.DLL" (ByVal FormaPgto As String, ByVal ValorPgto As String, ByVal Parcelas As String, ByVal NomeFormaPgto As String) As Integer

        Private Declare Function Elgin_FechaRecebimentoNaoFiscalMFD Lib "Elgin.DLL" (ByVal Mensagem As String) As Integer

        Private Declare Function Elgin_VendaBruta Lib "Elgin.DLL" (ByVal VendaBruta As StringBuilder) As Integer

        Private Declare Function Elgin_NumeroReducoes Lib "Elgin.DLL" (ByVal Dados As StringBuilder) As Integer
        Private Declare Function Elgin_NumeroOperacoesNaoFiscais Lib "Elgin.DLL" (ByVal Dados As StringBuilder) As Integer

        Private Declare Function Elgin_ContadorComprovantesCreditoMFD Lib "Elgin.DLL" (ByVal Dados As StringBuilder) As Integer
        Private Declare Function Elgin_ContadorOperacoesNaoFiscaisCanceladasMFD Lib "Elgin.DLL" (ByVal Dados As StringBuilder) As Integer
        Private Declare Function Elgin_ContadorRelatoriosGerenciaisMFD Lib "Elgin.DLL" (ByVal Dados As StringBuilder) As Integer
        Private Declare Function Elgin_ContadorCupomFiscalMFD Lib "Elgin.DLL" (ByVal Dados As StringBuilder) As Integer

        Private Declare Function Elgin_EstornoNaoFiscalVinculadoMFD Lib "Elgin.dll" (ByVal CGC As String, ByVal Nome As String, ByVal Endereco As String) As Integer

        Private Declare Function Elgin_CancelaRecebimentoNaoFiscalMFD Lib "Elgin.dll" (ByVal CGC As String, ByVal Nome As String, ByVal Endereco As String) As Integer

        Private Declare Function Elgin_DownloadMFD Lib "Elgin.dll" (ByVal Arquivo As String, ByVal TipoDownload As String, ByVal DadoInicial As String, ByVal DadoFinal As String, ByVal Usuario As String) As Integer

        Private Declare Function Elgin_FormatoDadosMFD Lib "Elgin.dll" (ByVal ArquivoOrigem As String, ByVal ArquivoDestino As String, ByVal FormatoDados As String, ByVal TipoDownload As String, ByVal DadoInicial As String, ByVal DadoFinal As String, ByVal Usuario As String) As Integer

        Private Declare Function RFD_ConvertedaMFD Lib "Elgin.dll" (ByVal Reducao As String) As Integer

        Private Declare Function RFD_ConvertedaMFDData Lib "Elgin.dll" (ByVal DataInicial As String, ByVal DataFinal As String) As Integer
        Private Declare Function Elgin_DadosUltimaReducaoMFD Lib "Elgin.dll" (ByVal Dados As StringBuilder) As Integer
        Private Declare Function Elgin_DataMovimentoUltimaReducaoMFD Lib "Elgin.dll" (ByVal Data As StringBuilder) As Integer
        Private Declare Function Elgin_InicioFimCOOsMFD Lib "Elgin.dll" (ByVal CooInicial As StringBuilder, ByVal CooFinal As StringBuilder) As Integer
        Private Declare Function Elgin_VerificaIndiceAliquotasIss Lib "Elgin.dll" (ByVal Aliquotas As StringBuilder) As Integer
        Private Declare Function Elgin_RetornoAliquotas Lib "Elgin.dll" (ByVal Aliquotas As StringBuilder) As Integer
        Private Declare Function Elgin_VerificaTruncamento Lib "Elgin.dll" (ByVal Flag As StringBuilder) As Integer

        ''' <summary>
        ''' The generated file path is written back into the ArquivoGerado buffer, which
        ''' Fendatra_Cat52 then returns to its caller.
        ''' </summary>
        Private Declare Function Elgin_GeraRFDBinario Lib "Elgin.dll" (ByVal Inicial As String, ByVal Final As String, ByVal TipoPeriodo As Integer, ByVal TipoLeitura As Integer, ByVal ArquivoGerado As StringBuilder) As Integer

        Private Declare Function Elgin_AcionaGuilhotinaMFD Lib "Elgin.dll" (ByVal TipoCorte As Integer) As Integer

        ''' <summary>
        ''' Writes every printer memory to the file named in NomeArquivo. Both ATO 17 export methods
        ''' call it before Elgin_GeraArquivoATO17Binario reads that same file.
        ''' </summary>
        Private Declare Function Elgin_LeMemoriasBinario Lib "Elgin.dll" (ByVal NomeArquivo As String, ByVal SerieECF As String, ByVal AguardaLeitura As Boolean) As Integer

        Private Declare Function Elgin_GeraArquivoATO17Binario Lib "Elgin.dll" (ByVal ArquivoBinario As String, ByVal ArquivoTexto As String, ByVal PeriodoIni As String, ByVal PeriodoFim As String, ByVal TipoPeriodo As Integer, ByVal Usuario As String, ByVal TipoLeitura As String) As Integer

        Private Declare Function Elgin_AcrescimoDescontoItemMFD Lib "Elgin.dll" (ByVal Item As String, ByVal AcrescimoDesconto As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String) As Integer
        Private Declare Function Elgin_ProgramaHorarioVerao Lib "Elgin.dll" () As Integer


        Private Declare Function Elgin_PercentualLivreMFD Lib "Elgin.dll" (ByVal memoriaLivre As String) As Integer

        Private Declare Function Elgin_CodigoBarrasCODE128MFD Lib "Elgin.dll" (ByVal codigo As String) As Integer

        Private Declare Function Elgin_ConfiguraCodigoBarrasMFD Lib "Elgin.dll" (ByVal Altura As Integer, ByVal Largura As Integer, ByVal pos As Integer, ByVal Fonte As Integer, ByVal Margem As Integer) As Integer

#Region "IImpressora"

        ''' <summary>
        ''' Both getters return the backing field. A Boolean field starts as False, so logging stays
        ''' off until the setter runs.
        ''' </summary>
        Private Property gravaLogI As Boolean Implements IImpressora.gravaLogI
            Set(ByVal Value As Boolean)
                _gravaLog = Value
            End Set
            Get
                If IsNothing(_gravaLog) Then
                    _gravaLog = False
                End If
                Return _gravaLog
            End Get
        End Property

        Private Property arquivoDeEstadoI As String Implements IImpressora.arquivoDeEstadoI
            Set(ByVal Value As String)
                _arquivoDeEstado = Value
            End Set
            Get
                Return _arquivoDeEstado
            End Get
        End Property

        Private Property impressaoLinhaI As Boolean Implements IImpressora.impressaoLinhaI
            Set(ByVal Value As Boolean)
                _impressaoLinha = Value
            End Set
            Get
                If IsNothing(_impressaoLinha) Then
                    _impressaoLinha = False
                End If
                Return _impressaoLinha
            End Get
        End Property


        ''' <summary>
        ''' Returns a sixteen-character string of "0"/"1" when the status call succeeds: characters
        ''' 1 to 8 are ST1 from bit 7 down to bit 0, and characters 9 to 16 are ST2 in the same
        ''' order. On failure it returns the DLL code as text, so callers detect an unreadable
        ''' status by a length other than 16.
        ''' </summary>
        Private Function VerificaRetornoImpressora() As String
            Dim retorno As Integer
            ' Initial content is sixteen zeros so that Chars(i) can be assigned by index.
            ' Assigning past the current length would throw.
            Dim flag As New StringBuilder("0000000000000000", 16)
            Dim ACK As Integer
            Dim ST1 As Integer
            Dim ST2 As Integer
            Dim i As Integer

            ' ACK, ST1 and ST2 are filled by reference. They are logged before any decoding, so
            ' the raw values appear in the log even when the call fails.
            retorno = Elgin_VerificaEstadoImpressora(ACK, ST1, ST2)

            gravaLog("Elgin_VerificaEstadoImpressora", "[" & ACK & "], [" & ST1 & "], [" & ST2 & "]", "-", "-", gravaLogI, LogType.Information)

            If retorno = 1 Then


                ' Walks positions from 7 down to 0 while shifting right, so the least significant
                ' bit lands in the last position. Example: ST1 = 129 (binary 10000001) gives
                ' "10000001" in characters 0 to 7.
                For i = 7 To 0 Step -1

                    flag.Chars(i) = Chr((ST1 Mod 2) + BUFFERMIN)
                    flag.Chars(i + 8) = Chr((ST2 Mod 2) + BUFFERMIN)
                    ST1 = ST1 >> 1
                    ST2 = ST2 >> 1
                Next

                Return flag.ToString
            Else
                ' A failure code such as "0" or "-1" has fewer than 16 characters, and the status
                ' queries below treat that as unreadable.
                Return retorno.ToString
            End If
        End Function

        ''' <summary>
        ''' Same bit expansion as VerificaRetornoImpressora but for the single fiscal flag byte,
        ''' giving eight characters. Position 8 is bit 0 (value 1), position 6 is bit 2 (value 4)
        ''' and position 5 is bit 3 (value 8), as read by the open-coupon, daylight-saving and
        ''' blocked checks.
        ''' </summary>
        Private Function VerificaFlagsFiscais() As String
            Dim retorno As Integer
            Dim flag As New StringBuilder("00000000", 8)
            Dim num As Integer
            Dim i As Integer

            retorno = Elgin_FlagsFiscais(num)

            gravaLog("Elgin_FlagsFiscais", "[" & num & "]", retorno.ToString, "-", gravaLogI, LogType.Information)


            If retorno = 1 Then

                ' Example: num = 13 (binary 00001101) yields "00001101". Mid(flag, 8, 1) is then
                ' "1", so Fendatra_CupomFiscalAberto reports an open coupon, and Mid(flag, 5, 1)
                ' is also "1", so Fendatra_ImpressoraBloqueada reports blocked.
                For i = 7 To 0 Step -1
                    flag.Chars(i) = Chr((num Mod 2) + BUFFERMIN)
                    num = num >> 1
                Next
                Return flag.ToString
            Else
                ' Any result other than an eight-character string makes the callers return their
                ' "unreadable" value, which is 2 for most of them and False for the
                ' daylight-saving queries.
                Return retorno.ToString
            End If
        End Function

        ''' <summary>
        ''' Issues the cut with argument 0 after the printing operations. Exceptions are logged and
        ''' not rethrown, so a failing cut never aborts the caller.
        ''' </summary>
        Private Sub AcionaGuilhotina()
            Try
                Dim ret As Integer = Elgin_AcionaGuilhotinaMFD(0)
                gravaLog("Elgin_AcionaGuilhotinaMFD", "-", ret.ToString, "-", gravaLogI, LogType.Information)
            Catch ex As Exception
                gravaLog("AcionaGuilhotina", "-", "-", _
                "<B>Error Message:</B> " & ex.Message & _
                "<BR><B>Source:</B> " & ex.Source & _
                "<BR><B>Stack Trace:</B> " & ex.StackTrace, gravaLogI, LogType.Exception)
            End Try
        End Sub

        ''' <summary>
        ''' Maps a raw DLL result to this class's convention: 1 becomes 0 (success), 999 becomes -2
        ''' (demo) and anything else becomes 1. It also queries and logs the printer's last error,
        ''' but that query does not change the value returned.
        ''' </summary>
        Private Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno
            Dim buffer As New StringBuilder(1024, 1024)
            Dim retorno As Integer
            Dim msgErro As Integer
            retorno = Elgin_RetornoImpressora(msgErro, buffer)

            gravaLog("Elgin_RetornoImpressora", "[" & msgErro & "], [" & buffer.ToString & "]", retorno.ToString, "-", gravaLogI, LogType.Information)

            ' Only the fRetorno argument is examined. The retorno and msgErro read above appear
            ' only in the log.
            If fRetorno = 1 Then
                Return 0

            ElseIf fRetorno = 999 Then ' 999: DEMO, sem emissão fiscal
                Return -2

            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' Returns 0 only when all four DLLs named below exist in the Windows system directory, and
        ''' 1 when any one of them is absent. The files are not loaded here.
        ''' </summary>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias

            If System.IO.File.Exists(Environment.SystemDirectory & "\Elgin.dll") AndAlso _
               System.IO.File.Exists(Environment.SystemDirectory & "\DLLG2.dll") AndAlso _
               System.IO.File.Exists(Environment.SystemDirectory & "\ATO17.dll") AndAlso _
               System.IO.File.Exists(Environment.SystemDirectory & "\Leitura.dll") Then

                Return 0

            Else

                Return 1

            End If

        End Function

        ' Inicializando a comunicação
        Public Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressora.Fendatra_IniciaComunicacao
            ' The porta argument is not passed on. The DLL call takes no port parameter.
            Dim r As Integer = Elgin_AbrePortaSerial()
            ' Read right after opening the port, so _arredondamento is "A" only when the
            ' truncation query succeeds and reports "0". Otherwise it is "T".
            _arredondamento = Fendatra_VerificaTruncamento()
            Return Fendatra_TrataRetorno(r)
        End Function
        ' Fechando a comunicação
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao
            Return Fendatra_TrataRetorno(Elgin_FechaPortaSerial())
        End Function

        ' Uso apenas para testes
        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada
            Return Fendatra_TrataRetorno(Elgin_VerificaImpressoraLigada())
        End Function

        ''' <summary>
        ''' Closes a sale in three printer steps: start closing with a surcharge or discount,
        ''' register each payment, then finish with the trailer text. Each step retries for as long
        ''' as the user answers Yes to the prompt, and a No returns "" with the coupon left partly
        ''' closed. Success returns the coupon number from Fendatra_NumeroCupomFiscal.
        ''' </summary>
        Public Function Fendatra_FechaCupom(ByVal formasPagamento As String, ByVal valoresFormasPagamento As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, _
        ByVal textoComplementar As String, ByVal IndiceVinculado As String, ByVal Nome As String, ByVal Cpf As String) As String Implements IImpressora.Fendatra_FechaCupom
            ' Verificando a situação do total e do pagamento
            Try
                ' Fendatra_SubTotal supplies the printer's current subtotal with "." as the
                ' decimal separator. When the check returns False, nothing is sent to the printer
                ' and "" is returned.
                If Not ValorFormasPagamentoFechaCupom(valoresFormasPagamento, Fendatra_SubTotal(), TipoAcrescimoDesconto, ValorAcrescimoDesconto, gravaLogI) Then Return ""
                Dim ret As Integer

                Dim vFormas() As String
                Dim vValores() As String
                ' String.Split here takes a single character, so the three-character separator
                ' "###" is first replaced with Chr(27). Example: "Dinheiro###Cartao" becomes
                ' {"Dinheiro", "Cartao"}, and the values string is split the same way.
                vFormas = formasPagamento.Replace("###", Chr(27)).Split(Chr(27))
                vValores = valoresFormasPagamento.Replace("###", Chr(27)).Split(Chr(27))

                Dim valorFormaPagto As String
                Dim x As Integer
                ' Example: "5.5" becomes "5,5", and FormatNumber with two decimals yields "5,50"
                ' under a comma-decimal culture. The result is sent as text, and "$" marks it as
                ' an amount rather than a percentage.
                Dim valorAcresDesc As String = FormatNumber(ValorAcrescimoDesconto.Replace(".", ","), 2)
                Dim charAcresDesc As String
                ' Only the exact string "1" selects a surcharge ("A"). Any other value, including
                ' empty or Nothing, selects a discount ("D").
                If "1".Equals(TipoAcrescimoDesconto) Then
                    charAcresDesc = "A"
                Else
                    charAcresDesc = "D"
                End If
                Dim tempString As String

                ' inicia o fechamento

                Do
                    ' First of three retry loops. The state file is written with estado=2 as soon
                    ' as closing starts, so the application can tell that a coupon is in the
                    ' middle of closing.
                    tempString = "$"
                    ret = Elgin_IniciaFechamentoCupom(charAcresDesc, tempString, valorAcresDesc)
                    gravaLog("Elgin_IniciaFechamentoCupom", "[" + charAcresDesc + "], [" + "$" + "], [" + valorAcresDesc + "]", ret.ToString, "Retorno da impressora; Pagamento com acréscimo ou desconto;", gravaLogI, LogType.Information)
                    ' The state file is updated only on success and only when a path was
                    ' configured.
                    If ret = 1 Then
                        If arquivoDeEstadoI <> "" Then
                            atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                        End If
                        Exit Do
                    Else
                        ' MsgBox blocks the calling thread, so this method must run where a UI
                        ' dialog can be shown.
                        If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                            Return ""
                        End If
                    End If
                Loop

                ' Iterates over the payment names and indexes vValores with the same x, so the
                ' values string needs at least as many "###"-separated entries as the names string
                ' or an IndexOutOfRangeException is thrown.
                For x = 0 To (vFormas.Length - 1)
                    vValores(x) = vValores(x).Replace(".", ",")
                    valorFormaPagto = FormatNumber(vValores(x), 2)
                    ' The formatted string is converted back to a number for this comparison. Zero
                    ' or negative amounts skip the payment without calling the printer.
                    If valorFormaPagto > 0 Then
                        ' Retries the same payment until the printer accepts it or the user
                        ' declines. Payments already registered are not undone when the user
                        ' declines.
                        Do
                            tempString = vFormas(x).Trim
                            ret = Elgin_EfetuaFormaPagamento(tempString, valorFormaPagto)
                            gravaLog("Elgin_EfetuaFormaPagamento", "[" + Trim(vFormas(x)) + "], [" + valorFormaPagto + "]", ret.ToString, "Retorno da impressora; Pagamento;", gravaLogI, LogType.Information)
                            If ret = 1 Then
                                Exit Do
                            Else
                                If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                                    Return ""
                                End If
                            End If
                        Loop
                    End If
                Next
                ' "<BR>" markers become CR LF before the length cut, so each marker counts as two
                ' characters toward the limit.
                textoComplementar = textoComplementar.Replace("<BR>", vbCrLf)
                ' Text longer than 384 characters is cut to its first 384 characters rather than
                ' rejected.
                If textoComplementar.Length > 384 Then
                    textoComplementar = textoComplementar.Substring(0, 384)
                End If


                ' Final step. Until it succeeds the printer still has the coupon open awaiting its
                ' trailer.
                Do
                    ret = Elgin_TerminaFechamentoCupom(textoComplementar)
                    gravaLog("Elgin_TerminaFechamentoCupom", "[" + textoComplementar + "]", ret.ToString, "Fechando o cupom;", gravaLogI, LogType.Information)
                    If ret = 1 Then
                        Exit Do
                    ElseIf MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then
                        Return ""
                    End If
                Loop


                ' The paper is cut before the open-coupon check, whatever that check reports.
                AcionaGuilhotina()
                ret = Fendatra_CupomFiscalAberto() ' 0-Aberto; 1-Fechado; 2-Indefinido
                gravaLog("Fendatra_CupomFiscalAberto", "-", ret.ToString, "Verificando se o cupom ainda está aberto;", gravaLogI, LogType.Information)
                ' CBool is True for any nonzero value, so both 1 (closed) and 2 (flags unreadable)
                ' lead to reading the coupon number. Only 0 (still open) returns "".
                If CBool(ret) Then ' cupom fiscal fechado
                    Dim NumeroCupom As String = Fendatra_NumeroCupomFiscal()
                    gravaLog("Fendatra_NumeroCupomFiscal", "-", NumeroCupom.ToString, "Lendo o número de cupom;", gravaLogI, LogType.Information)
                    Return NumeroCupom
                Else
                    Return ""
                End If
            Catch ex As Exception
                ' An exception from any step also leaves estado=2 in the state file before the
                ' exception is rethrown to the caller.
                If arquivoDeEstadoI <> "" Then
                    atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                End If
                ' A bare Throw rethrows the original exception with its stack trace intact.
                Throw
            End Try
        End Function

        Public Function Fendatra_ImprimeCabecalho() As Integer Implements IImpressora.Fendatra_ImprimeCabecalho
            Return 0
        End Function
        ' Passo 1 -> Iniciar o cupom
        Public Function Fendatra_IniciaCupom(ByVal Nome As String, ByVal Cpf As String, ByVal Endereco As String) As Integer Implements IImpressora.Fendatra_IniciaCupom
            Dim pCpf As String
            Dim pNome As String
            Dim pEndereco As String
            pCpf = Left(Cpf, 26)
            pNome = Left(Nome, 30)
            pEndereco = Left(Endereco, 80)
            Return Fendatra_TrataRetorno(Elgin_AbreCupomMFD(pCpf, pNome, pEndereco))

        End Function

        ''' <summary>
        ''' tipoAcrescDesc must have at least two characters: the first is "A" (surcharge) or "D"
        ''' (discount), the second the value type, with "$" computing an amount. A discount goes
        ''' inside Elgin_VendeItem, while a surcharge is applied afterwards through
        ''' Fendatra_AcresceItem. unidade_medida is not sent to the printer.
        ''' </summary>
        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, _
            ByVal Aliquota As String, ByVal valorAcrescDesc As String, ByVal unidade_medida As String, ByVal tipoAcrescDesc As String) As Integer Implements IImpressora.Fendatra_VendeItem


            Dim ret As Integer

            ' Substring throws ArgumentOutOfRangeException when tipoAcrescDesc has fewer than two
            ' characters, before anything is sent to the printer.
            Dim tipoAcrescimo As String = tipoAcrescDesc.Substring(0, 1)
            Dim tipoDesconto As String = tipoAcrescDesc.Substring(1, 1)
            ' Mudando a mascara de exibição (+- 12.536,67)

            'Desconto
            Dim valorDescontoC As Decimal


            'Acréscimo
            Dim valorAcrescimoC As Decimal

            ' When the second character is not "$", both amounts stay at their default of 0, so a
            ' 0 discount is sent and any surcharge is 0.
            If tipoAcrescimo = "D" Then

                If tipoDesconto = "$" Then

                    ' FormatNumber with two decimals and then removing "." drops the thousands
                    ' separator. Example under a comma-decimal culture: 1234.5 becomes "1.234,50",
                    ' then "1234,50", then 1234.50.
                    valorDescontoC = Convert.ToDecimal(FormatNumber(FuncoesAuxiliares.ConverteValorDecimal(valorAcrescDesc), 2).Replace(".", ""))

                End If

            ElseIf tipoAcrescimo = "A" Then

                If tipoDesconto = "$" Then

                    valorAcrescimoC = Convert.ToDecimal(FormatNumber(FuncoesAuxiliares.ConverteValorDecimal(valorAcrescDesc), 2).Replace(".", ""))

                End If

            End If

            ' Quantities arrive with "." as the decimal mark and are switched to "," before
            ' formatting, which relies on a comma-decimal culture.
            qtde = qtde.Replace(".", ",")

            ' Verificação da quantidade
            If "I".Equals(qtde_tipo) Then ' Quando Int, não pode passar de 9999
                ' Integer quantities keep only the whole part. Example: "12.7" becomes "12,7", Int
                ' gives 12 and the result is "12". Values over 9999 are clamped to "9999".
                qtde = FormatNumber(Int(qtde), 0).Replace(".", "")
                If CInt(qtde) > 9999 Then
                    qtde = "9999"
                End If
            Else
                ' Fractional quantities get three decimals. Example: "2.5" becomes "2,500". Above
                ' 9999.999 the quantity becomes 9999.
                qtde = FormatNumber(CDbl(qtde), 3).Replace(".", "")
                ' CDbl reads "2,500" as 2.5 only under a comma-decimal culture, so the clamp
                ' depends on the same culture as the formatting above.
                If CDbl(qtde) > 9999.999 Then
                    qtde = 9999
                End If
            End If

            ' Verificação do valor unitário
            valor_unitario = FormatNumber(valor_unitario.Replace(".", ","), CInt(valor_unitario_decimais))

            ' Testando a descrição
            If descricao.Length > 199 Then
                ' The cut to 199 characters happens before "<BR>" is replaced with CR LF, so the
                ' text sent can end up longer than 199 characters.
                descricao = descricao.Substring(0, 199)
            End If
            descricao = Replace(descricao, "<BR>", vbCrLf)

            ' Logged before the printer call as well as after it, so a call that hangs or throws
            ' still leaves its arguments in the log.
            gravaLog("Elgin_VendeItem", "[" + Codigo + "], [" + descricao + "], [" + Aliquota + "], [" + qtde_tipo + "], [" + qtde + "], [" + valor_unitario_decimais + "], [" + valor_unitario + "], [" + tipoDesconto + "], [" + CStr(valorDescontoC) + "]", "-", "Entrando na função", gravaLogI, LogType.Information)

            ' Enviando o comando para vender o item

            ret = Elgin_VendeItem(Codigo, descricao, Aliquota, qtde_tipo, qtde, CInt(valor_unitario_decimais), valor_unitario, tipoDesconto, CStr(valorDescontoC))

            gravaLog("Elgin_VendeItem", "[" + Codigo + "], [" + descricao + "], [" + Aliquota + "], [" + qtde_tipo + "], [" + qtde + "], [" + valor_unitario_decimais + "], [" + valor_unitario + "], [" + tipoDesconto + "], [" + CStr(valorDescontoC) + "]", ret.ToString, "Retorno da impressora; Vendendo item;", gravaLogI, LogType.Information)

            ' Uses And, not AndAlso, so both conditions are always evaluated. The surcharge
            ' follows only a successful sale, and its own result does not affect the value
            ' returned.
            If ret = 1 And tipoAcrescimo = "A" Then

                ' Capacity 4 for the last item number. Fendatra_AcresceItem then trims or pads it
                ' to three characters.
                Dim numeroItem As New StringBuilder(4)
                Elgin_UltimoItemVendido(numeroItem)
                Me.Fendatra_AcresceItem(numeroItem.ToString, tipoDesconto, valorAcrescimoC)

            End If

            ' The result reflects only the sale call, not the surcharge applied afterwards.
            Return Fendatra_TrataRetorno(ret)
        End Function

        ' apenas para manter a compatibilidade para código existente
        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, _
            ByVal Aliquota As String, ByVal tipo_aliquota As TipoAliquota, ByVal Percentual_desconto As String, ByVal unidade_medida As String, ByVal tipo_desconto As String) As Integer Implements IImpressora.Fendatra_VendeItem

            ' Forwards Percentual_desconto as the surcharge/discount amount and tipo_desconto as
            ' the two-character type. tipo_aliquota is not forwarded.
            Return Fendatra_VendeItem(Codigo, descricao, qtde, qtde_tipo, valor_unitario, valor_unitario_decimais, Aliquota, Percentual_desconto, unidade_medida, tipo_desconto)

        End Function

        ''' <summary>
        ''' Applies a surcharge ("A") to an item already sold, using the item number and the value
        ''' type passed in. The DLL result is logged only on entry and exit and is not returned by
        ''' this function.
        ''' </summary>
        Private Function Fendatra_AcresceItem(ByVal NumeroItem As String, ByVal TipoAcrescimo As String, ByVal ValorAcrescimo As Decimal) As Integer

            Dim ret As Integer

            ' The item number is normalized to exactly three characters. Example: "12" becomes
            ' "012" and "1234" keeps its last three digits, "234".
            If NumeroItem.Length > 3 Then

                NumeroItem = NumeroItem.Substring(NumeroItem.Length - 3, 3)

            Else

                NumeroItem = NumeroItem.PadLeft(3, "0")

            End If


            gravaLog("Elgin_AcrescimoDescontoItemMFD", _
          "[" + NumeroItem + "], [" + _
           TipoAcrescimo + "], [" + _
            CStr(ValorAcrescimo) + "]", _
            "-", _
            "Entrando na função", _
             _gravaLog, LogType.Information)


            ' Decimal.ToString uses the current culture's decimal separator, so under a
            ' comma-decimal culture 1.5 is sent as "1,5".
            Dim valorAcrescimoTexto As String = ValorAcrescimo.ToString
            Dim acrescimoDesconto As String = "A"
            ' O parâmetro valor pode apresentar um valor até 6 digitos inteiros e 2 digitos decimais separados por [.]
            ret = Elgin_AcrescimoDescontoItemMFD(NumeroItem, acrescimoDesconto, TipoAcrescimo, valorAcrescimoTexto)

            gravaLog("Elgin_AcrescimoDescontoItemMFD", _
         "[" + NumeroItem + "], [" + _
          TipoAcrescimo + "], [" + _
           CStr(ValorAcrescimo) + "]", _
           "-", _
           "Saindo da função", _
            _gravaLog, LogType.Information)

        End Function

        ''' <summary>
        ''' Maps a tax rate such as "1800" to the printer's two-digit register index for ICMS or
        ''' ISS. When no register holds that rate, the input string is returned unchanged, so
        ''' callers can also pass an index directly.
        ''' </summary>
        Public Function IndiceAliquota(ByVal valor_aliquota As String, ByVal tipo_aliquota As TipoAliquota) As String

            Dim alqValue As New StringBuilder(79)
            Dim alqInd As New StringBuilder(BUFFERMIN)

            Dim alqArray() As String

            Dim alqISSArray() As String

            Dim alqICMSDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim alqISSDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim alqSelecionada As Dictionary(Of String, String) = New Dictionary(Of String, String)

            Dim retMetodo As String

            ' The two DLL results are not checked. A failed call leaves the buffers as they were,
            ' so no rates match and the input is returned.
            Elgin_RetornoAliquotas(alqValue)

            ' Each comma-separated entry is one register. Position i in the array corresponds to
            ' register index i + 1.
            alqArray = alqValue.ToString.Split(",")

            ' ISS register indices arrive comma-separated as two-digit strings, which is why (i +
            ' 1) is padded to two characters before the lookup.
            Elgin_VerificaIndiceAliquotasIss(alqInd)

            alqISSArray = alqInd.ToString.Split(",")

            ' Montando o dicionário. Cada índice corresponde a um elemento da varíável alqArray
            Dim decAliq As Decimal
            Dim eValido As Boolean
            Dim eIcms As Boolean

            ' Non-numeric entries and zero rates are skipped, so empty registers get no dictionary
            ' key.
            For i As Integer = 0 To alqArray.Length - 1

                eValido = Decimal.TryParse(alqArray(i), decAliq) ' verificar se a alíquota é numérica

                If eValido And decAliq > 0 Then ' se a alíquota é numérica então

                    ' Example: if alqISSArray holds "03" and entry 2 is "0500", register 3 is ISS
                    ' and goes into the ISS dictionary.
                    eIcms = Array.IndexOf(alqISSArray, (i + 1).ToString.PadLeft(2, "0")) = -1 ' verifica se é ICMS ou ISS

                    If eIcms Then ' Se retornar -1, não é ISS, é ICMS
                        ' The key is the parsed decimal padded to four characters: "1800" gives
                        ' "1800" and "700" gives "0700". Two registers holding the same rate in
                        ' the same dictionary make Add throw ArgumentException.
                        alqICMSDictionary.Add(decAliq.ToString.PadLeft(4, "0"), (i + 1))
                    Else
                        alqISSDictionary.Add(decAliq.ToString.PadLeft(4, "0"), (i + 1))
                    End If

                End If

            Next

            ' Any value other than TipoAliquota.ICMS selects the ISS dictionary.
            If tipo_aliquota = TipoAliquota.ICMS Then

                alqSelecionada = alqICMSDictionary

            Else

                alqSelecionada = alqISSDictionary

            End If

            retMetodo = ""

            ' TryGetValue sets retMetodo to Nothing on a miss, so it is reassigned to the input
            ' before ToString is called.
            If Not alqSelecionada.TryGetValue(valor_aliquota, retMetodo) Then
                retMetodo = valor_aliquota
            End If

            Return retMetodo.ToString

        End Function

        ' Cancela o Cupom Atual
        Public Function Fendatra_CancelaCupomFiscal() As Integer Implements IImpressora.Fendatra_CancelaCupomFiscal

            ' Cancels the current coupon, first attempting to reverse a linked non-fiscal receipt.
            ' Only the final cancel's result is mapped and returned. The reversal and its
            ' follow-up calls are only logged.
            Dim IndiceVinculado As String
            Dim Nome As String
            Dim CGC As String

            Dim ret As Integer

            IndiceVinculado = ""
            Nome = ""
            CGC = ""

            ' Called with three empty strings. When it returns 1, the reversal receipt that was
            ' opened must be filled and closed before the coupon cancel runs.
            ret = Elgin_EstornoNaoFiscalVinculadoMFD(IndiceVinculado, Nome, CGC)

            gravaLog("Elgin_EstornoNaoFiscalVinculadoMFD", "[], [], []", ret.ToString, "Retorno da impressora; Cancelando cupom vinculado;", gravaLogI, LogType.Information)

            ' As linhas abaixo são para o cancelamento do Cupom Vinculáculo, caso tenha sido informado
            If ret = 1 Then

                Dim exclusivamente As String

                ' A single space is printed as the body of the reversal receipt so that it can be
                ' closed.
                exclusivamente = " "

                ret = Elgin_UsaComprovanteNaoFiscalVinculado(exclusivamente)
                gravaLog("Elgin_UsaComprovanteNaoFiscalVinculado", "[]", ret.ToString, "Retorno da impressora; Cancelando cupom vinculado;", gravaLogI, LogType.Information)

                ret = Elgin_FechaComprovanteNaoFiscalVinculado()
                gravaLog("Elgin_FechaComprovanteNaoFiscalVinculado", "-", ret.ToString, "Retorno da impressora; Cancelando cupom vinculado;", gravaLogI, LogType.Information)

            End If


            ' Runs whether or not the reversal above succeeded.
            ret = Elgin_CancelaCupom()

            gravaLog("Elgin_CancelaCupom", "-", ret.ToString, "Retorno da impressora; Cancelando cupom;", gravaLogI, LogType.Information)
            AcionaGuilhotina()


            ' The paper cut happens before the mapping, so it runs even when the cancel failed.
            Return Fendatra_TrataRetorno(ret)
        End Function
        ' Passo 3->2 - Cancela o item com o número passado
        Public Function Fendatra_CancelaItem(ByVal NumeroItem As String) As Integer Implements IImpressora.Fendatra_CancelaItem
            ' FuncoesAuxiliares.strZero produces the three-character item number that
            ' Elgin_CancelaItemGenerico takes.
            NumeroItem = FuncoesAuxiliares.strZero(NumeroItem, 3)
            Return Fendatra_TrataRetorno(Elgin_CancelaItemGenerico(NumeroItem))
        End Function
        ' Passo 3->2 - Cancela o último item passado
        Public Function Fendatra_CancelaUltimoItem() As Integer Implements IImpressora.Fendatra_CancelaUltimoItem
            ' Cancels whichever item was registered last, without needing its number.
            Return Fendatra_TrataRetorno(Elgin_CancelaItemAnterior())
        End Function

        ' Listar Zs

        Public Function Fendatra_LeituraMemoriaFiscalPorData(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorData

            ' With impressao = "S" the reading is printed and "" is returned whatever the DLL
            ' reports. Otherwise the serial variant runs and, on success, the constant path
            ' C:\IMPRESSAO.TXT is returned. That path is built here and not passed to the DLL.
            Dim path As String

            path = "C:\"

            Dim caminhoImpressao = path & "IMPRESSAO.TXT"

            ' Only the exact uppercase "S" selects printing. Any other value selects the serial
            ' variant.
            If impressao = "S" Then
                Elgin_LeituraMemoriaFiscalData(inicial, final, tipo_leitura.ToLower)
                gravaLog("Elgin_LeituraMemoriaFiscalData", "[" + inicial + "], [" + final + "], [" + tipo_leitura.ToLower + "]", "-", "-", gravaLogI, LogType.Information)
                Return ""
            Else
                Dim tipoLeituraImp As String
                tipoLeituraImp = tipo_leitura.ToLower

                ' tipo_leitura is lowercased in both branches before being passed to the DLL.
                If (Elgin_LeituraMemoriaFiscalSerialData(inicial, final, tipoLeituraImp) = 1) Then
                    gravaLog("Elgin_LeituraMemoriaFiscalData", "[" + inicial + "], [" + final + "], [" + tipo_leitura.ToLower + "]", "1", "-", gravaLogI, LogType.Information)
                    Return caminhoImpressao
                Else
                    Return ""
                End If
            End If

        End Function

        ''' <summary>
        ''' Constant result. Under this class's convention 1 means failure, and the printer is never
        ''' contacted.
        ''' </summary>
        Public Function Fendatra_LeituraXSerial() As Integer Implements IImpressora.Fendatra_LeituraXSerial
            Return 1
        End Function

        Public Function Fendatra_InicioFimCOOsMFD() As String Implements IImpressora.Fendatra_InicioFimCOOsMFD
            ' The integer 1 is converted to the string "1". No COO range is read here.
            Return 1
        End Function

        ''' <summary>
        ''' Same flow as the date-based reading but filtered by Z counter range. "S" prints and
        ''' returns "", and otherwise the fixed C:\IMPRESSAO.TXT path is returned when the serial
        ''' reading succeeds.
        ''' </summary>
        Public Function Fendatra_LeituraMemoriaFiscalPorReducao(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorReducao

            Dim path As String

            path = "C:\"

            Dim caminhoImpressao = path & "IMPRESSAO.TXT"

            ' The printed-reading result is not examined, so a failure still returns "".
            If impressao = "S" Then
                Elgin_LeituraMemoriaFiscalReducao(inicial, final, tipo_leitura.ToLower)
                gravaLog("Elgin_LeituraMemoriaFiscalReducao", "[" + inicial + "], [" + final + "], [" + tipo_leitura.ToLower + "]", "-", "-", gravaLogI, LogType.Information)
                Return ""
            Else
                Dim tipoLeituraImp As String
                tipoLeituraImp = tipo_leitura.ToLower

                ' A failed serial reading returns "" without a log entry.
                If (Elgin_LeituraMemoriaFiscalSerialReducao(inicial, final, tipoLeituraImp) = 1) Then
                    gravaLog("Elgin_LeituraMemoriaFiscalReducao", "[" + inicial + "], [" + final + "], [" + tipo_leitura.ToLower + "]", "1", "-", gravaLogI, LogType.Information)
                    Return caminhoImpressao
                Else
                    Return ""
                End If
            End If

        End Function

        ''' <summary>
        ''' Downloads the detailed memory range and formats it into espelho_mfd.txt in the current
        ''' directory, returning that path. "C" filters by COO, padded to six digits, and any other
        ''' value filters by date with the slashes removed. The substitution count is passed only
        ''' for COO filters.
        ''' </summary>
        Public Function Fendatra_EspelhoMFD(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String) As String Implements IImpressora.Fendatra_EspelhoMFD

            Dim retornoSubst As String
            Dim numeroSubstituicoes As New StringBuilder(4)

            Dim tipoFiltro As String


            ' Example: inicial "123" becomes "000123". The DLL filter code is "2" for COO and "1"
            ' for date.
            If tipo_filtros = "C" Then ' COO
                tipoFiltro = "2"

                inicial = FuncoesAuxiliares.strZero(inicial, 6)
                final = FuncoesAuxiliares.strZero(final, 6)

                Elgin_NumeroSubstituicoesProprietario(numeroSubstituicoes)
                gravaLog("Elgin_NumeroSubstituicoesProprietario", "[" + numeroSubstituicoes.ToString + "]", "-", "-", gravaLogI, LogType.Information)

                retornoSubst = numeroSubstituicoes.ToString
            Else ' 1 -> Data
                ' A date such as dd/MM/yyyy becomes ddMMyyyy, and the substitution argument stays
                ' empty.
                tipoFiltro = "1"

                inicial = inicial.Replace("/", "")
                final = final.Replace("/", "")

                retornoSubst = ""
            End If


            ' The DLL receives bare file names, while existence and deletion are checked against
            ' the current directory, so both rely on the DLL writing relative to the working
            ' directory.
            Dim path = System.IO.Directory.GetCurrentDirectory()
            Dim arquivoDownload As String = "RETORNO.MFD"

            Dim pathDownload As String = String.Concat(path, "\", arquivoDownload)

            Dim arquivoRetorno As String = "espelho_mfd.txt"
            Dim pathRetorno As String = String.Concat(path, "\", arquivoRetorno)


            ' The raw download goes to RETORNO.MFD and is then converted in a second call.
            Dim ret As Boolean = (Elgin_DownloadMFD(arquivoDownload, tipoFiltro, inicial, final, retornoSubst) = 1)
            ' And does not short-circuit, so Elgin_FormatoDadosMFD is called even when the
            ' download returned something other than 1. The path is returned only if both calls
            ' returned 1 and the text file exists.
            If (ret And Elgin_FormatoDadosMFD(arquivoDownload, arquivoRetorno, "0", tipoFiltro, inicial, final, retornoSubst) = 1 And System.IO.File.Exists(pathRetorno)) Then
                gravaLog("Elgin_DownloadMFD", "[" + arquivoDownload + "], [" + inicial + "], [" + final + "], [" + tipoFiltro + "], [" + retornoSubst + "]", "1", "-", gravaLogI, LogType.Information)
                ' The raw download file is removed only on success. On failure it is left in
                ' place.
                System.IO.File.Delete(pathDownload)
                Return pathRetorno
            Else
                gravaLog("Elgin_DownloadMFD", "[" + arquivoDownload + "], [" + inicial + "], [" + final + "], [" + tipoFiltro + "], [" + retornoSubst + "]", "0", "-", gravaLogI, LogType.Information)
                Return ""
            End If

        End Function

#Region "ECFBinarios"

        ''' <summary>
        ''' Dumps the printer memories to C:\Fendatra\Memoria.tdm, then converts the requested range
        ''' into a file under C:\Fendatra\. A missing serial number, a failed dump or a failed
        ''' substitution read throws. A failed conversion returns "".
        ''' </summary>
        Function Fendatra_AtoCotepe1704(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String, ByVal tipo_geracao As Integer) As String Implements IImpressora.Fendatra_AtoCotepe1704

            ' The memory dump is always written to this one fixed path, which is later read as the
            ' source of the conversion.
            Dim numeroSerie As String
            Dim numeroSubstituicoes As New StringBuilder(4)

            Dim arquivoMemoria As String = "C:\Fendatra\Memoria.tdm"

            Dim retornoSubst As String


            Dim retornoFuncao As Integer

            Dim tipoDownload As String

            numeroSerie = Fendatra_NumeroSerieImpressora()

            If String.IsNullOrEmpty(numeroSerie) Then Throw New System.Exception("Não foi possível ler o número de série do ECF")

            ' The third argument True is passed as AguardaLeitura.
            retornoFuncao = Elgin_LeMemoriasBinario(arquivoMemoria, numeroSerie, True)

            'aguarda o download de todas as memórias
            Thread.Sleep(20000)

            gravaLog("Elgin_LeMemoriasBinario", "[" + arquivoMemoria + "], [" + numeroSerie + "], [" + "True" + "]", retornoFuncao.ToString(), "-", gravaLogI, LogType.Information)

            If retornoFuncao <> 1 Then Throw New System.Exception("Não foi possível realizar o download da memória fiscal e memória de fita detalhe do ECF.")

            retornoFuncao = Elgin_NumeroSubstituicoesProprietario(numeroSubstituicoes)

            If retornoFuncao <> 1 Then Throw New System.Exception("Não foi possível ler o número de substituições de propritário do ECF.")

            ' Parsing as an integer drops leading zeros. Example: "0001" becomes "1". A
            ' non-numeric buffer makes Integer.Parse throw.
            retornoSubst = Integer.Parse(numeroSubstituicoes.ToString).ToString

            ' "C" filters by COO padded to six digits. Any other value is read as a date and the
            ' filter letter becomes "M".
            If tipo_filtros = "C" Then

                inicial = inicial.PadLeft(6, "0")
                final = final.PadLeft(6, "0")

            Else

                ' Date.Parse follows the current culture, and the result is written as yyyyMMdd.
                ' An unparsable date throws FormatException.
                inicial = Date.Parse(inicial).ToString("yyyyMMdd")
                final = Date.Parse(final).ToString("yyyyMMdd")

                tipo_filtros = "M"

            End If

            Dim filtrotipo As Integer

            ' Asc yields the character code of the filter letter, 67 for "C" and 77 for "M", and
            ' that code is passed as the TipoPeriodo integer.
            filtrotipo = Asc(tipo_filtros)

            gravaLog("Elgin_GeraArquivoATO17Binario - tipoPeriodo", "[Periodo Convertido:" & filtrotipo & "], [" & "Periodo:" & tipo_filtros & "]", retornoFuncao.ToString, "-", gravaLogI, LogType.Information)

            ' 0 gives "MF", 1 gives "MFD", 2 gives "TDM", and any other value throws
            ' ArgumentException before the conversion runs.
            Select Case tipo_geracao
                Case 0 'Somente Memória Fiscal
                    tipoDownload = "MF"
                Case 1 'Memória Fiscal e Fita Detalhe
                    tipoDownload = "MFD"
                Case 2 'Todas as Memórias do ECF (TDM)
                    tipoDownload = "TDM"
                Case Else
                    Throw New System.ArgumentException("O tipo de geração especificado não é válido.")
            End Select

            ' FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704 builds the destination name from the
            ' download type and serial number under C:\Fendatra\.
            Dim arquivoDestino As String = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704(tipoDownload, numeroSerie, "C:\Fendatra\")

            gravaLog("Elgin_GeraArquivoATO17Binario Inicio", "[" + arquivoMemoria + "], [" + arquivoDestino + "], [" + inicial + "], [" + final + "], [" + filtrotipo.ToString + "], [" + retornoSubst + "], [" + tipoDownload + "]", retornoFuncao.ToString, "-", gravaLogI, LogType.Information)

            ' The substitution count goes in the Usuario argument, and tipoDownload is sent as
            ' TipoLeitura.
            retornoFuncao = Elgin_GeraArquivoATO17Binario(arquivoMemoria, arquivoDestino, inicial, final, filtrotipo, retornoSubst, tipoDownload)

            gravaLog("Elgin_GeraArquivoATO17Binario Fim", "[" + arquivoMemoria + "], [" + arquivoDestino + "], [" + inicial + "], [" + final + "], [" + filtrotipo.ToString + "], [" + retornoSubst + "], [" + tipoDownload + "]", retornoFuncao.ToString, "-", gravaLogI, LogType.Information)

            If retornoFuncao <> 1 Then
                Return ""
            Else
                ' Post-processing by FuncoesAuxiliares.RemoveLinhaEad runs only on success, before
                ' the path is returned.
                FuncoesAuxiliares.RemoveLinhaEad(arquivoDestino)
                Return arquivoDestino
            End If

        End Function

        ''' <summary>
        ''' Same flow as Fendatra_AtoCotepe1704 without the 20-second pause. The output file is
        ''' always named under C:\Fendatra\.
        ''' </summary>
        Function Fendatra_AtoCotepe1704Binario(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As TipoFiltroAtoCotepe1704, ByVal tipo_geracao As TipoArquivoAtoCotepe1704, ByVal destino_arquivos As String) As String Implements IImpressora.Fendatra_AtoCotepe1704Binario

            ' Unlike Fendatra_AtoCotepe1704, the filter and file type come in as enums, and
            ' destino_arquivos is not used in building the path.
            Dim numeroSerie As String
            Dim numeroSubstituicoes As New StringBuilder(4)

            Dim arquivoMemoria As String = "C:\Fendatra\Memoria.tdm"

            Dim retornoSubst As String
            Dim tipoFiltro As String


            Dim retornoFuncao As Integer

            Dim tipoDownload As String

            numeroSerie = Fendatra_NumeroSerieImpressora()

            If String.IsNullOrEmpty(numeroSerie) Then Throw New System.Exception("Não foi possível ler o número de série do ECF")

            retornoFuncao = Elgin_LeMemoriasBinario(arquivoMemoria, numeroSerie, True)

            gravaLog("Elgin_LeMemoriasBinario", "[" + arquivoMemoria + "], [" + numeroSerie + "], [" + "True" + "]", retornoFuncao.ToString(), "-", gravaLogI, LogType.Information)

            If retornoFuncao <> 1 Then Throw New System.Exception("Não foi possível realizar o download da memória fiscal e memória de fita detalhe do ECF.")

            retornoFuncao = Elgin_NumeroSubstituicoesProprietario(numeroSubstituicoes)

            If retornoFuncao <> 1 Then Throw New System.Exception("Não foi possível ler o número de substituições de propritário do ECF.")

            retornoSubst = Integer.Parse(numeroSubstituicoes.ToString).ToString

            ' Any value other than TipoFiltroAtoCotepe1704.COO is treated as a date filter.
            If tipo_filtros = TipoFiltroAtoCotepe1704.COO Then

                inicial = inicial.PadLeft(6, "0")
                final = final.PadLeft(6, "0")

                tipoFiltro = "C"

            Else

                inicial = Date.Parse(inicial).ToString("yyyyMMdd")
                final = Date.Parse(final).ToString("yyyyMMdd")

                tipoFiltro = "M"

            End If

            ' MF gives "MF", MFD gives "MFD", and every other enum value falls through to "TDM"
            ' without raising an error.
            If tipo_geracao = TipoArquivoAtoCotepe1704.MF Then tipoDownload = "MF" Else If tipo_geracao = TipoArquivoAtoCotepe1704.MFD Then tipoDownload = "MFD" Else tipoDownload = "TDM"


            Dim arquivoDestino As String = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704(tipoDownload, numeroSerie, "C:\Fendatra\")


            ' Asc(tipoFiltro) gives 67 for "C" and 77 for "M", the same codes the string-based
            ' method sends.
            retornoFuncao = Elgin_GeraArquivoATO17Binario(arquivoMemoria, arquivoDestino, inicial, final, Asc(tipoFiltro), retornoSubst, tipoDownload)

            gravaLog("Elgin_GeraArquivoATO17Binario", "[" + arquivoMemoria + "], [" + arquivoDestino + "], [" + inicial + "], [" + final + "], [" + CStr(tipo_filtros) + "], [" + retornoSubst + "], [" + tipoDownload + "]", retornoFuncao.ToString, "-", gravaLogI, LogType.Information)

            If retornoFuncao <> 1 Then
                Return ""
            Else
                FuncoesAuxiliares.RemoveLinhaEad(arquivoDestino)
                Return arquivoDestino
            End If

        End Function

        ''' <summary>
        ''' Generates the daily file for one movement date. The DLL chooses the file name and writes
        ''' it into arquivoERD, and the path is returned only when the call succeeded and the file
        ''' exists.
        ''' </summary>
        Public Function Fendatra_Cat52(ByVal data As String) As String Implements IImpressora.Fendatra_Cat52

            Dim arquivoERD As New StringBuilder(1024)

            ' Convert.ToDateTime follows the current culture. The date is then written as yyyyMMdd
            ' and used as both the start and the end of the range.
            data = Convert.ToDateTime(data).ToString("yyyyMMdd")

            ' Passes 1 as TipoPeriodo and 0 as TipoLeitura, with a 1024-character buffer for the
            ' generated path.
            Dim ret As Integer = Elgin_GeraRFDBinario(data, data, 1, 0, arquivoERD)

            ' Runs before the return code is checked, so it also receives whatever path text is in
            ' the buffer after a failed call.
            FuncoesAuxiliares.RemoveLinhaEad(arquivoERD.ToString)

            gravaLog("Elgin_GeraRFDBinario", "[" & data & ", " & data & ", " & _
                "[0]" & ", " & _
                "[0]" & ", [" & arquivoERD.ToString & "]", ret.ToString, "-", gravaLogI, LogType.Information)

            ' AndAlso skips the existence check when the call failed.
            If ret = 1 AndAlso IO.File.Exists(arquivoERD.ToString) Then
                Return arquivoERD.ToString
            Else
                Return ""
            End If

        End Function
#End Region

        ''' <summary>
        ''' The paper cut sits between the reading and the mapping of its result.
        ''' </summary>
        Public Function Fendatra_LeituraX() As Integer Implements IImpressora.Fendatra_LeituraX
            Dim ret As Integer
            ret = Elgin_LeituraX()
            AcionaGuilhotina()
            Return Fendatra_TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Records the day's initial COO before issuing the Z, then sends empty date and time
        ''' strings to Elgin_ReducaoZ. Fendatra_DadosUltimaReducao later reads the recorded COO.
        ''' </summary>
        Public Function Fendatra_ReducaoZ() As Integer Implements IImpressora.Fendatra_ReducaoZ

            'Repetições de Nº COO
            'Se já ocorreu alguma leitura X ou alguma redução Z para o número atual de COO, 
            'a impressora passa a imprimir o número atual de COO acrescido de uma 
            'unidade. Caso já tenha acontecido alguma leitura X ou alguma redução Z para o COO+1, 
            'o número passa a ser o COO+2 e assim sucessivamente.

            'Caso o número do primeiro COO não tenha ocorrido a repetição (por exemplo, 
            'não foi emitida nenhuma redução Z nem leitura X com este número de COO), 
            'então o primeiro COO será impresso corretamente.

            'Caso a rotina de atualização da meta tenha chamado o comando PAF.ECF abrir 
            'relatório Diário e os documentos que originaram este relatório tenham sido gerados 
            'por outro programa, este comando não pode ser utilizado para impressão de uma 
            'redução Z. O número de COO não vai ser atualizado de acordo com o último COO do 
            'programa que chama o comando abrir relatório Diário. 

            Dim tmpCooInicial As New StringBuilder(6, 6)
            ' Both buffers have a fixed capacity and maximum of 6 for the six-digit COO values.
            Dim tmpCooFinal As New StringBuilder(6, 6)

            Dim ret As Integer


            ' Read before the Z is issued, so the COO range belongs to the movement that the Z
            ' closes.
            ret = Elgin_InicioFimCOOsMFD(tmpCooInicial, tmpCooFinal)

            gravaLog("Elgin_InicioFimCOOsMFD", "[" + tmpCooInicial.ToString + "], [" + tmpCooFinal.ToString + "]", ret.ToString, "-", gravaLogI, LogType.Information)

            Dim auxiliarCOO As Integer

            ' Parsing as an integer drops leading zeros. Example: "000123" is stored as "123". A
            ' failed call or a non-numeric buffer leaves the previously stored value untouched.
            If (ret = 1) AndAlso Integer.TryParse(tmpCooInicial.ToString(), auxiliarCOO) Then
                _cooInicialMovimentacao = auxiliarCOO.ToString()
            End If

            Dim dataMovimento As String = ""
            Dim horaMovimento As String = ""

            ' Empty date and time are passed. The Z result is mapped only after the paper cut.
            ret = Elgin_ReducaoZ(dataMovimento, horaMovimento)
            AcionaGuilhotina()
            Return Fendatra_TrataRetorno(ret)

        End Function

        ''' <summary>
        ''' Runs the Z and, only when it succeeded (0), adjusts daylight saving time. The return
        ''' then encodes both results: Z success with DST configured gives 0 + 0 + 2 = 2, Z success
        ''' with DST failing gives 0 + 1 + 2 = 3, and a failed Z returns its own code (1 or -2)
        ''' unchanged.
        ''' </summary>
        Public Function Fendatra_ReducaoZ(ByVal ativarHorarioVerao As Boolean) As Integer Implements IImpressora.Fendatra_ReducaoZ

            Dim retorno As Integer
            Dim retornoHorarioVerao As Integer = 0

            retorno = Fendatra_ReducaoZ()
            If retorno = 0 Then
                ' Adding 2 keeps the combined codes apart from the plain Z codes 0, 1 and -2.
                retornoHorarioVerao += If(Fendatra_ConfigurarHorarioVerao(ativarHorarioVerao), 0, 1) + 2
            End If
            Return retorno + retornoHorarioVerao

        End Function


        ' Impressão de textos não fiscais ("Smashing" e "Table Forms)
        Protected Overrides Function ImprimirTexto(ByVal texto As String) As Integer
            ' Returns the raw DLL code, not the value mapped through Fendatra_TrataRetorno.
            Return Elgin_RelatorioGerencial(texto)
        End Function

        ' Impressao do Cod Barras
        Protected Overrides Function ImprimirCodigoBarras(ByVal codigo As String) As Integer

            Dim retorno As Integer
            retorno = 0

            ' Fixed settings: 60 for height, 0 for width, 2 for position, 0 for font and 5 for
            ' margin. The configuration result is only logged.
            retorno = Elgin_ConfiguraCodigoBarrasMFD(60, 0, 2, 0, 5)
            gravaLog("Bematech_FI_ConfiguraCodigoBarrasMFD", "60, 0, 2, 0, 5", retorno.ToString, String.Empty, gravaLogI, LogType.Information)

            ' The code is uppercased before printing as CODE128.
            retorno = Elgin_CodigoBarrasCODE128MFD(UCase(codigo))
            gravaLog("Elgin_CodigoBarrasCODE128MFD", UCase(codigo), retorno.ToString, String.Empty, gravaLogI, LogType.Information)

            ' Returns the raw DLL code of the barcode call, not a value mapped through
            ' Fendatra_TrataRetorno.
            Return retorno

        End Function

        ''' <summary>
        ''' Builds one semicolon-separated line describing the last Z from the comma-separated data
        ''' returned by Elgin_DadosUltimaReducaoMFD, plus ECF number, serial number, Z date/time and
        ''' movement date. Each failing query returns a message starting with "[ERRO]". The line
        ''' ends with two "|"-joined rate lists, ICMS first and then ISS. StrCaminhoArquivo is not
        ''' used.
        ''' </summary>
        Public Function Fendatra_DadosUltimaReducao(ByVal StrCaminhoArquivo As String) As String Implements IImpressora.Fendatra_DadosUltimaReducao

            Dim ret As Integer

            Dim numeroECF As String
            Dim numeroSerieECF As String

            Dim data As String
            Dim COOInicial As String

            Dim dataReducao As New StringBuilder(6)
            Dim horaReducao As New StringBuilder(6)
            Dim dataMovimento As New StringBuilder(6)

            Dim dadosZ As New StringBuilder(1278)
            Dim x As String()
            Dim ValTotalIcms As Decimal = 0
            Dim ValTotalIss As Decimal = 0
            Dim ValVendaBruta As Decimal = 0
            Dim totalizadores As String
            Dim alqIss As New StringBuilder(BUFFERMIN)
            Dim indicesIss As String()
            Dim i As Integer = 1
            Dim indAliq As Integer = 1


            ' dadosZ holds up to 1278 characters. The fields are addressed by position after the
            ' split, so x needs at least 36 entries (x(35) is read) or an IndexOutOfRangeException
            ' is thrown.
            ret = Elgin_DadosUltimaReducaoMFD(dadosZ)

            gravaLog("Elgin_DadosUltimaReducaoMFD", "[" + dadosZ.ToString + "]", ret.ToString, "Requisita dados da Redução Z da impressora", gravaLogI, LogType.Information)

            If ret <> 1 Then
                Return "[ERRO] Não foi possível requisitar os dados da Redução Z da impressora"
            Else
                ' Field positions used below: x(1) date, x(2) COO, x(3) Z number, x(15) CRO, x(16)
                ' packed totals, x(17) to x(22) I/N/F values for ICMS and ISS, x(23) to x(28)
                ' non-fiscal, discount and surcharge values, x(35) packed rates.
                x = Split(dadosZ.ToString, ",")
            End If

            ' x(2) is written later in the field labelled as the end of the reduction, and x(1) in
            ' the field labelled as its start.
            COOInicial = x(2)

            data = x(1)

            ' The ECF and serial numbers come from this class's own query methods, which return ""
            ' on failure. That empty result is what the checks below detect.
            numeroECF = Fendatra_NumeroECF()

            gravaLog("Fendatra_NumeroECF", "-", numeroECF.ToString, "Verificando número ECF", gravaLogI, LogType.Information)

            If numeroECF = "" Then
                Return "[ERRO] Não foi possível verificar o número de ECF da impressora"
            End If

            numeroSerieECF = Fendatra_NumeroSerieImpressora()

            gravaLog("Fendatra_NumeroSerieImpressora", "-", numeroSerieECF.ToString, "Verificando número de série da impressora", gravaLogI, LogType.Information)

            If numeroSerieECF = "" Then
                Return "[ERRO] Não foi possível verificar o número de série da impressora"
            End If

            ' Buffers of 6 characters receive the date and time that are reformatted when the
            ' output line is built.
            ret = Elgin_DataHoraReducao(dataReducao, horaReducao)

            gravaLog("Elgin_DataHoraReducao", "[" + dataReducao.ToString + "], [" + horaReducao.ToString + "]", ret.ToString, "Requisitando a data e a hora da última Redução Z", gravaLogI, LogType.Information)

            If ret <> 1 Then
                Return "[ERRO] Não foi possível requisitar a data e hora da última Redução Z"
            End If

            ret = Elgin_DataMovimentoUltimaReducaoMFD(dataMovimento)

            gravaLog("Elgin_DataMovimentoUltimaReducaoMFD", "[" + dataMovimento.ToString + "]", ret.ToString, "Requisitando a data do movimento da última Redução Z", gravaLogI, LogType.Information)

            If ret <> 1 Then
                Return "[ERRO] Não foi possível requisitar a data do movimento da última Redução Z"
            End If

            ret = Elgin_VerificaIndiceAliquotasIss(alqIss)

            gravaLog("Elgin_VerificaIndiceAliquotasIss", "[" + alqIss.ToString + "]", ret.ToString, "-", gravaLogI, LogType.Information)

            If ret <> 1 Then
                Return "[ERRO] Não foi possível carregar as alíquotas ISS cadastradas no ECF."
            End If

            ' ISS register indices are two-digit strings, matched against each block's index
            ' padded to two digits, as in IndiceAliquota.
            indicesIss = Split(alqIss.ToString, ",")

            ' Total de canceladamentos
            ValTotalIcms = 0
            ' Decimal.Parse on each field throws FormatException on empty or non-numeric text, so
            ' a malformed reply from the printer surfaces as an exception rather than an "[ERRO]"
            ' string.
            ValTotalIcms = ValTotalIcms + Decimal.Parse(x(17))
            ValTotalIcms = ValTotalIcms + Decimal.Parse(x(18))
            ValTotalIcms = ValTotalIcms + Decimal.Parse(x(19))

            totalizadores = x(16)
            i = 1
            indAliq = 1

            ' x(16) is read as sixteen fixed 14-character blocks starting at positions 1, 15, 29
            ' and so on up to 211. The block at position 1 + 14*(n-1) belongs to register n.
            ' Example: position 29 is register "03". x(16) must be at least 224 characters long,
            ' because Mid past the end returns "" and Decimal.Parse then throws.
            While i < 224
                If Array.IndexOf(Of String)(indicesIss, indAliq.ToString.PadLeft(2, "0")) = -1 Then ' Se retornar -1, não é ISS, é ICMS
                    ValTotalIcms = ValTotalIcms + Decimal.Parse(Mid(totalizadores, i, 14))
                End If
                i = i + 14
                indAliq = indAliq + 1
            End While

            ValTotalIss = 0
            ValTotalIss = ValTotalIss + Decimal.Parse(x(20))
            ValTotalIss = ValTotalIss + Decimal.Parse(x(21))
            ValTotalIss = ValTotalIss + Decimal.Parse(x(22))

            i = 1
            indAliq = 1

            ' Walks the same sixteen blocks again, this time keeping only ISS positions. ValTotalIss
            ' ends up as the ISS I/N/F values x(20) to x(22) plus the ISS rate blocks.
            While i < 224
                If Not Array.IndexOf(Of String)(indicesIss, indAliq.ToString.PadLeft(2, "0")) = -1 Then ' Se retornar -1, não é ISS, é ICMS
                    ValTotalIss = ValTotalIss + Decimal.Parse(Mid(totalizadores, i, 14))
                End If
                i = i + 14
                indAliq = indAliq + 1
            End While

            ' Gross sales are the ICMS and ISS totals plus the four non-fiscal values x(23),
            ' x(24), x(27) and x(28).
            ValVendaBruta = 0
            ValVendaBruta = ValVendaBruta + ValTotalIcms
            ValVendaBruta = ValVendaBruta + ValTotalIss
            ' Somando o valor dos não fiscais
            ValVendaBruta = ValVendaBruta + Decimal.Parse(x(27))
            ValVendaBruta = ValVendaBruta + Decimal.Parse(x(28))
            ValVendaBruta = ValVendaBruta + Decimal.Parse(x(23))
            ValVendaBruta = ValVendaBruta + Decimal.Parse(x(24))

            Dim retorno As String = ""
            ' dataReducao arrives as ddMMyy. Inserting "20" before the year gives ddMM20yy, followed by
            ' ':' and the six-character time from horaReducao.
            retorno = retorno & Mid(dataReducao.ToString, 1, 4) & "20" & Mid(dataReducao.ToString, 5, 2) & ":" & Mid(horaReducao.ToString, 1, 6) + ";"
            retorno = retorno & Mid(dataMovimento.ToString, 1, 4) & "20" & Mid(dataMovimento.ToString, 5, 2) + ";"
            ' Field order of the output: Z date and time, movement date, ECF number, serial
            ' number, x(1), x(2), the COO stored by Fendatra_ReducaoZ, Z number, CRO, gross sales,
            ' x(27), x(23), ISS total, x(28), x(24), ICMS total, discounts, surcharges, then the
            ' two rate lists.
            retorno = retorno & numeroECF & ";"
            retorno = retorno & numeroSerieECF & ";"
            retorno = retorno & data & ";" ' Inicio da Redução MFD
            retorno = retorno & COOInicial & ";" ' Fim da Redução MFD
            ' _cooInicialMovimentacao is set only by Fendatra_ReducaoZ on this same instance. If
            ' no Z has run here, this field is written as an empty string.
            retorno = retorno & Me._cooInicialMovimentacao & ";"
            ' Totals are written with Decimal.ToString, so their decimal separator follows the
            ' current culture.
            retorno = retorno & x(3) & ";" ' Número da Redução Z
            retorno = retorno & x(15) & ";" ' CRO
            retorno = retorno & (ValVendaBruta).ToString & ";"
            retorno = retorno & x(27) & ";" 'nao fisc banco
            retorno = retorno & x(23) & ";" 'cont nf banco
            retorno = retorno & (ValTotalIss).ToString & ";"
            retorno = retorno & x(28) & ";" 'nao fisc deposito
            retorno = retorno & x(24) & ";" 'cont nf deposito
            retorno = retorno & (ValTotalIcms).ToString & ";"
            retorno = retorno & x(25) & ";" 'descontos
            retorno = retorno & x(26) & ";" 'acrescismos
            ' Varview stays True until an entry has been written, and decides whether the next
            ' entry needs a leading "|".
            Dim Varview As Boolean = True

            i = 1
            Dim indAliqChoice As Integer = 1
            indAliq = 1

            ' Walks the sixteen registers again, this time in step with x(35), where each register
            ' has a 4-character rate at position 1 + 4*(n-1). i ends after 16 steps (1, 5, ...,
            ' 61) while indAliqChoice moves 14 characters per step through x(16).
            While i < 64

                ' Keeps only registers with a nonzero total that are not ISS. Both conditions are
                ' evaluated because And does not short-circuit.
                If Decimal.Parse(Mid(totalizadores, indAliqChoice, 14)) <> 0 And Array.IndexOf(Of String)(indicesIss, indAliq.ToString.PadLeft(2, "0")) = -1 Then
                    If Varview = False Then
                        retorno = retorno & "|"
                    End If
                    ' Each entry has the form rate:total, with the raw 14-character total.
                    ' Example: rate "1800" and total "00000000012345" give "1800:00000000012345".
                    retorno = retorno & Mid(x(35), i, 4) & ":" & Mid(totalizadores, indAliqChoice, 14)
                    Varview = False
                End If
                i = i + 4
                indAliqChoice = indAliqChoice + 14
                indAliq = indAliq + 1
            End While

            If Varview = True Then
                retorno = retorno & "I:" & x(17)
            Else
                retorno = retorno & "|I:" & x(17)
            End If

            ' This semicolon-separated field ends with "|F:" and "|N:" whether or not any rate
            ' entries were written.
            retorno = retorno & "|F:" & x(19)
            retorno = retorno & "|N:" & x(18)

            retorno = retorno & ";"

            Varview = True
            i = 1

            indAliqChoice = 1
            indAliq = 1

            ' Same walk for ISS registers, followed by the ISS I/F/N values from x(20), x(22) and
            ' x(21). This last field has no trailing semicolon.
            While i < 64
                If Decimal.Parse(Mid(totalizadores, indAliqChoice, 14)) <> 0 And Not Array.IndexOf(Of String)(indicesIss, indAliq.ToString.PadLeft(2, "0")) = -1 Then
                    If Varview = False Then
                        retorno = retorno & "|"
                    End If
                    retorno = retorno & Mid(x(35), i, 4) & ":" & Mid(totalizadores, indAliqChoice, 14)
                    Varview = False
                End If
                i = i + 4
                indAliqChoice = indAliqChoice + 14
                indAliq = indAliq + 1
            End While

            If Varview = True Then
                retorno = retorno & "I:" & x(20)
            Else
                retorno = retorno & "|I:" & x(20)
            End If

            retorno = retorno & "|F:" & x(22)
            retorno = retorno & "|N:" & x(21)

            Return retorno
        End Function
        ''' <summary>
        ''' Bit 0 of the fiscal flags decides the result: 0 means the coupon is open, 1 means
        ''' closed, and 2 means the flags could not be read. Fendatra_FechaCupom relies on this to
        ''' decide whether to return the coupon number.
        ''' </summary>
        Public Function Fendatra_CupomFiscalAberto() As Integer Implements IImpressora.Fendatra_CupomFiscalAberto

            Dim StrFlag As String
            StrFlag = VerificaFlagsFiscais()
            ' A length other than 8 means VerificaFlagsFiscais returned a DLL failure code instead
            ' of the bit string.
            If StrFlag.Length = 8 Then
                If Mid(StrFlag, 8, 1) = "1" Then
                    Return 0 ' ABERTO
                Else
                    Return 1
                End If
            Else
                Return 2
            End If
        End Function

        ''' <summary>
        ''' Returns the first six characters of the date buffer and of the time buffer, each
        ''' trimmed, joined by "###". A buffer shorter than six characters makes Substring throw.
        ''' </summary>
        Public Function Fendatra_DataHora() As String Implements IImpressora.Fendatra_DataHora
            Dim data As New StringBuilder(6)
            Dim hora As New StringBuilder(6)

            If Elgin_DataHoraImpressora(data, hora) = 1 Then
                ' "###" is the same separator the rest of this class splits on when it takes
                ' several values in one string.
                Return data.ToString.Substring(0, 6).Trim & "###" & hora.ToString.Substring(0, 6).Trim
            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' Checks bit 7 of ST1 (value 128), the first character of the status string: 0 means yes,
        ''' 1 means no, and 2 means the status could not be read.
        ''' </summary>
        Public Function Fendatra_FimDePapel() As Integer Implements IImpressora.Fendatra_FimDePapel

            Dim StrRetorno As String

            StrRetorno = VerificaRetornoImpressora()
            gravaLog("VerificaRetornoImpressora", "-", StrRetorno, "-", gravaLogI, LogType.Information)

            If StrRetorno.Length = 16 Then

                ' Only ST1 is examined here. The ST2 characters 9 to 16 are ignored.
                If Mid(StrRetorno, 1, 1) = "1" Then
                    Return 0 ' sim
                Else
                    Return 1 ' não
                End If
            Else
                Return 2
            End If
        End Function

        ''' <summary>
        ''' Reads the same sixteen-character status string as Fendatra_FimDePapel.
        ''' </summary>
        Public Function Fendatra_PoucoPapel() As Integer Implements IImpressora.Fendatra_PoucoPapel

            Dim StrRetorno As String

            StrRetorno = VerificaRetornoImpressora()

            gravaLog("VerificaRetornoImpressora", "-", StrRetorno, "-", gravaLogI, LogType.Information)

            ' Verificação para identificação do erro

            If StrRetorno.Length = 16 Then

                ' Character 2 is ST1 bit 6 (value 64). Unlike Fendatra_FimDePapel, an unreadable
                ' status returns 1 ("no") rather than 2.
                If Mid(StrRetorno, 2, 1) = "1" Then
                    Return 0 ' sim
                Else
                    Return 1 ' não
                End If
            Else
                Return 1
            End If

        End Function

        ''' <summary>
        ''' Bit 3 of the fiscal flags (value 8) marks a blocked printer: 0 means blocked, 1 means
        ''' not blocked, and 2 means the flags could not be read.
        ''' </summary>
        Public Function Fendatra_ImpressoraBloqueada() As Integer Implements IImpressora.Fendatra_ImpressoraBloqueada
            Dim StrFlag As String
            StrFlag = VerificaFlagsFiscais()

            gravaLog("VerificaFlagsFiscais", "-", StrFlag, "-", gravaLogI, LogType.Information)
            ' verificação para identificação do erro
            If StrFlag.Length = 8 Then

                ' Position 5 of the eight-character string corresponds to bit 3, because position
                ' 8 holds bit 0.
                If Mid(StrFlag, 5, 1) = "1" Then
                    Return 0 ' impressora bloqueada
                Else
                    Return 1
                End If
            Else
                Return 2
            End If
        End Function

        ''' <summary>
        ''' Constant "no" under the 0/1 flag convention. The printer is not queried.
        ''' </summary>
        Public Function Fendatra_LeituraXPendente() As Integer Implements IImpressora.Fendatra_LeituraXPendente
            Return 1
        End Function

        ' Obtendo o Número do Cupom Fiscal
        Public Function Fendatra_NumeroCupomFiscal() As String Implements IImpressora.Fendatra_NumeroCupomFiscal
            ' On success the coupon number is trimmed and brought to six characters through
            ' FuncoesAuxiliares.strZero. Any failure returns "".
            Dim cupom As New StringBuilder(6)
            If Elgin_NumeroCupom(cupom) = 1 Then
                Return FuncoesAuxiliares.strZero(cupom.ToString.Trim, 6)
            Else
                Return ""
            End If
        End Function

        ' Testando o número do caixa
        Public Function Fendatra_NumeroECF() As String Implements IImpressora.Fendatra_NumeroECF
            ' The cash register number is trimmed and brought to four characters, or "" on
            ' failure. Fendatra_DadosUltimaReducao treats "" as an error.
            Dim caixa As New StringBuilder(4)
            If Elgin_NumeroCaixa(caixa) = 1 Then
                Return FuncoesAuxiliares.strZero(caixa.ToString.Trim, 4)
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Trimmed serial number, or "" on failure. The ATO 17 exports throw when this is empty.
        ''' </summary>
        Public Function Fendatra_NumeroSerieImpressora() As String Implements IImpressora.Fendatra_NumeroSerieImpressora
            Dim serie As New StringBuilder(20)
            If Elgin_NumeroSerie(serie) = 1 Then
                Return serie.ToString.Trim
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Returns 0 only when the query succeeds and the flag is exactly 1. A failed query is
        ''' reported as 1 ("no Z pending") rather than as unreadable.
        ''' </summary>
        Public Function Fendatra_ReducaoZPendente() As Integer Implements IImpressora.Fendatra_ReducaoZPendente
            Dim flagZPendente As Integer

            If (Elgin_VerificaZPendente(flagZPendente) = 1) AndAlso (flagZPendente = 1) Then
                Return 0
            Else
                Return 1
            End If
        End Function

        ' Leitura das Intervenções 
        Public Function Fendatra_Reinicio() As String Implements IImpressora.Fendatra_Reinicio
            ' Reads the intervention counter (CRO), brought to four characters. Only a successful
            ' read is logged.
            Dim intervencoes As New StringBuilder(4)
            If Elgin_NumeroIntervencoes(intervencoes) = 1 Then
                gravaLog("Elgin_NumeroIntervencoes", "[" + intervencoes.ToString + "]", "1", "-", gravaLogI, LogType.Information)
                Return FuncoesAuxiliares.strZero(intervencoes.ToString.Trim, 4)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Returns the subtotal with "." as the decimal separator, the form Fendatra_FechaCupom
        ''' passes to ValorFormasPagamentoFechaCupom, or "" on failure.
        ''' </summary>
        Public Function Fendatra_SubTotal() As String Implements IImpressora.Fendatra_SubTotal
            Dim subTotal As New StringBuilder(14)
            Dim valorSubTotal As String


            If Elgin_SubTotal(subTotal) = 1 Then
                ' The digit string is implicitly converted and divided by 100, then reformatted.
                ' Example under a comma-decimal culture: "1234567" gives 12345.67, then
                ' "12.345,67", then "12345,67", then "12345.67".
                valorSubTotal = FormatNumber((subTotal.ToString.Trim / 100).ToString, 2).Replace(".", "").Replace(",", ".")
                Return valorSubTotal
            Else
                Return ""
            End If
        End Function

        ' Verifica GT
        Public Function Fendatra_GrandeTotal() As String Implements IImpressora.Fendatra_GrandeTotal
            ' The grand total is returned trimmed, exactly as the DLL wrote it, with no decimal
            ' reformatting.
            Dim GT As New StringBuilder(18)
            If Elgin_GrandeTotal(GT) = 1 Then
                Return Trim(GT.ToString)
            Else
                Return ""
            End If


        End Function

        ''' <summary>
        ''' Reads one printer counter named by its abbreviation into a six-character buffer. The DLL
        ''' result is ignored, so a failed read returns whatever the buffer holds, trimmed. An
        ''' unknown name throws ArgumentException before any printer call.
        ''' </summary>
        Public Function Fendatra_ObterContador(ByVal contador As String) As String Implements IImpressora.Fendatra_ObterContador
            Dim valor As New StringBuilder(6)

            ' Case matching is exact and case-sensitive, so "coo" is rejected.
            Select Case contador
                Case "COO"
                    Elgin_NumeroCupom(valor)
                    gravaLog("Elgin_NumeroCupom", "[" + valor.ToString + "]", "-", "-", gravaLogI, LogType.Information)

                Case "CRZ"
                    Elgin_NumeroReducoes(valor)
                    gravaLog("Elgin_NumeroReducoes", "[" + valor.ToString + "]", "-", "-", gravaLogI, LogType.Information)

                Case "CRO"
                    Elgin_NumeroIntervencoes(valor)
                    gravaLog("Elgin_NumeroIntervencoes", "[" + valor.ToString + "]", "-", "-", gravaLogI, LogType.Information)

                Case "GNF"
                    Elgin_NumeroOperacoesNaoFiscais(valor)
                    gravaLog("Elgin_NumeroOperacoesNaoFiscais", "[" + valor.ToString + "]", "-", "-", gravaLogI, LogType.Information)

                Case "CDC"
                    Elgin_ContadorComprovantesCreditoMFD(valor)
                    gravaLog("Elgin_ContadorComprovantesCreditoMFD", "[" + valor.ToString + "]", "-", "-", gravaLogI, LogType.Information)

                Case "NFC"
                    Elgin_ContadorOperacoesNaoFiscaisCanceladasMFD(valor)
                    gravaLog("Elgin_ContadorOperacoesNaoFiscaisCanceladasMFD", "[" + valor.ToString + "]", "-", "-", gravaLogI, LogType.Information)

                Case "GRG"
                    Elgin_ContadorRelatoriosGerenciaisMFD(valor)
                    gravaLog("Elgin_ContadorRelatoriosGerenciaisMFD", "[" + valor.ToString + "]", "-", "-", gravaLogI, LogType.Information)

                Case "CCF"
                    Elgin_ContadorCupomFiscalMFD(valor)
                    gravaLog("Elgin_ContadorCupomFiscalMFD", "[" + valor.ToString + "]", "-", "-", gravaLogI, LogType.Information)

                Case Else
                    Throw New System.ArgumentException("O contador especificado não é válido.")

            End Select

            Return valor.ToString.Trim

        End Function

        ''' <summary>
        ''' Inserts a comma before the last two digits of the raw value. Example: "12345" becomes
        ''' "123,45". "0", or any value shorter than three characters such as "99", returns "".
        ''' </summary>
        Public Function Fendatra_VendaBruta() As String Implements IImpressora.Fendatra_VendaBruta

            Dim vendaBruta As New StringBuilder(14)
            Elgin_VendaBruta(vendaBruta)
            gravaLog("Elgin_VendaBruta", "[" + vendaBruta.ToString + "]", "-", "-", gravaLogI, LogType.Information)
            Dim valor As String = vendaBruta.ToString.Trim

            ' And evaluates both conditions. Neither one can throw here, so the result is the same
            ' as with AndAlso.
            If valor <> "0" And valor.Length >= 3 Then
                Return valor.Substring(0, valor.Length - 2) & "," & valor.Substring(valor.Length - 2, 2)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' "A" (rounding) only when the query succeeds and the flag is "0". A failed query or any
        ''' other flag gives "T" (truncation). Fendatra_IniciaComunicacao stores the result in
        ''' _arredondamento.
        ''' </summary>
        Public Function Fendatra_VerificaTruncamento() As String Implements IImpressora.Fendatra_VerificaTruncamento
            Dim flagRetorno As Integer
            Dim flagTruncamento As New StringBuilder(1)
            flagRetorno = Elgin_VerificaTruncamento(flagTruncamento)
            gravaLog("Elgin_VerificaTruncamento", "[" + flagTruncamento.ToString + "]", flagRetorno.ToString, "-", gravaLogI, LogType.Information)

            If (flagRetorno = 1) AndAlso (flagTruncamento.ToString.Trim = "0") Then
                Return "A" '"Arredondamento"
            Else
                Return "T" '"Truncamento"
            End If
        End Function

        ''' <summary>
        ''' Brings the printer's daylight-saving state in line with ativar, reading it from bit 2 of
        ''' the fiscal flags (value 4). Elgin_ProgramaHorarioVerao takes no argument and is called
        ''' only when the current state differs from the requested one.
        ''' </summary>
        Public Function Fendatra_ConfigurarHorarioVerao(ByVal ativar As Boolean) As Boolean Implements IImpressora.Fendatra_ConfigurarHorarioVerao

            ' Starts at 1 so that, when no change is needed, the method returns True without
            ' calling the DLL.
            Dim ret As Integer = 1
            Dim StrFlag As String

            StrFlag = VerificaFlagsFiscais()

            ' Unreadable flags return False without attempting any change.
            If StrFlag.Length = 8 Then
                ' Position 6 of the flag string is bit 2. Example: flags "00000100" mean daylight
                ' saving is on, so ativar = False triggers the call and ativar = True does
                ' nothing.
                If Mid(StrFlag, 6, 1) = "1" Then
                    If Not ativar Then
                        ret = Elgin_ProgramaHorarioVerao()
                    End If
                Else
                    If ativar Then
                        ret = Elgin_ProgramaHorarioVerao()
                    End If
                End If
                gravaLog("Elgin_ProgramaHorarioVerao", "[" & ativar & "]", ret.ToString, "-", gravaLogI, LogType.Information)

                If (ret = 1) Then
                    Return True
                Else
                    Return False
                End If

            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' True only when the flags were read and bit 2 (value 4) is set. Unreadable flags leave
        ''' Valor at its default of False.
        ''' </summary>
        Public Function Fendatra_HorarioVerao() As Boolean Implements IImpressora.Fendatra_HorarioVerao

            Dim StrFlag As String
            Dim Valor As Boolean

            StrFlag = VerificaFlagsFiscais()

            If StrFlag.Length = 8 Then
                If Mid(StrFlag, 6, 1) = "1" Then
                    Valor = True
                Else
                    Valor = False
                End If
            End If

            Return Valor

        End Function

        ''' <summary>
        ''' Returns the percentage of detailed memory still free, or 0 when the text cannot be
        ''' parsed. The DLL result code is not checked.
        ''' </summary>
        Public Function FendatraRecuperarPercentualMemoriaFiscalDisponivel() As Decimal Implements IImpressora.FendatraRecuperarPercentualMemoriaFiscalDisponivel

            Dim percentual As Decimal = 0

            ' A six-space string is passed as the DLL's output argument.
            Dim memoriaFiscal As String = Space(6)

            Dim ret As Integer = Elgin_PercentualLivreMFD(memoriaFiscal)

            ' The percent sign is removed before parsing. Decimal.TryParse follows the current
            ' culture and leaves percentual at 0 when it fails.
            memoriaFiscal = memoriaFiscal.Replace("%", "")

            Decimal.TryParse(memoriaFiscal.ToString, percentual)

            Return percentual

        End Function

        ' Comprovante não fiscal não vinculado - ELGIN possui alguns detalhes sobre este comprovante
        Public Function Fendatra_CupomNaoFiscalNaoVinculado(ByVal totalizador As String, ByVal valor As String, ByVal FormaPagamento As String, ByVal IndiceVinculado As String, ByVal TextoLivre As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalNaoVinculado

            ' Issues a non-fiscal receipt for totalizador: opens it, registers the sum of the
            ' payment values, registers each payment and closes with the free text. The first
            ' failing step stops the rest. The paper is cut in every case, and the last DLL result
            ' is mapped and returned.
            Dim ret As Integer
            Dim vFormas() As String
            Dim vValores() As String
            Dim valor_total As Double = 0
            Dim indFirstFormaPGTO As Integer


            ' Same Chr(27) split as in Fendatra_FechaCupom, turning "###" into an element
            ' separator.
            vFormas = FormaPagamento.Replace("###", Chr(27)).Split(Chr(27))
            vValores = valor.Replace("###", Chr(27)).Split(Chr(27))

            Dim x As Integer

            indFirstFormaPGTO = -1

            ' Each value is compared to 0 through implicit conversion. Values at or above 0 are
            ' added to the total and reformatted with two decimals and no "." separator. Example:
            ' "10.00###5.5" gives a total of 15.5 and values "10,00" and "5,50".
            For x = 0 To (vValores.Length - 1)
                ' A value that cannot be converted to a number throws InvalidCastException here,
                ' before the printer is contacted.
                If vValores(x) >= 0 Then
                    valor_total = valor_total + vValores(x).Replace(".", ",")
                    vValores(x) = FormatNumber(CDbl(vValores(x).Replace(".", ",")), 2).Replace(".", "")
                    If indFirstFormaPGTO = -1 Then indFirstFormaPGTO = x
                End If
            Next

            ' Somando caso haja mais de uma forma de pagamento

            If indFirstFormaPGTO >= 0 Then
                ' Both "<br>" and "<BR>" become CR LF, and the text is then limited to 490
                ' characters.
                TextoLivre = TextoLivre.Replace("<br>", "<BR>")
                TextoLivre = TextoLivre.Replace("<BR>", vbCrLf)
                If TextoLivre.Length > 490 Then
                    TextoLivre = TextoLivre.Substring(0, 490)
                End If

                Dim indice As String = ""
                Dim nome As String = ""
                Dim cgccpf As String = ""

                ' Opened with empty index, name and identification. When no value was at or above
                ' 0, this block is skipped, ret keeps its default of 0, and the method returns 1
                ' after cutting the paper.
                ret = Elgin_AbreRecebimentoNaoFiscalMFD(indice, nome, cgccpf)
                gravaLog("Elgin_AbreRecebimentoNaoFiscalMFD", "[], [], []", ret.ToString, "Retorno da impressora; Abrindo cupom não fiscal;", gravaLogI, LogType.Information)

                If ret = 1 Then

                    ' Impressão do valor parcial
                    cgccpf = FormatNumber(valor_total, 2).Replace(".", "")
                    ' cgccpf is reused to hold the formatted total, for example "15,50". The
                    ' receipt is registered as one amount under the totalizador index.
                    ret = Elgin_EfetuaRecebimentoNaoFiscalMFD(totalizador, cgccpf)
                    gravaLog("Elgin_EfetuaRecebimentoNaoFiscalMFD", "[" + totalizador + "], [" + FormatNumber(valor_total, 2).Replace(".", "") + "]", ret.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)

                    If ret = 1 Then

                        ' Payments start at the first index whose value passed the check, and the
                        ' loop stops at the first failed payment.
                        For x = indFirstFormaPGTO To (vFormas.Length - 1)
                            If ret = 1 Then

                                ret = Elgin_EfetuaFormaPagamento(vFormas(x), vValores(x))
                                gravaLog("Elgin_EfetuaFormaPagamento", "[" + vFormas(x).ToString + "], [" + vValores(x).ToString + "]", ret.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
                            Else
                                Exit For
                            End If
                        Next

                        If ret = 1 Then
                            If Len(TextoLivre) > 490 Then
                                TextoLivre = Left(TextoLivre, 490)
                            End If
                            ret = Elgin_FechaRecebimentoNaoFiscalMFD(TextoLivre)
                            gravaLog("Elgin_FechaRecebimentoNaoFiscalMFD", "[" + TextoLivre + "]", ret.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
                        End If

                    End If


                End If

            End If
            ' Runs after both success and failure, including when no receipt was opened.
            AcionaGuilhotina()
            Return Fendatra_TrataRetorno(ret)

        End Function

        ''' <summary>
        ''' The amount has "." switched to "," before it is sent. The indice argument is not used,
        ''' and the paper is cut before the result is mapped.
        ''' </summary>
        Public Function Fendatra_Sangria(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Sangria
            Dim ret As Integer
            valor = valor.Replace(".", ",")
            ret = Elgin_Sangria(valor)
            gravaLog("Elgin_Sangria", "[" + valor + "]", ret.ToString, "-", gravaLogI, LogType.Information)
            AcionaGuilhotina()
            Return Fendatra_TrataRetorno(ret)
        End Function

        ''' <summary>
        ''' Cash supply with an empty payment form name. The amount is converted like
        ''' Fendatra_Sangria's, and indice is not used.
        ''' </summary>
        Public Function Fendatra_Suprimento(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Suprimento
            valor = valor.Replace(".", ",")
            Dim ret As Integer
            Dim formaPagamento As String
            formaPagamento = ""
            ' The empty formaPagamento string is passed as the payment form.
            ret = Elgin_Suprimento(valor, formaPagamento)
            gravaLog("Elgin_Suprimento", "[" + valor + "], []", ret.ToString, "-", gravaLogI, LogType.Information)
            AcionaGuilhotina()
            Return Fendatra_TrataRetorno(ret)
        End Function

        ' Abertura do caixa
        Public Function Fendatra_AbreGaveta() As Integer Implements IImpressora.Fendatra_AbreGaveta
            Dim cont As Integer
            Dim ret As Integer


            cont = 0


            ' Tries at most ten times, 500 ms apart, so it waits about 4.5 seconds at most before
            ' giving up.
            Do
                ret = Elgin_AcionaGaveta()
                gravaLog("Elgin_AcionaGaveta", "-", ret.ToString, "-", gravaLogI, LogType.Information)

                If ret = 1 Then
                    Exit Do
                End If

                Thread.Sleep(500)
                cont = cont + 1

                ' cont is incremented after each failure, so it goes past 9 after the tenth failed
                ' attempt, and the last result is then mapped.
                If cont > 9 Then
                    Exit Do
                End If

            Loop

            Return Fendatra_TrataRetorno(ret)
        End Function


        ''' <summary>
        ''' Authentication print. The DLL result is mapped directly.
        ''' </summary>
        Public Function Fendatra_Autenticacao() As Integer Implements IImpressora.Fendatra_Autenticacao
            Return Fendatra_TrataRetorno(Elgin_Autenticacao())
        End Function

        ''' <summary>
        ''' Names longer than 16 characters are cut to their first 16. The form is registered with
        ''' the Vinculado argument "1".
        ''' </summary>
        Public Function Fendatra_CadastraFormaPagamento(ByVal FormaPagamento As String) As Integer Implements IImpressora.Fendatra_CadastraFormaPagamento

            If Len(FormaPagamento) > 16 Then
                FormaPagamento = Left(FormaPagamento, 16)
            End If

            ' "1" is passed as the Vinculado argument of Elgin_ProgramaFormaPagamentoMFD.
            Dim ind As String = "1"

            Return Fendatra_TrataRetorno(Elgin_ProgramaFormaPagamentoMFD(FormaPagamento, ind))

        End Function

#End Region

    End Class
End Namespace

Imports System.Runtime.InteropServices
Imports System.Text
Imports Fendatra.ERP.ECF.Impressoras
Imports System.Collections
Imports System.Threading
Namespace ECF.Impressoras
    ''' <summary>
    ''' Implementação da interface para as impressoras Bematech
    ''' </summary>
    Partial Friend Class Bematech
        Inherits ImpressoraFiscal
        Implements IImpressora

#Region "Constantes"
        ''' <summary>
        ''' Capacity of the StringBuilder buffers handed to the DLL for the ISS index and rate
        ''' lists.
        ''' </summary>
        Private Const BUFFERMIN As Integer = 48
        Private Const BUFFERMAX As Integer = 600
#End Region

#Region "Propriedades Privadas"
        Private _gravaLog As Boolean
        Private _arquivoDeEstado As String
        ''' <summary>
        ''' Rebuilt by every VerificaRetorno call.
        ''' </summary>
        Private _mensagens As Collections.ArrayList
        ''' <summary>
        ''' Holds -1, 0 or 1; see ImpressoraTermica.
        ''' </summary>
        Private _impressoraTermica As Integer
        ''' <summary>
        ''' "A" or "T", as returned by Fendatra_VerificaTruncamento.
        ''' </summary>
        Private _arredondamento As String
        Private _impressaoLinha As Boolean
        ''' <summary>
        ''' Set only by Fendatra_ReducaoZ on thermal models.
        ''' </summary>
        Private _cooInicial As Integer
        ''' <summary>
        ''' Appended on its own line after the footer text that closes each fiscal receipt.
        ''' </summary>
        Private _nomeAplicativo As String
#End Region

#Region "DLLs"
        ''' <summary>
        ''' Declare without Ansi, Unicode or Auto marshals strings as ANSI. Each StringBuilder
        ''' passed to these entries must have enough capacity for the longest reply.
        ''' </summary>
        Private Declare Function Bematech_FI_LeituraX Lib "BEMAFI32.DLL" Alias "Bematech_FI_LeituraX" () As Integer
        Private Declare Function Bematech_FI_LeituraXSerial Lib "BEMAFI32.DLL" Alias "Bematech_FI_LeituraXSerial" () As Integer
        Private Declare Function Bematech_FI_LeituraMemoriaFiscalSerialData Lib "BEMAFI32.DLL" Alias "Bematech_FI_LeituraMemoriaFiscalSerialData" (ByVal cDataInicial As String, ByVal cDataFinal As String) As Integer
        Private Declare Function Bematech_FI_ReducaoZ Lib "BEMAFI32.DLL" Alias "Bematech_FI_ReducaoZ" (ByVal Data As String, ByVal Hora As String) As Integer
        Private Declare Function Bematech_FI_VerificaImpressoraLigada Lib "BEMAFI32.DLL" Alias "Bematech_FI_VerificaImpressoraLigada" () As Integer
        Private Declare Function Bematech_FI_AbrePortaSerial Lib "BEMAFI32.DLL" Alias "Bematech_FI_AbrePortaSerial" () As Integer
        Private Declare Function Bematech_FI_NumeroCupom Lib "BEMAFI32.DLL" Alias "Bematech_FI_NumeroCupom" (ByVal NumeroCupom As StringBuilder) As Integer
        Private Declare Function Bematech_FI_CancelaCupom Lib "BEMAFI32.DLL" Alias "Bematech_FI_CancelaCupom" () As Integer
        Private Declare Function Bematech_FI_CancelaItemAnterior Lib "BEMAFI32.DLL" Alias "Bematech_FI_CancelaItemAnterior" () As Integer
        Private Declare Function Bematech_FI_CancelaItemGenerico Lib "BEMAFI32.DLL" Alias "Bematech_FI_CancelaItemGenerico" (ByVal NumeroItem As String) As Integer
        Private Declare Function Bematech_FI_AcionaGaveta Lib "BEMAFI32.DLL" Alias "Bematech_FI_AcionaGaveta" () As Integer
        Private Declare Function Bematech_FI_AbreCupom Lib "BEMAFI32.DLL" Alias "Bematech_FI_AbreCupom" (ByVal CGC_CPF As String) As Integer
        Private Declare Function Bematech_FI_DataHoraImpressora Lib "BEMAFI32.DLL" Alias "Bematech_FI_DataHoraImpressora" (ByVal Data As StringBuilder, ByVal Hora As StringBuilder) As Integer
        Private Declare Function Bematech_FI_VendeItem Lib "BEMAFI32.DLL" Alias "Bematech_FI_VendeItem" (ByVal Codigo As String, ByVal descricao As String, ByVal Aliquota As String, ByVal TipoQuantidade As String, ByVal quantidade As String, ByVal CasasDecimais As Integer, ByVal ValorUnitario As String, ByVal TipoDesconto As String, ByVal Desconto As String) As Integer
        Private Declare Function Bematech_FI_Suprimento Lib "BEMAFI32.DLL" Alias "Bematech_FI_Suprimento" (ByVal valor As String, ByVal FormaPagamento As String) As Integer
        Private Declare Function Bematech_FI_AbreComprovanteNaoFiscalVinculado Lib "BEMAFI32.DLL" Alias "Bematech_FI_AbreComprovanteNaoFiscalVinculado" (ByVal FormaPagamento As String, ByVal valor As String, ByVal NumeroCupom As String) As Integer
        Private Declare Function Bematech_FI_UsaComprovanteNaoFiscalVinculado Lib "BEMAFI32.DLL" Alias "Bematech_FI_UsaComprovanteNaoFiscalVinculado" (ByVal texto As String) As Integer
        Private Declare Function Bematech_FI_FechaComprovanteNaoFiscalVinculado Lib "BEMAFI32.DLL" Alias "Bematech_FI_FechaComprovanteNaoFiscalVinculado" () As Integer
        Private Declare Function Bematech_FI_Autenticacao Lib "BEMAFI32.DLL" Alias "Bematech_FI_Autenticacao" () As Integer
        Private Declare Function Bematech_FI_NumeroSerie Lib "BEMAFI32.DLL" Alias "Bematech_FI_NumeroSerie" (ByVal NumeroSerie As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_NumeroCaixa Lib "BEMAFI32.DLL" Alias "Bematech_FI_NumeroCaixa" (ByVal NumeroCaixa As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_NumeroIntervencoes Lib "BEMAFI32.DLL" Alias "Bematech_FI_NumeroIntervencoes" (ByVal NumeroIntervencoes As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_Sangria Lib "BEMAFI32.DLL" Alias "Bematech_FI_Sangria" (ByVal valor As String) As Integer
        Private Declare Function Bematech_FI_IniciaFechamentoCupom Lib "BEMAFI32.DLL" Alias "Bematech_FI_IniciaFechamentoCupom" (ByVal AcrescimoDesconto As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String) As Integer
        Private Declare Function Bematech_FI_EfetuaFormaPagamento Lib "BEMAFI32.DLL" Alias "Bematech_FI_EfetuaFormaPagamento" (ByVal FormaPagamento As String, ByVal ValorFormaPagamento As String) As Integer
        Private Declare Function Bematech_FI_TerminaFechamentoCupom Lib "BEMAFI32.DLL" Alias "Bematech_FI_TerminaFechamentoCupom" (ByVal Mensagem As String) As Integer
        Private Declare Function Bematech_FI_LeituraMemoriaFiscalData Lib "BEMAFI32.DLL" Alias "Bematech_FI_LeituraMemoriaFiscalData" (ByVal cDataInicial As String, ByVal cDataFinal As String) As Integer
        Private Declare Function Bematech_FI_LeituraMemoriaFiscalReducao Lib "BEMAFI32.DLL" Alias "Bematech_FI_LeituraMemoriaFiscalReducao" (ByVal cReducaoInicial As String, ByVal cReducaoFinal As String) As Integer
        Private Declare Function Bematech_FI_RecebimentoNaoFiscal Lib "BEMAFI32.DLL" Alias "Bematech_FI_RecebimentoNaoFiscal" (ByVal IndiceTotalizador As String, ByVal valor As String, ByVal FormaPagamento As String) As Integer
        Private Declare Function Bematech_FI_DadosUltimaReducaoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_DadosUltimaReducaoMFD" (ByVal DadosReducao As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_VerificaEstadoImpressora Lib "BEMAFI32.DLL" Alias "Bematech_FI_VerificaEstadoImpressora" (ByRef ACK As Integer, ByRef ST1 As Integer, ByRef ST2 As Integer) As Integer
        Private Declare Function Bematech_FI_FlagsFiscais Lib "BEMAFI32.DLL" Alias "Bematech_FI_FlagsFiscais" (ByRef Flag As Integer) As Integer
        Private Declare Function Bematech_FI_DataMovimento Lib "BEMAFI32.DLL" Alias "Bematech_FI_DataMovimento" (ByVal Data As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_SubTotal Lib "BEMAFI32.DLL" Alias "Bematech_FI_SubTotal" (ByVal SubTotal As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_RelatorioGerencial Lib "BEMAFI32.DLL" Alias "Bematech_FI_RelatorioGerencial" (ByVal cTexto As String) As Integer
        Private Declare Function Bematech_FI_FechaRelatorioGerencial Lib "BEMAFI32.DLL" Alias "Bematech_FI_FechaRelatorioGerencial" () As Integer
        Private Declare Function Bematech_FI_AumentaDescricaoItem Lib "BEMAFI32.DLL" Alias "Bematech_FI_AumentaDescricaoItem" (ByVal descricao As String) As Integer
        Private Declare Function Bematech_FI_NumeroSerieMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_NumeroSerieMFD" (ByVal NumeroSerie As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_DadosSintegra Lib "BEMAFI32.DLL" Alias "Bematech_FI_DadosSintegra" (ByVal DataInicial As String, ByVal DataFinal As String) As Integer
        Private Declare Function Bematech_FI_RegistrosTipo60 Lib "BEMAFI32.DLL" Alias "Bematech_FI_RegistrosTipo60" () As Integer
        Private Declare Function Bematech_FI_AbreRecebimentoNaoFiscalMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_AbreRecebimentoNaoFiscalMFD" (ByVal CGC As String, ByVal Nome As String, ByVal Endereco As String) As Integer
        Private Declare Function Bematech_FI_EfetuaRecebimentoNaoFiscalMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_EfetuaRecebimentoNaoFiscalMFD" (ByVal IndiceTotalizador As String, ByVal ValorRecebimento As String) As Integer
        Private Declare Function Bematech_FI_IniciaFechamentoRecebimentoNaoFiscalMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_IniciaFechamentoRecebimentoNaoFiscalMFD" (ByVal AcrescimoDesconto As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimo As String, ByVal ValorDesconto As String) As Integer
        Private Declare Function Bematech_FI_FechaRecebimentoNaoFiscalMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_FechaRecebimentoNaoFiscalMFD" (ByVal Mensagem As String) As Integer
        Private Declare Function Bematech_FI_RelatorioSintegraMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_RelatorioSintegraMFD" (ByVal Relatorios As Integer, ByVal Arquivo As String, ByVal Mes As String, ByVal cAno As String, ByVal RazaoSocial As String, ByVal Endereco As String, ByVal Numero As String, ByVal Complemento As String, ByVal Bairro As String, ByVal Cidade As String, ByVal CEP As String, ByVal Telefone As String, ByVal Fax As String, ByVal Contato As String) As Integer
        Private Declare Function Bematech_FI_ModeloImpressora Lib "BEMAFI32.DLL" Alias "Bematech_FI_ModeloImpressora" (ByVal modelo As Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_AbreCupomMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_AbreCupomMFD" (ByVal CGC As String, ByVal Nome As String, ByVal Endereco As String) As Integer
        Private Declare Function Bematech_FI_VendeItemDepartamento Lib "BEMAFI32.DLL" Alias "Bematech_FI_VendeItemDepartamento" (ByVal Codigo As String, ByVal Descricao As String, ByVal Aliquota As String, ByVal ValorUnitario As String, ByVal Quantidade As String, ByVal Acrescimo As String, ByVal Desconto As String, ByVal IndiceDepartamento As String, ByVal UnidadeMedida As String) As Integer
        Private Declare Function Bematech_FI_EstornoNaoFiscalVinculadoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_EstornoNaoFiscalVinculadoMFD" (ByVal CGC As String, ByVal Nome As String, ByVal Endereco As String) As Integer
        Private Declare Function Bematech_FI_ProgramaIdAplicativoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_ProgramaIdAplicativoMFD" (ByVal strAplicativo As String) As Integer
        Private Declare Function Bematech_FI_RetornoImpressora Lib "BEMAFI32.DLL" Alias "Bematech_FI_RetornoImpressora" (ByRef ACK As Integer, ByRef ST1 As Integer, ByRef ST2 As Integer) As Integer
        Private Declare Function Bematech_FI_DataMovimentoUltimaReducaoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_DataMovimentoUltimaReducaoMFD" (ByVal cData As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_EfetuaFormaPagamentoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_EfetuaFormaPagamentoMFD" (ByVal FormaPagamento As String, ByVal ValorFormaPagamento As String, ByVal Parcelas As String, ByVal DescricaoFormaPagto As String) As Integer
        Private Declare Function Bematech_FI_CancelaRecebimentoNaoFiscalMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_CancelaRecebimentoNaoFiscalMFD" (ByVal CGC As String, ByVal Nome As String, ByVal Endereco As String) As Integer
        Private Declare Function Bematech_FI_InicioFimCOOsMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_InicioFimCOOsMFD" (ByVal cCOOIni As System.Text.StringBuilder, ByVal cCOOFim As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_DataHoraReducao Lib "BEMAFI32.DLL" Alias "Bematech_FI_DataHoraReducao" (ByVal Data As System.Text.StringBuilder, ByVal Hora As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_RetornoAliquotas Lib "BEMAFI32.DLL" Alias "Bematech_FI_RetornoAliquotas" (ByVal cAliquotas As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_VerificaIndiceAliquotasIss Lib "BEMAFI32.DLL" Alias "Bematech_FI_VerificaIndiceAliquotasIss" (ByVal cAliquotas As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_HabilitaDesabilitaRetornoEstendidoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_HabilitaDesabilitaRetornoEstendidoMFD" (ByVal FlagRetorno As String) As Integer
        Private Declare Function Bematech_FI_RetornoImpressoraMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_RetornoImpressoraMFD" (ByRef ACK As Integer, ByRef ST1 As Integer, ByRef ST2 As Integer, ByRef ST3 As Integer) As Integer
        Private Declare Function Bematech_FI_GrandeTotal Lib "BEMAFI32.DLL" Alias "Bematech_FI_GrandeTotal" (ByVal Dados As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_NumeroReducoes Lib "BEMAFI32.DLL" Alias "Bematech_FI_NumeroReducoes" (ByVal Contador As String) As Integer
        Private Declare Function Bematech_FI_NumeroIntervencoes Lib "BEMAFI32.DLL" Alias "Bematech_FI_NumeroIntervencoes" (ByVal Contador As String) As Integer
        Private Declare Function Bematech_FI_NumeroOperacoesNaoFiscais Lib "BEMAFI32.DLL" Alias "Bematech_FI_NumeroOperacoesNaoFiscais" (ByVal Contador As String) As Integer
        Private Declare Function Bematech_FI_ContadorComprovantesCreditoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_ContadorComprovantesCreditoMFD" (ByVal Contador As String) As Integer
        Private Declare Function Bematech_FI_ContadorOperacoesNaoFiscaisCanceladasMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_ContadorOperacoesNaoFiscaisCanceladasMFD" (ByVal Contador As String) As Integer
        Private Declare Function Bematech_FI_ContadorRelatoriosGerenciaisMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_ContadorRelatoriosGerenciaisMFD" (ByVal Contador As String) As Integer
        Private Declare Function Bematech_FI_ContadorCupomFiscalMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_ContadorCupomFiscalMFD" (ByVal Contador As String) As Integer
        Private Declare Function Bematech_FI_VendaBruta Lib "BEMAFI32.DLL" Alias "Bematech_FI_VendaBruta" (ByVal Valor As String) As Integer
        Private Declare Function Bematech_FI_LeituraMemoriaFiscalDataMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_LeituraMemoriaFiscalDataMFD" (ByVal Inicial As String, ByVal Final As String, ByVal Tipo As String) As Integer
        Private Declare Function Bematech_FI_LeituraMemoriaFiscalReducaoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_LeituraMemoriaFiscalReducaoMFD" (ByVal Inicial As String, ByVal Final As String, ByVal Tipo As String) As Integer
        Private Declare Function Bematech_FI_LeituraMemoriaFiscalSerialDataMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_LeituraMemoriaFiscalSerialDataMFD" (ByVal Inicial As String, ByVal Final As String, ByVal Tipo As String) As Integer
        Private Declare Function Bematech_FI_LeituraMemoriaFiscalSerialReducaoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_LeituraMemoriaFiscalSerialReducaoMFD" (ByVal Inicial As String, ByVal Final As String, ByVal Tipo As String) As Integer
        Private Declare Function Bematech_FI_DownloadMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_DownloadMFD" (ByVal Arquivo As String, ByVal Tipo As String, ByVal Inicial As String, ByVal Final As String, ByVal Usuario As String) As Integer
        Private Declare Function Bematech_FI_DownloadMF Lib "BEMAFI32.DLL" Alias "Bematech_FI_DownloadMF" (ByVal Arquivo As String) As Integer
        Private Declare Function Bematech_FI_FormatoDadosMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_FormatoDadosMFD" (ByVal Arquivo_entrada As String, ByVal Arquivo_saida As String, ByVal Formato As String, ByVal Tipo As String, ByVal Inicial As String, ByVal Final As String, ByVal Usuario As String) As Integer
        Private Declare Function Bematech_FI_VerificaTruncamento Lib "BEMAFI32.DLL" Alias "Bematech_FI_VerificaTruncamento" (ByVal Flag As StringBuilder) As Integer
        Private Declare Function Bematech_FI_ArquivoMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_ArquivoMFD" (ByVal ArquivoOrigem As String, ByVal PeriodoInicial As String, ByVal PeriodoFinal As String, ByVal TipoDownload As String, ByVal Usuario As String, ByVal TipoGeracao As Integer, ByVal ChavePublica As String, ByVal ChavePrivada As String, ByVal UnicoArquivo As Integer) As Integer
        Private Declare Function Bematech_FI_AbreRelatorioGerencialMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_AbreRelatorioGerencialMFD" (ByVal Indice As String) As Integer
        Private Declare Function Bematech_FI_NomeiaRelatorioIdentificacaoPAFECF Lib "BEMAFI32.DLL" Alias "Bematech_FI_NomeiaRelatorioIdentificacaoPAFECF" () As Integer
        Private Declare Function Bematech_FI_GeraRegistrosCAT52MFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_GeraRegistrosCAT52MFD" (ByVal ArquivoRFD As String, ByVal Data As String) As Integer
        Private Declare Function Bematech_FI_GeraRegistrosCAT52MFDEx Lib "BEMAFI32.DLL" Alias "Bematech_FI_GeraRegistrosCAT52MFDEx" (ByVal ArquivoMFD As String, ByVal Data As String, ByVal cArqDestino As String) As Integer
        Private Declare Function Bematech_FI_NumeroSubstituicoesProprietario Lib "BEMAFI32.DLL" Alias "Bematech_FI_NumeroSubstituicoesProprietario" (ByVal NumeroSubstituicoes As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_NomeiaRelatorioGerencialMFD Lib "BEMAFI32.DLL" Alias _
            "Bematech_FI_NomeiaRelatorioGerencialMFD" (ByVal Indice As String, ByVal Descricao As String) As Integer
        Private Declare Function Bematech_FI_VerificaRelatorioGerencialMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_VerificaRelatorioGerencialMFD" (ByVal Relatorios As StringBuilder) As Integer
        Private Declare Function Bematech_FI_UltimoItemVendido Lib "BEMAFI32.DLL" Alias "Bematech_FI_UltimoItemVendido" (ByVal NumeroItem As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_AcrescimoDescontoItemMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_AcrescimoDescontoItemMFD" (ByVal Item As String, ByVal AcrescimoDesconto As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String) As Integer
        Private Declare Function Bematech_FI_ProgramaHorarioVerao Lib "BEMAFI32.DLL" Alias "Bematech_FI_ProgramaHorarioVerao" () As Integer
        Private Declare Function Bematech_FI_AcionaGuilhotinaMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_AcionaGuilhotinaMFD" (ByVal Tipo As Integer) As Integer
        Private Declare Function Bematech_FI_ReloadINIFile Lib "BEMAFI32.DLL" Alias "Bematech_FI_ReloadINIFile" () As Integer
        Private Declare Function Bematech_FI_DadosUltimaReducao Lib "BEMAFI32.DLL" Alias "Bematech_FI_DadosUltimaReducao" (ByVal DadosReducao As System.Text.StringBuilder) As Integer
        Private Declare Function Bematech_FI_PercentualLivreMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_PercentualLivreMFD" (ByVal memoriaLivre As String) As Integer
        Private Declare Function Bematech_FI_CodigoBarrasCODE128MFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_CodigoBarrasCODE128MFD" (ByVal codigo As String) As Integer
        Private Declare Function Bematech_FI_ConfiguraCodigoBarrasMFD Lib "BEMAFI32.DLL" Alias "Bematech_FI_ConfiguraCodigoBarrasMFD" (ByVal altura As Integer, ByVal largura As Integer, ByVal posicao As Integer, ByVal fonte As Integer, ByVal margem As Integer) As Integer
        Private Declare Function Bematech_FI_VersaoDll Lib "BEMAFI32.DLL" Alias "Bematech_FI_VersaoDll" (ByVal Versao As String) As Integer
        Private Declare Function Bematech_FI_VersaoFirmware Lib "BEMAFI32.DLL" Alias "Bematech_FI_VersaoFirmware" (ByVal VersaoFirmware As String) As Integer
#End Region

#Region "Métodos Privados"
        ''' <summary>
        ''' Retorna uma string com 16 caracteres com os flags da impressora
        ''' </summary>
        Private Function VerificaFlagsImpressora() As String

            Dim strFlags As New StringBuilder(16)
            Dim ACK As Integer
            Dim ST1 As Integer
            Dim ST2 As Integer
            Dim i As Integer

            Bematech_FI_RetornoImpressora(ACK, ST1, ST2)
            gravaLog("Bematech_FI_RetornoImpressora", "[" & ACK & "], [" & ST1 & "], [" & ST2 & "]", "-", "Verificando os flags da impressora dentro da função VerificaFlagsImpressora", gravaLogI, LogType.Information)

            strFlags.Append("0000000000000000")

            ' Bits are written from the right. Position 7 takes ST1's lowest bit and position 0
            ' its bit 7; ST2 fills positions 8 to 15 the same way. Only the low eight bits of each
            ' byte are read. For example, ST1 = 192 with ST2 = 1 gives "1100000000000001".
            For i = 7 To 0 Step -1
                ' Chr(48) is "0" and Chr(49) is "1", so each bit becomes a digit character.
                strFlags.Chars(i) = Chr(ST1 Mod 2 + 48)
                strFlags.Chars(i + 8) = Chr(ST2 Mod 2 + 48)

                ST1 = ST1 \ 2
                ST2 = ST2 \ 2
            Next i

            Return strFlags.ToString
        End Function
        ''' <summary>
        ''' Retorna uma string com 8 caracteres com os flags da impressora
        ''' </summary>
        Private Function VerificaFlagsFiscais() As String
            Dim Flag As Integer
            Dim strFlags As New StringBuilder(8)
            Dim i As Integer

            Bematech_FI_FlagsFiscais(Flag)
            gravaLog("Bematech_FI_FlagsFiscais", "[" & Flag & "]", "-", "Verificando os flags fiscais da impressora dentro da função VerificaFlagsFiscais", gravaLogI, LogType.Information)

            strFlags.Append("00000000")

            ' Same layout for the fiscal flags: value 1 lands at position 7 and value 128 at
            ' position 0, so Flag = 5 gives "00000101". Callers read it with the 1-based Mid,
            ' where position 5 is value 8 and position 6 is value 4.
            For i = 7 To 0 Step -1
                strFlags.Chars(i) = Chr(Flag Mod 2 + 48)
                Flag = Flag \ 2
            Next i

            Return strFlags.ToString
        End Function
        ''' <summary>
        ''' Verifica se ECF é matricial ou um cupom térmico.
        ''' </summary>
        ''' <returns>Boolean</returns>
        ''' <remarks>Retorna True se é cupom térmico</remarks>
        Private Function ImpressoraTermica() As Boolean
            ' -1 means not yet known. 0 means one of the listed MP20FI, MP40FI, MP25FI or MP50FI
            ' models, treated as not thermal, and 1 means any other model. If the model query
            ' fails, the value stays -1, False is returned, and the query repeats on the next
            ' call.
            If _impressoraTermica = -1 Then
                Dim iRetorno As Integer
                Dim modelo As New StringBuilder(10)
                iRetorno = Bematech_FI_ModeloImpressora(modelo)

                gravaLog("Bematech_FI_ModeloImpressora", "[" & modelo.ToString & "]", iRetorno.ToString(), "Verificando o modelo da impressora dentro do método ImpressoraTermica()", gravaLogI, LogType.Information)

                iRetorno = VerificaRetorno(iRetorno)
                If iRetorno = 1 Then
                    ' The match is on the whole returned string, so any model name not listed here
                    ' is classed as thermal.
                    If modelo.ToString = "MP20FI" Or modelo.ToString = "MP40FI" Or modelo.ToString = "MP25FI" Or modelo.ToString = "MP50FI" Then
                        _impressoraTermica = 0
                    Else
                        _impressoraTermica = 1
                    End If
                End If
            End If

            If _impressoraTermica = 1 Then
                gravaLog("ImpressoraTermica", "-", "True", "-", gravaLogI, LogType.Information)
                Return True
            Else
                gravaLog("ImpressoraTermica", "-", "False", "-", gravaLogI, LogType.Information)
                Return False
            End If
        End Function
        ''' <summary>
        ''' Recupera o valor do retorno da função da impressora e passa esse valor para a propriedade intRetorno
        ''' </summary>
        ''' <paramref name="iRetornoMetodoAnterior">Parâmetro que recebe o retorno de uma função DLL</paramref>
        Private Function VerificaRetorno(ByVal iRetornoMetodoAnterior As Integer) As Integer
            Dim iRetorno As Integer = 1
            Dim ACK As Integer
            Dim ST1 As Integer
            Dim ST2 As Integer
            Dim ST3 As Integer

            ' ACK, ST1, ST2 and ST3 are read here, after the caller's DLL call. Together with the
            ' caller's return code they are the only input to the verdict. The model is queried on
            ' every call and is not cached as in ImpressoraTermica.
            Bematech_FI_RetornoImpressoraMFD(ACK, ST1, ST2, ST3)
            Dim sbModelo As New StringBuilder(10)
            Bematech_FI_ModeloImpressora(sbModelo)

            ' Success needs two things: the DLL returned 1, and no status check fails. Any other
            ' DLL return gives 0 whatever the status bytes say. When ACK is 0 the status bytes
            ' never turn a 1 into a 0.
            If iRetornoMetodoAnterior = 1 Then
                ' Models whose name contains "4200" fail when ACK is non-zero and either ST1 or
                ' ST3 is non-zero.
                If sbModelo.ToString.Contains("4200") Then
                    If iRetornoMetodoAnterior = 1 AndAlso ACK <> 0 AndAlso ST1 <> 0 Then iRetorno = 0
                    If iRetornoMetodoAnterior = 1 AndAlso ACK <> 0 AndAlso ST3 <> 0 Then iRetorno = 0
                Else
                    ' Other models fail only when ACK is non-zero and ST2 is odd. An odd ST2 is
                    ' the lowest ST2 bit, which AtualizaMensagensImpressora reports as "Comando
                    ' Não Executado".
                    If iRetornoMetodoAnterior = 1 AndAlso ACK <> 0 AndAlso ST2 Mod 2 = 1 Then iRetorno = 0
                End If
            Else
                iRetorno = 0
            End If

            ' Mensagens is rebuilt even on success, so it only ever reflects the latest judged
            ' call.
            AtualizaMensagensImpressora(ST1, ST2, ST3)

            gravaLog("Bematech_FI_RetornoImpressoraMFD", "[" & ACK & "], [" & ST1 & "], [" & ST2 & "], [" & ST3 & "]", "-", "Retorno do método anterior: [" & iRetornoMetodoAnterior.ToString & "].<BR>Retorno da função VerificaRetorno: [" & iRetorno.ToString & "]<BR>" & RetornaMensagensImpressora(), gravaLogI, LogType.Information)

            Return iRetorno
        End Function
        ''' <summary>
        ''' Insere na coleção Mensagens as mensagens existentes nos flags das impressoras
        ''' </summary>
        ''' <param name="ST1">Flag ST1</param>
        ''' <param name="ST2">Flag ST2</param>
        ''' <param name="ST3">Flag ST3</param>
        Private Sub AtualizaMensagensImpressora(ByVal ST1 As Integer, ByVal ST2 As Integer, ByVal ST3 As Integer)
            Dim Flags As New StringBuilder(16)
            Dim i As Integer

            Mensagens.Clear()

            Flags.Append("0000000000000000")

            ' Same layout as VerificaFlagsImpressora: index 0 is ST1 bit 7 and index 15 is ST2 bit
            ' 0. ST1 = 128 therefore adds "Fim de Papel" and ST2 = 1 adds "Comando Não Executado".
            For i = 7 To 0 Step -1
                Flags.Chars(i) = Chr(ST1 Mod 2 + 48)
                Flags.Chars(i + 8) = Chr(ST2 Mod 2 + 48)

                ST1 >>= 1
                ST2 >>= 1
            Next i

            If Flags.ToString.Substring(0, 1) = "1" Then Mensagens.Add("Fim de Papel")
            If Flags.ToString.Substring(1, 1) = "1" Then Mensagens.Add("Pouco Papel")
            If Flags.ToString.Substring(2, 1) = "1" Then Mensagens.Add("Erro no Relógio")
            If Flags.ToString.Substring(3, 1) = "1" Then Mensagens.Add("Impressora em Erro")
            If Flags.ToString.Substring(4, 1) = "1" Then Mensagens.Add("Comando não iniciado com ESC")
            If Flags.ToString.Substring(5, 1) = "1" Then Mensagens.Add("Comando Inexistente")
            If Flags.ToString.Substring(6, 1) = "1" Then Mensagens.Add("Cupom Aberto")
            If Flags.ToString.Substring(7, 1) = "1" Then Mensagens.Add("Número de Parâmetro(s) Inválido(s)")
            If Flags.ToString.Substring(8, 1) = "1" Then Mensagens.Add("Tipo de Parâmetro de Comando Inválido")
            If Flags.ToString.Substring(9, 1) = "1" Then Mensagens.Add("Memória Fiscal Lotada")
            If Flags.ToString.Substring(10, 1) = "1" Then Mensagens.Add("Erro na Memória RAM")
            If Flags.ToString.Substring(11, 1) = "1" Then Mensagens.Add("Alíquota Não Programada")
            If Flags.ToString.Substring(12, 1) = "1" Then Mensagens.Add("Capacidade de Alíquotas Lotada")
            If Flags.ToString.Substring(13, 1) = "1" Then Mensagens.Add("Cancelamento Não Permitido")
            If Flags.ToString.Substring(14, 1) = "1" Then Mensagens.Add("CNPJ/IE do Proprietário Não Programado")
            If Flags.ToString.Substring(15, 1) = "1" Then Mensagens.Add("Comando Não Executado")

            'Strings que serão armazenadas na coleção Mensagens
            Select Case ST3
                ' ST3 codes without a case, such as 216 or anything above 218, add no message,
                ' leaving only the ST1/ST2 texts. Flag texts always come before the ST3 text.
                Case 0
                    Mensagens.Add("Comando OK")
                Case 1
                    Mensagens.Add("Comando Inválido")
                Case 2
                    Mensagens.Add("Erro Desconhecido")
                Case 3
                    Mensagens.Add("Número De Parâmetro Inválido")
                Case 4
                    Mensagens.Add("Tipo De Parâmetro Inválido")
                Case 5
                    Mensagens.Add("Todas Alíquotas Já Programadas")
                Case 6
                    Mensagens.Add("Totalizador Não Fiscal Já Programado")
                Case 7
                    Mensagens.Add("Cupom Fiscal Aberto")
                Case 8
                    Mensagens.Add("Cupom Fiscal Fechado")
                Case 9
                    Mensagens.Add("ECF Ocupado")
                Case 10
                    Mensagens.Add("Impressora Em Erro")
                Case 11
                    Mensagens.Add("Impressora Sem Papel")
                Case 12
                    Mensagens.Add("Impressora Com Cabeça Levantada")
                Case 13
                    Mensagens.Add("Impressora Off Line")
                Case 14
                    Mensagens.Add("Alíquota Não Programada")
                Case 15
                    Mensagens.Add("Terminador De String Faltando")
                Case 16
                    Mensagens.Add("Acréscimo Ou Desconto Maior Que O Total Do Cupom Fiscal")
                Case 17
                    Mensagens.Add("Cupom Fiscal Sem Item Vendido")
                Case 18
                    Mensagens.Add("Comando Não Efetivado")
                Case 19
                    Mensagens.Add("Sem Espaço Para Novas Formas De Pagamento")
                Case 20
                    Mensagens.Add("Forma De Pagamento Não Programada")
                Case 21
                    Mensagens.Add("Índice Maior Que Número De Forma De Pagamento")
                Case 22
                    Mensagens.Add("Formas De Pagamento Encerradas")
                Case 23
                    Mensagens.Add("Cupom Não Totalizado")
                Case 24
                    Mensagens.Add("Comando Maior Que 7fh (127d)")
                Case 25
                    Mensagens.Add("Cupom Fiscal Aberto e Sem Item")
                Case 26
                    Mensagens.Add("Cancelamento Não Imediatamente Após")
                Case 27
                    Mensagens.Add("Cancelamento Já Efetuado")
                Case 28
                    Mensagens.Add("Comprovante De Crédito Ou Débito Não Permitido Ou Já Emitido")
                Case 29
                    Mensagens.Add("Meio De Pagamento Não Permite Tef")
                Case 30
                    Mensagens.Add("Sem Comprovante Não Fiscal Aberto")
                Case 31
                    Mensagens.Add("Comprovante De Crédito Ou Débito Já Aberto")
                Case 32
                    Mensagens.Add("Reimpressão Não Permitida")
                Case 33
                    Mensagens.Add("Comprovante Não Fiscal Já Aberto")
                Case 34
                    Mensagens.Add("Totalizador Não Fiscal Não Programado")
                Case 35
                    Mensagens.Add("Cupom Não Fiscal Sem Item Vendido")
                Case 36
                    Mensagens.Add("Acréscimo e Desconto Maior Que Total CNF")
                Case 37
                    Mensagens.Add("Meio De Pagamento Não Indicado")
                Case 38
                    Mensagens.Add("Meio De Pagamento Diferente Do Total Do Recebimento")
                Case 39
                    Mensagens.Add("Não Permitido Mais De Uma Sangria Ou Suprimento")
                Case 40
                    Mensagens.Add("Relatório Gerencial Já Programado")
                Case 41
                    Mensagens.Add("Relatório Gerencial Não Programado")
                Case 42
                    Mensagens.Add("Relatório Gerencial Não Permitido")
                Case 43
                    Mensagens.Add("MFD Não Inicializada")
                Case 44
                    Mensagens.Add("MFD Ausente")
                Case 45
                    Mensagens.Add("MFD Sem Número De Série")
                Case 46
                    Mensagens.Add("MFD Já Inicializada")
                Case 47
                    Mensagens.Add("MFD Lotada")
                Case 48
                    Mensagens.Add("Cupom Não Fiscal Aberto")
                Case 49
                    Mensagens.Add("Memória Fiscal Desconectada")
                Case 50
                    Mensagens.Add("Memória Fiscal Sem Número De Série Da MFD")
                Case 51
                    Mensagens.Add("Memória Fiscal Lotada")
                Case 52
                    Mensagens.Add("Data Inicial Inválida")
                Case 53
                    Mensagens.Add("Data Final Inválida")
                Case 54
                    Mensagens.Add("Contador De Redução Z Inicial Inválido")
                Case 55
                    Mensagens.Add("Contador De Redução Z Final Inválido")
                Case 56
                    Mensagens.Add("Erro De Alocação")
                Case 57
                    Mensagens.Add("Dados Do RTC Incorretos")
                Case 58
                    Mensagens.Add("Data Anterior Ao Último Documento Emitido")
                Case 59
                    Mensagens.Add("Fora De Intervenção Técnica")
                Case 60
                    Mensagens.Add("Em Intervenção Técnica")
                Case 61
                    Mensagens.Add("Erro Na Memória De Trabalho")
                Case 62
                    Mensagens.Add("Já Houve Movimento No Dia")
                Case 63
                    Mensagens.Add("Bloqueio Por RZ")
                Case 64
                    Mensagens.Add("Forma De Pagamento Aberta")
                Case 65
                    Mensagens.Add("Aguardando Primeiro Proprietário")
                Case 66
                    Mensagens.Add("Aguardando RZ")
                Case 67
                    Mensagens.Add("Ecf Ou Loja Igual A Zero")
                Case 68
                    Mensagens.Add("Cupom Adicional Não Permitido")
                Case 69
                    Mensagens.Add("Desconto Maior Que Total Vendido Em Icms")
                Case 70
                    Mensagens.Add("Recebimento Não Fiscal Nulo Não Permitido")
                Case 71
                    Mensagens.Add("Acréscimo Ou Desconto Maior Que Total Não Fiscal")
                Case 72
                    Mensagens.Add("Memória Fiscal Lotada Para Novo Cartucho")
                Case 73
                    Mensagens.Add("Erro De Gravação Na MF")
                Case 74
                    Mensagens.Add("Erro De Gravação Na MFD")
                Case 75
                    Mensagens.Add("Dados Do RTC Anteriores Ao Último Doc Armazenado")
                Case 76
                    Mensagens.Add("Memória Fiscal Sem Espaço Para Gravar Leituras Da MFD")
                Case 77
                    Mensagens.Add("Memória Fiscal Sem Espaço Para Gravar Versao Do SB")
                Case 78
                    Mensagens.Add("Descrição Igual a Default Não Permitido")
                Case 79
                    Mensagens.Add("Extrapolado Número De Repetições Permitidas")
                Case 80
                    Mensagens.Add("Segunda Via Do Comprovante De Crédito Ou Débito Não Permitido")
                Case 81
                    Mensagens.Add("Parcelamento Fora Da Sequência")
                Case 82
                    Mensagens.Add("Comprovante De Crédito Ou Débito Aberto")
                Case 83
                    Mensagens.Add("Texto Com Sequência De Esc Inválida")
                Case 84
                    Mensagens.Add("Texto Com Sequência De Esc Incompleta")
                Case 85
                    Mensagens.Add("Venda Com Valor Nulo")
                Case 86
                    Mensagens.Add("Estorno De Valor Nulo")
                Case 87
                    Mensagens.Add("Forma De Pagamento Diferente Do Total Da Sangria")
                Case 88
                    Mensagens.Add("Redução Não Permitida Em Intervenção Técnica")
                Case 89
                    Mensagens.Add("Aguardando RZ Para Entrada Em Intervenção Técnica")
                Case 90
                    Mensagens.Add("Forma De Pagamento Com Valor Nulo Não Permitido")
                Case 91
                    Mensagens.Add("Acréscimo e Desconto Maior Que Valor Do Item")
                Case 92
                    Mensagens.Add("Autenticação Não Permitida")
                Case 93
                    Mensagens.Add("Timeout Na Validação")
                Case 94
                    Mensagens.Add("Comando Não Executado Em Impressora Bilhete De Passagem")
                Case 95
                    Mensagens.Add("Comando Não Executado Em Impressora De Cupom Fiscal")
                Case 96
                    Mensagens.Add("Cupom Não Fiscal Fechado")
                Case 97
                    Mensagens.Add("Parâmetro Não ASCII Em Campo ASCII")
                Case 98
                    Mensagens.Add("Parâmetro Não ASCII Numérico Em Campo ASCII Numérico")
                Case 99
                    Mensagens.Add("Tipo De Transporte Inválido")
                Case 100
                    Mensagens.Add("Data e Hora Inválida")
                Case 101
                    Mensagens.Add("Sem Relatório Gerencial Ou Comprovante De Crédito Ou Débito Aberto")
                Case 102
                    Mensagens.Add("Número Do Totalizador Não Fiscal Inválido")
                Case 103
                    Mensagens.Add("Parâmetro De Acréscimo Ou Desconto Inválido")
                Case 104
                    Mensagens.Add("Acréscimo Ou Desconto Em Sangria Ou Suprimento Não Permitido")
                Case 105
                    Mensagens.Add("Número Do Relatório Gerencial Inválido")
                Case 106
                    Mensagens.Add("Forma De Pagamento Origem Não Programada")
                Case 107
                    Mensagens.Add("Forma De Pagamento Destino Não Programada")
                Case 108
                    Mensagens.Add("Estorno Maior Que Forma Pagamento")
                Case 109
                    Mensagens.Add("Caracter Numérico Na Codificação Gt Não Permitido")
                Case 110
                    Mensagens.Add("Erro Na Inicialização Da MF")
                Case 111
                    Mensagens.Add("Nome Do Totalizador Em Branco Não Permitido")
                Case 112
                    Mensagens.Add("Data e Hora Anteriores Ao Último Doc Armazenado")
                Case 113
                    Mensagens.Add("Parâmetro De Acréscimo Ou Desconto Inválido")
                Case 114
                    Mensagens.Add("Item Anterior Aos Trezentos Últimos")
                Case 115
                    Mensagens.Add("Item Não Existe Ou Já Cancelado")
                Case 116
                    Mensagens.Add("Código Com Espaços Não Permitido")
                Case 117
                    Mensagens.Add("Descricao Sem Caracter Alfabético Não Permitido")
                Case 118
                    Mensagens.Add("Acréscimo Maior Que Valor Do Item")
                Case 119
                    Mensagens.Add("Desconto Maior Que Valor Do Item")
                Case 120
                    Mensagens.Add("Desconto Em ISS Não Permitido")
                Case 121
                    Mensagens.Add("Acréscimo Em Item Já Efetuado")
                Case 122
                    Mensagens.Add("Desconto Em Item Já Efetuado")
                Case 123
                    Mensagens.Add("Erro Na Memória Fiscal Chamar Credenciado")
                Case 124
                    Mensagens.Add("Aguardando Gravação Na Memória Fiscal")
                Case 125
                    Mensagens.Add("Caracter Repetido Na Codificação Do GT")
                Case 126
                    Mensagens.Add("Versão Já Gravada Na Memória Fiscal")
                Case 127
                    Mensagens.Add("Estouro De Capacidade No Cheque")
                Case 128
                    Mensagens.Add("Timeout Na Leitura Do Cheque")
                Case 129
                    Mensagens.Add("Mês Inválido")
                Case 130
                    Mensagens.Add("Coordenada Inválida")
                Case 131
                    Mensagens.Add("Sobreposição De Texto")
                Case 132
                    Mensagens.Add("Sobreposição De Texto No Valor")
                Case 133
                    Mensagens.Add("Sobreposição De Texto No Extenso")
                Case 134
                    Mensagens.Add("Sobreposição De Texto No Favorecido")
                Case 135
                    Mensagens.Add("Sobreposição De Texto Na Localidade")
                Case 136
                    Mensagens.Add("Sobreposição De Texto No Opcional")
                Case 137
                    Mensagens.Add("Sobreposição De Texto No Dia")
                Case 138
                    Mensagens.Add("Sobreposição De Texto No Mês")
                Case 139
                    Mensagens.Add("Sobreposição De Texto No Ano")
                Case 140
                    Mensagens.Add("Usando MFD De Outro ECF")
                Case 141
                    Mensagens.Add("Primeiro Dado Diferente De Esc Ou 1c")
                Case 142
                    Mensagens.Add("Não Permitido Alterar Sem Intervenção Técnica")
                Case 143
                    Mensagens.Add("Dados Da Última RZ Corrompidos")
                Case 144
                    Mensagens.Add("Comando Não Permitido No Modo Inicialização")
                Case 145
                    Mensagens.Add("Aguardando Acerto De Relógio")
                Case 146
                    Mensagens.Add("MFD Já Inicializada Para Outra MF")
                Case 147
                    Mensagens.Add("Aguardando Acerto Do Relógio Ou Desbloqueio Pelo Teclado")
                Case 148
                    Mensagens.Add("Valor Forma De Pagamento Maior Que Máximo Permitido")
                Case 149
                    Mensagens.Add("Razão Social Em Branco")
                Case 150
                    Mensagens.Add("Nome De Fantasia Em Branco")
                Case 151
                    Mensagens.Add("Endereço Em Branco")
                Case 152
                    Mensagens.Add("Estorno De CDC Não Permitido")
                Case 153
                    Mensagens.Add("Dados Do Proprietário Iguais Ao Atual")
                Case 154
                    Mensagens.Add("Estorno De Forma De Pagamento Não Permitido")
                Case 155
                    Mensagens.Add("Descrição Forma De Pagamento Igual Já Programada")
                Case 156
                    Mensagens.Add("Acerto De Horário De Verão Só Imediatamente Após RZ")
                Case 157
                    Mensagens.Add("It Não Permitida MF Reservada Para RZ")
                Case 158
                    Mensagens.Add("Senha CNPJ Inválida")
                Case 159
                    Mensagens.Add("Timeout Na Inicialização Da Nova MF")
                Case 160
                    Mensagens.Add("Não Encontrado Dados Na MFD")
                Case 161
                    Mensagens.Add("Sangria Ou Suprimento Devem Ser Únicos No CNF")
                Case 162
                    Mensagens.Add("Índice Da Forma De Pagamento Nulo Não Permitido")
                Case 163
                    Mensagens.Add("UF Destino Inválida")
                Case 164
                    Mensagens.Add("Tipo De Transporte Incompatível Com UF Destino")
                Case 165
                    Mensagens.Add("Descrição Do Primeiro Item Do Bilhete De Passagem Diferente De Tarifa")
                Case 166
                    Mensagens.Add("Aguardando Impressão De Cheque Ou Autenticação")
                Case 167
                    Mensagens.Add("Não Permitido Programaçao CNPJ Ie Com Espaços Em Branco")
                Case 168
                    Mensagens.Add("Não Permitido Programação UF Com Espaços Em Branco")
                Case 169
                    Mensagens.Add("Número De Impressões Da Fita Detalhe Nesta Intervenção Técnica Esgotado")
                Case 170
                    Mensagens.Add("CF Já Subtotalizado")
                Case 171
                    Mensagens.Add("Cupom Não Subtotalizado")
                Case 172
                    Mensagens.Add("Acréscimo Em Subtotal Já Efetuado")
                Case 173
                    Mensagens.Add("Desconto Em Subtotal Já Efetuado")
                Case 174
                    Mensagens.Add("Acréscimo Nulo Não Permitido")
                Case 175
                    Mensagens.Add("Desconto Nulo Não Permitido")
                Case 176
                    Mensagens.Add("Cancelamento De Acréscimo Ou Desconto Em Subtotal Não Permitido")
                Case 177
                    Mensagens.Add("Data Inválida")
                Case 178
                    Mensagens.Add("Valor Do Cheque Nulo Não Permitido")
                Case 179
                    Mensagens.Add("Valor Do Cheque Inválido")
                Case 180
                    Mensagens.Add("Cheque Sem Localidade Não Permitido")
                Case 181
                    Mensagens.Add("Cancelamento Acréscimo Em Item Não Permitido")
                Case 182
                    Mensagens.Add("Cancelamento Desconto Em Item Não Permitido")
                Case 183
                    Mensagens.Add("Número Máximo De Itens Atingido")
                Case 184
                    Mensagens.Add("Número De Item Nulo Não Permitido")
                Case 185
                    Mensagens.Add("Mais Que Duas Alíquotas Diferentes No Bilhete De Passagem Não Permitido")
                Case 186
                    Mensagens.Add("Acréscimo Ou Desconto Em Item Não Permitido")
                Case 187
                    Mensagens.Add("Cancelamento De Acréscimo Ou Desconto Em Item Não Permitido")
                Case 188
                    Mensagens.Add("Cliche Já Impresso")
                Case 189
                    Mensagens.Add("Texto Opcional Do Cheque Excedeu o Máximo Permitido")
                Case 190
                    Mensagens.Add("Impressão Automática No Verso Não Permitido Neste Equipamento")
                Case 191
                    Mensagens.Add("Timeout Na Inserção Do Cheque")
                Case 192
                    Mensagens.Add("Overflow Na Capacidade De Texto Do Comprovante De Crédito Ou Débito")
                Case 193
                    Mensagens.Add("Programação De Espaços Entre Cupons Menor Que o Mínimo Permitido")
                Case 194
                    Mensagens.Add("Equipamento Não Possui Leitor De Cheque")
                Case 195
                    Mensagens.Add("Programação De Alíquota Com Valor Nulo Não Permitido")
                Case 196
                    Mensagens.Add("Parâmetro Baud Rate Inválido")
                Case 197
                    Mensagens.Add("Configuração Permitida Somente Pela Porta Dos Fisco")
                Case 198
                    Mensagens.Add("Valor Total Do Item Excede 11 Dígitos")
                Case 199
                    Mensagens.Add("Programação Da Moeda Com Espaços Em Braco Não Permitido")
                Case 200
                    Mensagens.Add("Casas Decimais Devem Ser Programadas Com 2 Ou 3")
                Case 201
                    Mensagens.Add("Não Permite Cadastrar Usuários Diferentes Na Mesma MFD")
                Case 202
                    Mensagens.Add("Identificação Do Consumidor Não Permitida Para Sangria Ou Suprimento")
                Case 203
                    Mensagens.Add("Casas Decimais Em Quantidade Maior Do Que a Permitida")
                Case 204
                    Mensagens.Add("Casas Decimais Do Unitário Maior Do Que o Permitida")
                Case 205
                    Mensagens.Add("Posição Reservada Para Icms")
                Case 206
                    Mensagens.Add("Posição Reservada Para Iss")
                Case 207
                    Mensagens.Add("Todas as Alíquotas Com a Mesma Vinculação Não Permitido")
                Case 208
                    Mensagens.Add("Data De Embarque Anterior a Data De Emissão")
                Case 209
                    Mensagens.Add("Alíquota De Iss Não Permitida Sem Inscrição Municipal")
                Case 210
                    Mensagens.Add("Retorno Pacote Cliche Fora Da Sequência")
                Case 211
                    Mensagens.Add("Espaço Para Armazenamento Do Cliche Esgotado")
                Case 212
                    Mensagens.Add("Cliche Gráfico Não Disponível Para Confirmação")
                Case 213
                    Mensagens.Add("CRC Do Cliche Gráfico Diferente Do Informado")
                Case 214
                    Mensagens.Add("Intervalo Inválido")
                Case 215
                    Mensagens.Add("Usuário Já Programado ")
                Case 217
                    Mensagens.Add("Detectada Abertura Do Equipamento ")
                Case 218
                    Mensagens.Add("Cancelamento De Acréscimo/Desconto Não Permitido")
            End Select
        End Sub
        ''' <summary>
        ''' Retorna uma string com as mensagens armazenadas na coleção Mensagens
        ''' </summary>
        Private Function RetornaMensagensImpressora() As String
            Dim iContador As Integer
            Dim strRetorno As String = ""

            ' Joined with "<BR>", the markup the log text uses for line breaks.
            For iContador = 0 To Mensagens.Count - 1
                If strRetorno = "" Then
                    strRetorno = Mensagens.Item(iContador)
                Else
                    strRetorno = strRetorno & "<BR>" & Mensagens.Item(iContador)
                End If
            Next

            Return strRetorno
        End Function
        ''' <summary>
        ''' Imprime uma linha de texto no relatório gerencial
        ''' </summary>
        ''' <param name="texto">Texto que será impresso</param>
        Protected Overrides Function ImprimirTexto(ByVal texto As String) As Integer
            ' The CRLF makes each call one line of the management report.
            Dim strTexto As String = texto & vbCrLf
            Return Bematech_FI_RelatorioGerencial(strTexto)
        End Function
        ''' <summary>
        ''' Imprime um determinado texto exibido por um código de barras
        ''' </summary>
        ''' <param name="codigo">Código do item</param>
        Protected Overrides Function ImprimirCodigoBarras(ByVal codigo As String) As Integer
            Dim iRetorno As Integer = 0
            ' Arguments follow the declared order: altura 60, largura 0, posicao 2, fonte 0,
            ' margem 5. The result is only logged, and the barcode is printed regardless.
            iRetorno = Bematech_FI_ConfiguraCodigoBarrasMFD(60, 0, 2, 0, 5)
            gravaLog("Bematech_FI_ConfiguraCodigoBarrasMFD", "60, 0, 2, 0, 5", iRetorno.ToString(), String.Empty, gravaLogI, LogType.Information)

            ' The code is upper-cased before printing as Code 128.
            Dim sCodigoBarra As String = UCase(codigo)
            iRetorno = Bematech_FI_CodigoBarrasCODE128MFD(sCodigoBarra)
            gravaLog("Bematech_FI_CodigoBarrasCODE128MFD", UCase(codigo), iRetorno.ToString(), String.Empty, gravaLogI, LogType.Information)

            Return iRetorno
        End Function
        ''' <summary>
        ''' Nomeia o totalizador do relatório gerencial, caso ainda não exista
        ''' </summary>
        ''' <param name="Texto">Descrição do relatório gerencial</param>
        ''' <returns>Integer</returns>
        Private Function NomeiaTotalizadorRelatorioGerencial(ByVal Texto As String) As Integer
            Dim indice As Integer
            Dim iRetorno As Integer
            Dim retornoIndice As String = novoIndiceRelatorio(Texto)
            Dim novo As String
            ' retornoIndice must have the form "indice;S" or "indice;N". An error code or "" has
            ' no second part, so arrIndice(1) or CInt throws.
            Dim arrIndice() As String = Split(retornoIndice, ";")

            indice = CInt(arrIndice(0))
            novo = arrIndice(1)

            gravaLog("Retorno Índice", "-", CStr(indice), "É novo: " & novo, gravaLogI, LogType.Information)

            ' A new index is named first, and the return is then a status rather than the index.
            ' An existing index is returned as is.
            If novo = "S" Then
                Dim strIndice As String = CStr(indice)
                iRetorno = Bematech_FI_NomeiaRelatorioGerencialMFD(strIndice, Texto)
                iRetorno = VerificaRetorno(iRetorno)
                If iRetorno <> 1 Then Return Fendatra_TrataRetorno(iRetorno)
                gravaLog("Bematech_FI_NomeiaRelatorioGerencialMFD", "-", iRetorno.ToString, "-", gravaLogI, LogType.Information)
            Else
                iRetorno = indice
            End If

            Return iRetorno
        End Function
        ''' <summary>
        ''' Procura o índice do relatório gerencial com a descrição informada ou o primeiro índice livre
        ''' </summary>
        ''' <param name="verificaRelat">Descrição do relatório gerencial</param>
        ''' <returns>String no formato "indice;S" (novo) ou "indice;N" (existente)</returns>
        Private Function novoIndiceRelatorio(ByVal verificaRelat As String) As String
            Dim iRetorno As Integer
            Dim i As Integer
            Dim indice As Integer
            Dim contador As Integer = 0
            Dim primeiroLivre As Boolean = True
            Dim relatorios As New StringBuilder(660)
            Dim strRetorno As String = ""
            Dim descricao As String = ""

            iRetorno = Bematech_FI_VerificaRelatorioGerencialMFD(relatorios)
            iRetorno = VerificaRetorno(iRetorno)

            If iRetorno <> 1 Then
                ' On a failed query the result is the Fendatra_TrataRetorno code, such as "1",
                ' which has no ";".
                Return CStr(Fendatra_TrataRetorno(iRetorno))
            Else
                Dim arrRelatorios() As String = Split(relatorios.ToString, ",")

                ' Entries are comma-separated. Position i + 1 is the report index and the
                ' description starts at character 4. Entries of four characters or fewer are
                ' neither matches nor free slots. A description equal to verificaRelat gives "n;N"
                ' and overrides a free slot found earlier. The first blank description gives "n;S"
                ' only if nothing was chosen before it. When neither kind is found, "" is
                ' returned.
                For i = 0 To arrRelatorios.Length - 1
                    contador = i + 1
                    If arrRelatorios(i).Length > 4 Then
                        If Not String.IsNullOrEmpty(arrRelatorios(i).Substring(4).Trim) Then
                            descricao = arrRelatorios(i).Substring(4).Trim.ToString
                            gravaLog("Relatórios Existentes", contador.ToString, strRetorno, arrRelatorios(i).Substring(1, 4).ToString, gravaLogI, LogType.Information)
                            If descricao = verificaRelat Then
                                indice = contador
                                primeiroLivre = False
                                strRetorno = indice.ToString & ";N"
                            End If
                        Else
                            If primeiroLivre Then
                                indice = contador
                                primeiroLivre = False
                                strRetorno = indice.ToString & ";S"
                            End If
                        End If
                    End If
                Next

                Return strRetorno
            End If
        End Function
#End Region


#Region "Interface - Proprieadades"
        ''' <summary>
        ''' Gravar LOG em Arquivo
        ''' </summary>
        Private Property gravaLogI() As Boolean Implements IImpressora.gravaLogI
            Get
                Dim result As Boolean
                If IsNothing(_gravaLog) Then
                    _gravaLog = False
                End If
                result = _gravaLog
                Return result
            End Get
            Set(ByVal value As Boolean)
                _gravaLog = value
            End Set
        End Property
        ''' <summary>
        ''' Recupera o nome do arquivo de estado
        ''' </summary>
        ''' <value>String</value>
        ''' <returns>String</returns>
        Private Property arquivoDeEstadoI() As String Implements IImpressora.arquivoDeEstadoI
            Get
                Return _arquivoDeEstado
            End Get
            Set(ByVal value As String)
                _arquivoDeEstado = value
            End Set
        End Property
        ''' <summary>
        ''' Coleção com as mensagens armazenadas nos flags da impressora
        ''' </summary>
        Private Property Mensagens() As Collections.ArrayList
            Get
                ' Created on first use so that Clear and Add never see Nothing.
                If IsNothing(_mensagens) Then
                    _mensagens = New Collections.ArrayList
                End If
                Return _mensagens
            End Get
            Set(ByVal value As Collections.ArrayList)
                _mensagens = value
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
#End Region

#Region "Métodos públicos"
        ''' <summary>
        ''' Esta função trata o retorno da função DLL transformando para o padrão de retorno do ERP
        ''' </summary>
        ''' <param name="fRetorno">Retorno da função DLL</param>
        ''' <returns>Integer</returns>
        Private Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno
            ' 1, the success value of the DLL and of VerificaRetorno, becomes 0 for the ERP; 999
            ' becomes -2; anything else becomes 1.
            If fRetorno = 1 Then Return 0
            If fRetorno = 999 Then Return -2
            Return 1
        End Function

        ''' <summary>
        ''' Verifica se o arquivo da dll do fabricante está presente no diretório do sistema
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias
            Dim strArquivo As String 'VARIÁVEL PARA RECEBER O DIRETORIO+ARQUIVO A SER VERIFICADO
            ' Only the Windows system directory is checked: 0 when the file is present, 1 when it
            ' is absent.
            strArquivo = System.Environment.SystemDirectory & "\" & "BEMAFI32.dll"
            If IO.File.Exists(strArquivo) Then
                Return 0
            Else
                Return 1
            End If
        End Function


        ''' <summary>
        ''' Inicia a comunicação com a impressora fiscal
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressora.Fendatra_IniciaComunicacao
            Dim iRetorno As Integer
            Dim versao As String
            ' The DLL writes into preallocated strings of 10 and 5 characters. The results only
            ' reach the log, and the method always returns 0.
            versao = Space(10)
            iRetorno = Bematech_FI_VersaoDll(versao)
            gravaLog("Bematech_FI_VersaoDll", "[" & versao & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)

            Dim firmware As String
            firmware = Space(5)
            iRetorno = Bematech_FI_VersaoFirmware(firmware)
            gravaLog("Bematech_FI_VersaoFirmware", "[" & firmware & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)

            Return 0
        End Function
        ''' <summary>
        ''' Finaliza a comunicação com a impressora fiscal
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao
            ' Caches "A" or "T" from Fendatra_VerificaTruncamento.
            _arredondamento = Fendatra_VerificaTruncamento()
            Return 0
        End Function
        ''' <summary>
        ''' Verifica se impressora está ligada corretamente
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada
            Dim iRetorno As Integer
            iRetorno = Bematech_FI_VerificaImpressoraLigada()

            gravaLog("Bematech_FI_VerificaImpressoraLigada", "-", iRetorno.ToString(), "-", gravaLogI, LogType.Information)

            iRetorno = VerificaRetorno(iRetorno)

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        ''' <summary>
        ''' Esta função tem como objetivo encerrar definitivamente o cupom fiscal. O programador pode através 
        ''' da função MFD_Bematech_FI_TerminaFechamentoCupom programar todas as mensagens que queira, a 
        ''' exceção do acréscimo do texto "obrigado e volte sempre", pois todos os cupons são impressos com 
        ''' a mensagem de Obrigado e do texto padrão da casa. A grosso modo, podemos entender que esta 
        ''' função encerra fisicamente o cupom, ejetando-o.
        ''' </summary>
        ''' <paramref name="formasPagamento">Parâmetro que recebe as formas de pagamentos que serão utilizadas para pagar o presente cupom fiscal</paramref>
        ''' <paramref name="valoresFormasPagamento">Parâmetro que recebe os respectivos valores que serão impressos ao lado de cada forma de pagamento utilizado</paramref>
        ''' <paramref name="TipoAcrescimoDesconto">Parâmetro que recebe a forma de acréscimo, que pode ser um valor em percentual(%) ou monetário ($), a ser dado sobre o valor do cupom fiscal</paramref>
        ''' <paramref name="ValorAcrescimoDesconto">Parâmetro que recebe o valor do acréscimo a ser dado sobre o valor do cupom fiscal</paramref>
        ''' <paramref name="textoComplementar">Parâmetro que recebe a mensagem que será impressa ao final do cupom fiscal</paramref>
        ''' <paramref name="IndiceVinculado">Parâmetro com o indice da forma que, para este fabricante, é mandatório</paramref>
        ''' <paramref name="Nome">Parâmetro que recebe o nome do cliente que adquiriu produtos/serviços na loja</paramref>
        ''' <paramref name="Cpf">Parâmetro que recebe o CPF ou CGC do cliente que adquiriu produtos/serviços na loja</paramref>
        ''' <returns>Integer</returns>
        ''' <remarks>A grosso modo, podemos entender que esta função encerra fisicamente o cupom, efetuando a ejeção do mesmo</remarks>
        Function Fendatra_FechaCupom(ByVal formasPagamento As String, ByVal valoresFormasPagamento As String, _
        ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, ByVal textoComplementar As String, _
        ByVal IndiceVinculado As String, ByVal Nome As String, ByVal Cpf As String) As String Implements IImpressora.Fendatra_FechaCupom
            ' Sequence: the optional subtotal check, IniciaFechamentoCupom with the adjustment,
            ' one EfetuaFormaPagamento per positive value, TerminaFechamentoCupom with the footer,
            ' then the receipt number. Returns that number, or "" on any stop.
            Dim iRetorno As Integer
            Dim strValorAcresDesc As String
            Dim TipoAcresDescForma As String
            Dim strValorPag As String
            Dim array_fpag() As String
            Dim array_vfpag() As String
            Dim iIndice As Integer
            Dim ACK As Integer
            Dim ST1 As Integer
            Dim ST2 As Integer
            Dim ST3 As Integer
            Try
                Dim sbModelo As New StringBuilder(10)
                Bematech_FI_ModeloImpressora(sbModelo)

                ' On models containing "4200" the payment values are checked against
                ' Fendatra_SubTotal first. A mismatch returns "" before any closing command is
                ' sent.
                If sbModelo.ToString.Contains("4200") Then
                    If Not ValorFormasPagamentoFechaCupom(valoresFormasPagamento, Fendatra_SubTotal(), TipoAcrescimoDesconto, ValorAcrescimoDesconto, gravaLogI) Then
                        gravaLog("Fendatra_FechaCupom", "-", "CÁLCULO DO SUBTOTAL ERRADO.", "-", gravaLogI, LogType.Information)
                        Return ""
                    End If
                End If

                gravaLog("Fendatra_FechaCupom", "-", iRetorno.ToString, "-", gravaLogI, LogType.Information)

                ' Lists use "###" as the separator. It is swapped for ESC (Chr 27) so that a
                ' single-character Split works: "01###02" gives {"01", "02"}. An ESC already
                ' inside the text would split too. Both lists are indexed together, so
                ' valoresFormasPagamento needs at least as many entries as formasPagamento.
                array_fpag = formasPagamento.Replace("###", Chr(27)).Split(Chr(27))
                array_vfpag = valoresFormasPagamento.Replace("###", Chr(27)).Split(Chr(27))

                Dim ind_fp_ini As Integer = -1

                For iIndice = 0 To array_vfpag.Length - 1
                    ' The string is converted to a number for this comparison, so every value must
                    ' be numeric. Negative entries before the first non-negative one are skipped.
                    If array_vfpag(iIndice) >= 0 Then
                        ind_fp_ini = iIndice
                        Exit For
                    End If
                Next

                ' ind_fp_ini stays -1 only when every value is negative; then nothing is sent to
                ' the printer and "" is returned.
                If ind_fp_ini >= 0 Then
                    ' Separators are stripped so the DLL receives hundredths, assuming two
                    ' decimals: "1,50" becomes "150".
                    strValorAcresDesc = ValorAcrescimoDesconto.Replace(",", "").Replace(".", "")

                    'Verifica o tipo de acréscimo ou desconto
                    If "1".Equals(TipoAcrescimoDesconto) Then TipoAcresDescForma = "A" Else TipoAcresDescForma = "D"

' Each step waits 500 ms. On failure the operator is asked whether to retry. Yes repeats the same
' step with no limit; No returns "" at whatever point the sequence reached.
LoopIniciaFechamento:
                    Thread.Sleep(500)
                    Dim sTruncamento As String
                    sTruncamento = "$"

                    iRetorno = Bematech_FI_IniciaFechamentoCupom(TipoAcresDescForma, sTruncamento, strValorAcresDesc)
                    gravaLog("Bematech_FI_IniciaFechamentoCupom", "[" & TipoAcresDescForma & "], [$], [" & strValorAcresDesc & "]", iRetorno.ToString, "Retorno da impressora; Pagamento com acréscimo ou desconto;", gravaLogI, LogType.Information)

                    iRetorno = VerificaRetorno(iRetorno)

                    If iRetorno <> 1 Then
                        If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            Return ""
                        Else
                            GoTo LoopIniciaFechamento
                        End If
                    Else
                        ' estado=2 is written only after the closing has started, and again in the
                        ' Catch before rethrowing.
                        If arquivoDeEstadoI <> "" Then
                            atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                        End If
                    End If

                    For iIndice = ind_fp_ini To array_fpag.Length - 1

                        ' FormatNumber expects the running culture's comma decimal, so "10.5"
                        ' becomes "10,5" and then "10,50". Values of zero are not sent.
                        array_vfpag(iIndice) = array_vfpag(iIndice).Replace(".", ",")
                        strValorPag = FormatNumber(array_vfpag(iIndice), 2)

                        If strValorPag > 0 Then
LoopEmiteFormaPagamento:
                            Thread.Sleep(500)

                            iRetorno = Bematech_FI_EfetuaFormaPagamento(array_fpag(iIndice).Trim, strValorPag)

                            gravaLog("Bematech_FI_EfetuaFormaPagamento", "[" & Trim(array_fpag(iIndice)) & "], [" & strValorPag & "]", iRetorno.ToString, "Retorno da impressora; Pagamento;", gravaLogI, LogType.Information)

                            iRetorno = VerificaRetorno(iRetorno)

                            ' ST3 is read again here because VerificaRetorno returns only 0 or 1.
                            Bematech_FI_RetornoImpressoraMFD(ACK, ST1, ST2, ST3)

                            If iRetorno <> 1 Then
                                ' ST3 = 22 (Formas De Pagamento Encerradas) moves on to the next
                                ' form without asking the operator.
                                If ST3 = 22 Then Continue For

                                If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                    Return ""
                                Else
                                    GoTo LoopEmiteFormaPagamento
                                End If
                            Else
                                Continue For
                            End If
                        End If
                    Next

                    textoComplementar = textoComplementar.Replace("<BR>", vbCrLf)
                    textoComplementar = textoComplementar.Replace("<B>", Chr(27) & "E").Replace("</B>", Chr(27) & "F")
                    ' The 300-character cut happens before a line break and _nomeAplicativo are
                    ' appended, so the text sent can exceed 300 by their length. <B> and </B>
                    ' become ESC E and ESC F.
                    If textoComplementar.Length > 300 Then textoComplementar = textoComplementar.Substring(0, 300)

                    textoComplementar &= vbCrLf & _nomeAplicativo

LoopTerminaFechamento:
                    Thread.Sleep(500)
                    iRetorno = Bematech_FI_TerminaFechamentoCupom(textoComplementar)
                    gravaLog("Bematech_FI_TerminaFechamentoCupom", "[" & textoComplementar & "]", iRetorno.ToString, "Fechando o cupom;", gravaLogI, LogType.Information)

                    iRetorno = VerificaRetorno(iRetorno)

                    If iRetorno <> 1 Then
                        If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            Return ""
                        Else
                            GoTo LoopTerminaFechamento
                        End If
                    Else
                        ' The close is confirmed only by reading a non-empty receipt number. Each
                        ' empty read asks the operator again.
                        If iRetorno <> 0 Then
LoopLeituraNumeroCupom:
                            Dim retorno_nr_cupom As String = Fendatra_NumeroCupomFiscal()
                            gravaLog("Fendatra_NumeroCupomFiscal", "-", retorno_nr_cupom, "Lendo o número de cupom;", gravaLogI, LogType.Information)
                            If retorno_nr_cupom = "" Then
                                If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                    Return ""
                                Else
                                    GoTo LoopLeituraNumeroCupom
                                End If
                            Else
                                Return retorno_nr_cupom
                            End If

                        End If
                    End If
                Else
                    gravaLog("Fendatra_FechaCupom", "-", "-", "Nenhuma forma de pagamento com valor maior que zero.", gravaLogI, LogType.Information)
                End If
                Return ""
            Catch ex As Exception
                ' Any exception still marks estado=2 and is then rethrown.
                If arquivoDeEstadoI <> "" Then
                    atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                End If
                Throw
            End Try

        End Function
        ''' <summary>
        ''' Imprime o cabeçalho do cupom fiscal ou comprovante não fiscal vinculado que se segue
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_ImprimeCabecalho() As Integer Implements IImpressora.Fendatra_ImprimeCabecalho
            Return 0
        End Function
        ''' <summary>
        ''' Esta função tem como objetivo iniciar a seqüência de eventos que deve ser seguido todas as 
        ''' vezes que um cupom fiscal se fizer necessário. Assim sendo, através desta função se faz possível 
        ''' informar o CPF ou o CGC do portador, seguindo da efetiva emissão do cupom.
        ''' </summary>
        ''' <paramref name="Nome">Parâmetro que recebe o nome do cliente que adquiriu produtos/serviços na loja</paramref>
        ''' <paramref name="Cpf">Parâmetro que recebe o número do CPF ou CGC do cliente que adquiriu produtos/serviços na loja</paramref>
        ''' <paramref name="Endereco">Parâmetro que recebe o endereço do cliente que adquiriu produtos/serviços na loja</paramref>
        ''' <returns>Integer</returns>
        Function Fendatra_IniciaCupom(ByVal Nome As String, ByVal Cpf As String, ByVal Endereco As String) As Integer Implements IImpressora.Fendatra_IniciaCupom
            Dim iRetorno As Integer

            ' Thermal models cut the CPF to 29, the name to 30 and the address to 80 characters.
            ' Matrix models send only the CPF, uncut.
            If ImpressoraTermica() Then
                Dim certo As String = Left(Cpf, 29)
                Dim Nome1 As String = Left(Nome, 30)
                Dim Endereco1 As String = Left(Endereco, 80)

                iRetorno = Bematech_FI_AbreCupomMFD(certo, Nome1, Endereco1)
                gravaLog("Bematech_FI_AbreCupomMFD", "[" & Left(Cpf, 29) & "], [" & Left(Nome, 30) & "], [" & Left(Endereco, 80) & "]", "-", iRetorno.ToString(), gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
            Else
                iRetorno = Bematech_FI_AbreCupom(Cpf)
                gravaLog("Bematech_FI_AbreCupom", "[" & Cpf & "]", "-", iRetorno.ToString(), gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
            End If

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, ByVal Aliquota As String, ByVal valorAcrescDesc As String, ByVal unidade_medida As String, ByVal tipoAcrescDesc As String) As Integer Implements IImpressora.Fendatra_VendeItem
            ' Sells through VendeItemDepartamento first, falls back to VendeItem, then applies the
            ' item adjustment by item number. Returns 0 on success as mapped by
            ' Fendatra_TrataRetorno.
            Dim iRetorno As Integer
            ' tipoAcrescDesc needs at least two characters: first "A" or "D", second "$" or "%". A
            ' shorter string throws here.
            Dim tipoAcrescimo As String = tipoAcrescDesc.Substring(0, 1)
            Dim tipoDesconto As String = tipoAcrescDesc.Substring(1, 1)
            Dim percentual_desconto As Decimal
            Dim percentual_acrescimo As Decimal
            Dim sbModelo As New StringBuilder(10)
            Bematech_FI_ModeloImpressora(sbModelo)
            Dim sAliquota As String

            ' Models not containing "4200" take FF, II and NN in place of F1, I1 and N1. Other
            ' rates pass unchanged.
            If Not sbModelo.ToString.Contains("4200") Then
                sAliquota = Aliquota.ToString
                Select Case sAliquota
                    Case "F1"
                        Aliquota = "FF"
                    Case "I1"
                        Aliquota = "II"
                    Case "N1"
                        Aliquota = "NN"
                End Select
            End If
            ' When the first character is neither "A" nor "D", both amounts stay 0.
            If tipoAcrescimo = "D" Then 'Se for desconto, então pegamos o percentual de desconto
                If tipoDesconto = "$" Then 'Se o desconto for monetário, temos que converter para percentual
                    ' The money amount is kept as money. FormatNumber gives "1.234,50" under a
                    ' comma-decimal culture, removing the dot leaves "1234,50", and the result is
                    ' 1234.50.
                    percentual_desconto = Convert.ToDecimal(FormatNumber(ConverteValorDecimal(valorAcrescDesc), 2).Replace(".", ""))
                Else 'Se for percentual já, então basta passar 
                    percentual_desconto = CDec(FormatNumber(valorAcrescDesc.ToString, 2))
                End If
            ElseIf tipoAcrescimo = "A" Then 'Se for acréscimo, então pegamos o percentual de acréscimo
                If tipoDesconto = "$" Then 'Se o acréscimo for monetário, temos que converter para percentual
                    percentual_acrescimo = Convert.ToDecimal(FormatNumber(ConverteValorDecimal(valorAcrescDesc), 2).Replace(".", ""))
                Else 'Se for percentual já, então basta passar 
                    percentual_acrescimo = CDec(FormatNumber(valorAcrescDesc.ToString, 2))
                End If
            End If

            ' Quantity and unit price are forced to three decimals and group dots are dropped:
            ' "1234.5" becomes "1.234,500" and then "1234,500". This relies on a culture with a
            ' comma decimal and dot grouping.
            qtde = FormatNumber(qtde.Replace(".", ","), 3).Replace(".", "")
            valor_unitario = FormatNumber(valor_unitario.Replace(".", ","), 3).Replace(".", "")
            descricao = Replace(descricao, "<BR>", vbCrLf)
            If descricao.Length > 200 Then descricao = descricao.Substring(0, 200)
            ' The unit is cut to two characters, so "UNID" becomes "UN" and "U" stays "U".
            unidade_medida = unidade_medida.PadRight(2, " "c).Substring(0, 2).Trim

            Dim smd_valor_unitario As String = valor_unitario.Replace(" ", ",")
            Dim smd_quantidade As String = qtde.Replace(" ", ",")
            Dim smd_casas_decimais As String = "0"

            Dim m4200_percentual_desconto As String = "0"
            Dim m4200_descricao As String = "01"

            ' In the declaration's order, "0", "0" and "01" land in the Acrescimo, Desconto and
            ' IndiceDepartamento slots. The item is sold with no adjustment in department 01, and
            ' the adjustment is applied afterwards through AcrescimoDescontoItemMFD.
            iRetorno = Bematech_FI_VendeItemDepartamento(Codigo, descricao, Aliquota, smd_valor_unitario, smd_quantidade, smd_casas_decimais, m4200_percentual_desconto, m4200_descricao, unidade_medida)

            gravaLog("Bematech_FI_VendeItemDepartamento", "[" & Codigo & "], [" & descricao & "], [" & Aliquota & "], [" & valor_unitario.Replace(" ", ",") & "], [" & _
            qtde.Replace(" ", ",") & "], [0], [" & percentual_desconto & "], [  ], [" & unidade_medida & "]", iRetorno.ToString(), "Retorno da impressora; Vendendo item;", gravaLogI, LogType.Information)

            iRetorno = VerificaRetorno(iRetorno)

            ' Any rejection of the department sale falls back to Bematech_FI_VendeItem. That call
            ' limits the description to 29 characters, takes three quantity decimals and carries
            ' tipoDesconto with the amount in its own call.
            Dim descontoNaVenda As Boolean = False
            If iRetorno <> 1 Then
                descontoNaVenda = True
                m4200_descricao = Left(descricao, 29)
                m4200_percentual_desconto = percentual_desconto
                iRetorno = Bematech_FI_VendeItem(Codigo, m4200_descricao, Aliquota, qtde_tipo, qtde, 3, valor_unitario, tipoDesconto, m4200_percentual_desconto)

                gravaLog("Bematech_FI_VendeItem", "[" & Codigo & "], [" & Left(descricao, 29) & "], [" & Aliquota & "], [" & qtde_tipo & "], [" & qtde & "], [" & _
                        valor_unitario_decimais & "], [" & valor_unitario & "], [" & tipoDesconto & "], [" & percentual_desconto & "]", iRetorno.ToString(), _
                        "Retorno da impressora; Vendendo item;", gravaLogI, LogType.Information)

                iRetorno = VerificaRetorno(iRetorno)
            End If

            ' After a successful sale the item number is read back and the adjustment applied. The
            ' value returned is then the adjustment call's raw DLL code, if one is sent, not the
            ' sale's. A zero amount is not sent, nor a discount already sent with the fallback sale.
            If iRetorno = 1 Then
                Dim numero_item As New StringBuilder(4)
                Bematech_FI_UltimoItemVendido(numero_item)

                If tipoAcrescimo = "A" Then
                    If percentual_acrescimo <> 0 Then iRetorno = Fendatra_AcresceItem(numero_item.ToString, tipoDesconto, percentual_acrescimo)
                ElseIf percentual_desconto <> 0 AndAlso Not descontoNaVenda Then
                    iRetorno = Fendatra_DescontaItem(numero_item.ToString, tipoDesconto, percentual_desconto)
                End If
            End If

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, ByVal Aliquota As String, ByVal tipo_aliquota As TipoAliquota, ByVal Percentual_desconto As String, ByVal unidade_medida As String, ByVal tipo_desconto As String) As Integer Implements IImpressora.Fendatra_VendeItem
            ' The index is padded to two digits, so 3 becomes "03".
            Dim smd_aliquota As String = IndiceAliquota(Aliquota, tipo_aliquota).PadLeft(2, "0"c)
            Dim sbModelo As New StringBuilder(10)
            Bematech_FI_ModeloImpressora(sbModelo)

            If sbModelo.ToString.Contains("4200") Then
                smd_aliquota = Aliquota
            End If

            Dim iTeste As Integer = 0

            ' An index of 0 (rate not found) or a non-numeric one falls back to the raw Aliquota
            ' string.
            If Not Integer.TryParse(smd_aliquota, iTeste) Or iTeste = 0 Then smd_aliquota = Aliquota

            ' Percentual_desconto and tipo_desconto fill the valorAcrescDesc and tipoAcrescDesc
            ' slots, so tipo_desconto needs the two-character kind-and-mode form.
            Return Fendatra_VendeItem(Codigo, descricao, qtde, qtde_tipo, valor_unitario, valor_unitario_decimais, smd_aliquota, Percentual_desconto, unidade_medida, tipo_desconto)
        End Function
        ''' <summary>
        ''' Esta função tem como objetivo possibilitar ao programador a inserção de um desconto para um determinado item do cupom fiscal.
        ''' Antes de cada inserção de item, existe um índice numérico automáticamente gerado pela impressora.
        ''' Todos estes números de itens, são inseridos mediante prévia solicitação da função “Registro_de_Venda_Bematech_FI_VendeItem”, 
        ''' devendo ser destacado, que o número do item anterior ao inserido é adicionado à variável num, mas o ultimo item (o item atual), deve ser informado pelo codigo ja que essa funçao é chamada antes da funçao registro de venda 
        ''' </summary>
        ''' <param name="NumeroItem">Número do item que será dado o desconto</param>
        ''' <param name="TipoDesconto">Tipo de desconto que será utilizado (% ou $)</param>
        ''' <param name="ValorDesconto">Valor do desconto em reais ou percentual, conforme parâmetro TipoDesconto</param>
        ''' <returns>Integer</returns>
        Private Function Fendatra_DescontaItem(ByVal NumeroItem As String, ByVal TipoDesconto As String, ByVal ValorDesconto As Decimal) As Integer
            ' The DLL takes a three-digit item number: "7" becomes "007", and a longer reply keeps
            ' its last three digits, so "1234" becomes "234".
            If NumeroItem.Length > 3 Then
                NumeroItem = NumeroItem.Substring(NumeroItem.Length - 3, 3)
            Else
                NumeroItem = NumeroItem.PadLeft(3, "0"c)
            End If

            gravaLog("Bematech_FI_AcrescimoDescontoItemMFD", "[" & NumeroItem & "], [" & TipoDesconto & "], [" & ValorDesconto & "]", _
                    "-", "Entrando na função", _gravaLog, LogType.Information)

            ' Amounts arrive from Fendatra_VendeItem with two decimal places, so removing the
            ' comma leaves hundredths: 2,50 becomes "250" and 10,00 becomes "1000".
            Dim SMDValorDesc As String = ValorDesconto.ToString.Replace(",", "")

            Dim iRetorno As Integer
            iRetorno = Bematech_FI_AcrescimoDescontoItemMFD(NumeroItem, "D", TipoDesconto, SMDValorDesc)

            gravaLog("Bematech_FI_AcrescimoDescontoItemMFD", "[" & NumeroItem & "], [" & TipoDesconto & "], [" & ValorDesconto & "]", _
                    iRetorno.ToString(), "Saindo da função", _gravaLog, LogType.Information)

            ' Reads and logs the status bytes after the adjustment. Its string is discarded, and
            ' the code below is returned without VerificaRetorno.
            VerificaFlagsImpressora()

            Return iRetorno
        End Function
        ''' <summary>
        ''' Esta função tem como objetivo possibilitar ao programador a inserção de um acréscimo para um determinado item do cupom fiscal.
        ''' Antes de cada inserção de item, existe um índice numérico automáticamente gerado pela impressora.
        ''' Todos estes números de itens, são inseridos mediante prévia solicitação da função “Registro_de_Venda_Bematech_FI_VendeItem”, 
        ''' devendo ser destacado, que o número do item anterior ao inserido é adicionado à variável num, mas o ultimo item (o item atual), deve ser informado pelo codigo ja que essa funçao é chamada antes da funçao registro de venda 
        ''' </summary>
        ''' <param name="NumeroItem">Número do item que será dado o acréscimo</param>
        ''' <param name="TipoAcrescimo">Tipo de acréscimo que será utilizado (% ou $)</param>
        ''' <param name="ValorAcrescimo">Valor do acréscimo em reais ou percentual, conforme parâmetro TipoAcrescimo</param>
        ''' <returns>Integer</returns>
        Private Function Fendatra_AcresceItem(ByVal NumeroItem As String, ByVal TipoAcrescimo As String, ByVal ValorAcrescimo As Decimal) As Integer
            ' Same three-digit item rule as Fendatra_DescontaItem.
            If NumeroItem.Length > 3 Then
                NumeroItem = NumeroItem.Substring(NumeroItem.Length - 3, 3)
            Else
                NumeroItem = NumeroItem.PadLeft(3, "0"c)
            End If

            gravaLog("Bematech_FI_AcrescimoDescontoItemMFD", "[" & NumeroItem & "], [" & TipoAcrescimo & "], [" & ValorAcrescimo & "]", _
                    "-", "Entrando na função", _gravaLog, LogType.Information)

            ' Same hundredths form as the discount: 1,25 becomes "125".
            Dim SMDValorAcres As String = ValorAcrescimo.ToString.Replace(",", "")

            Dim iRetorno As Integer
            iRetorno = Bematech_FI_AcrescimoDescontoItemMFD(NumeroItem, "A", TipoAcrescimo, SMDValorAcres)

            gravaLog("Bematech_FI_AcrescimoDescontoItemMFD", "[" & NumeroItem & "], [" & TipoAcrescimo & "], [" & ValorAcrescimo & "]", _
                    iRetorno.ToString(), "Saindo da função", _gravaLog, LogType.Information)

            VerificaFlagsImpressora()

            Return iRetorno
        End Function
        ''' <summary>
        ''' Retorna o índice correspondente a uma alíquota
        ''' </summary>
        ''' <param name="valor_aliquota">Alíquota</param>
        ''' <param name="tipo_aliquota">Tipo da alíquota (ICMS: TipoAliquota.ICMS; ISS: TipoAliquota.ISS)</param>
        ''' <returns>String</returns>
        Private Function IndiceAliquota(ByVal valor_aliquota As String, ByVal tipo_aliquota As TipoAliquota) As String
            Dim indice As Integer
            Dim smdRetorno As New StringBuilder(79)
            Dim IndiceAliquotaIss As New StringBuilder(BUFFERMIN)
            Dim array_retorno() As String
            Dim array_indice_iss() As String
            Dim dict_icms As New Dictionary(Of String, Integer)
            Dim dict_iss As New Dictionary(Of String, Integer)

            Bematech_FI_RetornoAliquotas(smdRetorno)
            array_retorno = smdRetorno.ToString.Split(","c)

            Bematech_FI_VerificaIndiceAliquotasIss(IndiceAliquotaIss)
            array_indice_iss = IndiceAliquotaIss.ToString.Split(","c)

            Dim percentual As Decimal
            Dim b_percentual As Boolean
            Dim icms As Boolean
            For indice = 0 To array_retorno.Length - 1
                b_percentual = Decimal.TryParse(array_retorno(indice), percentual)

                ' Zero and unparsable rates are skipped, but their position still counts toward
                ' the index of later rates.
                If b_percentual And percentual > 0 Then
                    ' The index is 1-based and compared in two-digit form with the ISS index list;
                    ' the third rate becomes "03". icms is True when that index is absent from the
                    ' list, so dict_icms collects the rates not listed as ISS.
                    icms = Array.IndexOf(array_indice_iss, (indice + 1).ToString.PadLeft(2, "0"c)) = -1

                    Try
                        If icms Then
                            ' Keys are the parsed rate padded to four digits: "1800" stays "1800"
                            ' and "700" becomes "0700". Callers must pass valor_aliquota in that
                            ' same form. A repeated rate raises ArgumentException, which is
                            ' swallowed, so the first index keeps the key.
                            dict_icms.Add(percentual.ToString.PadLeft(4, "0"c), indice + 1)
                        Else
                            dict_iss.Add(percentual.ToString.PadLeft(4, "0"c), indice + 1)
                        End If
                    Catch aex As ArgumentException

                    End Try
                End If
            Next

            ' TipoAliquota.ICMS reads dict_icms and every other type reads dict_iss, following how
            ' icms was set above. When no key matches, TryGetValue sets indice to 0 and "0" is
            ' returned.
            If tipo_aliquota = TipoAliquota.ICMS Then
                dict_icms.TryGetValue(valor_aliquota, indice)
            Else
                dict_iss.TryGetValue(valor_aliquota, indice)
            End If

            Return indice.ToString
        End Function
        ''' <summary>
        ''' Cancela o cupom aberto ou o último fechado
        ''' </summary>
        ''' <returns>Integer</returns>
        ''' <remarks>tem-se a possibilidade de cancelá-lo, ou seja, em vez de se estar finalizando o cupom, 
        ''' está se signif­icando assumir o cancelamento deste. A impressora irá imprimir 
        ''' o cupom completamente, mas já inserido em impresso o termo cancelado conforme 
        ''' exigência da Legislação Tributária</remarks>
        Function Fendatra_CancelaCupomFiscal() As Integer Implements IImpressora.Fendatra_CancelaCupomFiscal
            Dim iRetorno As Integer
            Dim cnpj_cliente As String = ""
            Dim nome_cliente As String = ""
            Dim endereco_cliente As String = ""
            ' The linked voucher reversal, its text and its closing are attempted first. Their
            ' results are overwritten, the close runs even when the reversal failed, and only the
            ' Bematech_FI_CancelaCupom result is returned.
            iRetorno = Bematech_FI_EstornoNaoFiscalVinculadoMFD(cnpj_cliente, nome_cliente, endereco_cliente)
            gravaLog("Bematech_FI_EstornoNaoFiscalVinculadoMFD", "[], [], []", iRetorno.ToString(), "Retorno da impressora; Cancelando cupom vinculado;", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)
            If iRetorno = 1 Then
                ' A single space is sent as the voucher text.
                Dim forma_pagamento As String = " "
                iRetorno = Bematech_FI_UsaComprovanteNaoFiscalVinculado(forma_pagamento)
                gravaLog("Bematech_FI_UsaComprovanteNaoFiscalVinculado", "[]", iRetorno.ToString(), "Retorno da impressora; Cancelando cupom vinculado;", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
            End If
            iRetorno = Bematech_FI_FechaComprovanteNaoFiscalVinculado()
            gravaLog("Bematech_FI_FechaComprovanteNaoFiscalVinculado", "-", iRetorno.ToString(), "Retorno da impressora; Cancelando cupom vinculado;", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)

            iRetorno = Bematech_FI_CancelaCupom()
            gravaLog("Bematech_FI_CancelaCupom", "-", iRetorno.ToString(), "Retorno da impressora; Cancelando cupom;", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        ''' <summary>
        ''' Esta função tem como objetivo cancelar um determinado item dentre os trezentos último itens do cupom fiscal, 
        ''' desde que não esteja sido executado nenhum acréscimo ou desconto com relação ao respectivo item. Antes de 
        ''' cada inserção de item, existe um índice numérico automaticamente gerado pela impressora. Todos estes números 
        ''' de itens, são inseridos mediante prévia solicitação da função “Registro_de_Venda_Bematech_FI_VendeItem”, devendo 
        ''' ser destacado, que o número do última item (ou seja, o item que está sendo cancelado, conforme ilustra a legenda de 
        ''' 1 a 8), deve ser informado pela função “Bematech_FI_CancelaItemGenerico”
        ''' </summary>
        ''' <param name="NumeroItem">Número do item que será cancelada</param>
        ''' <returns>Integer</returns>
        Function Fendatra_CancelaItem(ByVal NumeroItem As String) As Integer Implements IImpressora.Fendatra_CancelaItem
            Dim iRetorno As Integer

            ' The item number is sent in three-character form.
            NumeroItem = strZero(NumeroItem.ToString, 3)

            iRetorno = Bematech_FI_CancelaItemGenerico(NumeroItem)

            gravaLog("Bematech_FI_CancelaItemGenerico", "[" & NumeroItem & "]", iRetorno.ToString(), "-", gravaLogI, LogType.Information)

            iRetorno = VerificaRetorno(iRetorno)

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        ''' <summary>
        ''' Esta função tem como objetivo cancelar o último item, dentre os trezentos últimos itens do cupom fiscal.
        ''' </summary>
        ''' <returns>Integer</returns>
        ''' <remarks>O último item, ou seja, o item que está sendo cancelado, conforme ilustra a legenda de 1 a 8, não necessita de parâmetros extras.</remarks>
        Function Fendatra_CancelaUltimoItem() As Integer Implements IImpressora.Fendatra_CancelaUltimoItem
            Dim iRetorno As Integer

            iRetorno = Bematech_FI_CancelaItemAnterior()

            gravaLog("Bematech_FI_CancelaItemAnterior", "-", iRetorno.ToString(), "-", gravaLogI, LogType.Information)

            iRetorno = VerificaRetorno(iRetorno)

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        ''' <summary>
        ''' Esta função tem como objetivo ler a MFD do equipamento, de acordo com um intervalo de datas previamente escolhida.
        ''' </summary>
        ''' <param name="inicial">Parâmetro que recebe a data inicial do período que terá seus dados emitidos.</param>
        ''' <param name="final">Parâmetro que recebe a data final do período que terá seus dados emitidos.</param>
        ''' <returns>String</returns>
        ''' <remarks>Nesta função sempre serão transferidos todos os dados existentes na MFD entre duas datas fornecidas pelo 
        ''' usuário (faixa de tempo desejada). Para estas transferências de dados da MFD para PC, a função Bematech_FI_LeituraMemoriaFiscalSerialData, 
        ''' transferirá os dados usando a porta COM1 (padrão), ou seja, conectar o cabo de comunicação a uma entrada COM. A mesma função pode ser 
        ''' usada para enviar os dados para a serial-USB, desde que configuremos no arquivo Bemafi32.ini o parâmetro 
        ''' MemoryTransfer=0 (em vez de MemoryTransfer=1, configuração padrão), e estejamos usando os drivers da serial USB. </remarks>
        Function Fendatra_LeituraMemoriaFiscalPorData(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorData
            ' On thermal models, impressao "S" prints and returns "" without checking the result.
            ' Otherwise the data goes out by serial transfer, and the fixed path C:\RETORNO.TXT is
            ' returned when the DLL gives 1, without checking that the file exists. Matrix models
            ' always print and return "", ignoring tipo_leitura and impressao.
            If ImpressoraTermica() Then
                Dim PATH As String = "C:\"
                Dim arquivo As String = String.Concat(PATH, "RETORNO.TXT")
                If impressao = "S" Then
                    Bematech_FI_LeituraMemoriaFiscalDataMFD(inicial, final, tipo_leitura)
                    Return ""
                Else
                    If Bematech_FI_LeituraMemoriaFiscalSerialDataMFD(inicial, final, tipo_leitura) = 1 Then
                        Return arquivo
                    Else
                        Return ""
                    End If

                End If
            Else
                Dim iRetorno As Integer
                iRetorno = Bematech_FI_LeituraMemoriaFiscalData(inicial, final)
                gravaLog("Bematech_FI_LeituraMemoriaFiscalData", "[" & inicial & "], [" & final & "]", iRetorno.ToString(), "-", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)

                Return ""
            End If
        End Function
        ''' <summary>
        ''' Esta função tem como objetivo ler a MFD do equipamento, de acordo com um intervalo de reduções Z 
        ''' previamente escolhida.
        ''' </summary>
        ''' <param name="inicial">Parâmetro que recebe a redução inicial do período que terá seus dados emitidos.</param>
        ''' <param name="final">Parâmetro que recebe a redução final do período que terá seus dados emitidos.</param>
        ''' <returns>String</returns>
        Function Fendatra_LeituraMemoriaFiscalPorReducao(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorReducao
            ' Same split as Fendatra_LeituraMemoriaFiscalPorData, with reduction counters as
            ' bounds.
            If ImpressoraTermica() Then
                Dim PATH As String = "C:\"
                Dim arquivo As String = String.Concat(PATH, "RETORNO.TXT")
                If impressao = "S" Then
                    Bematech_FI_LeituraMemoriaFiscalReducaoMFD(inicial, final, tipo_leitura)
                    Return ""
                Else
                    If Bematech_FI_LeituraMemoriaFiscalSerialReducaoMFD(inicial, final, tipo_leitura) = 1 Then
                        Return arquivo
                    Else
                        Return ""
                    End If
                End If
            Else
                Dim iRetorno As Integer
                iRetorno = Bematech_FI_LeituraMemoriaFiscalReducao(inicial, final)
                gravaLog("Bematech_FI_LeituraMemoriaFiscalReducao", "[" & inicial & "], [" & final & "]", iRetorno.ToString(), "-", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
                Return ""
            End If

        End Function
        ''' <summary>
        ''' Faz um espelho do MFD contido na impressora. O arquivo gerado segue as espeficificações do 
        ''' Ato Cotepe 17/04 e a premissa de dados binários da MFD é transformada em dados ASCII (imprimíveis e exportáveis para outros programas).
        ''' </summary>
        ''' <returns>String</returns>
        Function Fendatra_EspelhoMFD(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String) As String Implements IImpressora.Fendatra_EspelhoMFD
            Dim iRetorno As Integer
            Dim Substituicoes As String
            Dim arquivoBinario As String
            Dim arquivoTexto As String

            If ImpressoraTermica() Then
                Dim Substituicoes2 As StringBuilder

                Substituicoes2 = New StringBuilder(4)

                ' "C" selects a COO range (filter "2") padded to six digits, so "123" becomes
                ' "000123". Anything else is parsed as dates (filter "1") in ddMMyyyy. Parse
                ' failures throw.
                If tipo_filtros = "C" Then
                    tipo_filtros = "2"
                    inicial = Integer.Parse(inicial).ToString.PadLeft(6, "0"c)
                    final = Integer.Parse(final).ToString.PadLeft(6, "0"c)
                Else
                    tipo_filtros = "1"
                    inicial = DateTime.Parse(inicial).ToString("ddMMyyyy")
                    final = DateTime.Parse(final).ToString("ddMMyyyy")
                End If


                arquivoBinario = "C:\Fendatra\RETORNO.MFD"
                arquivoTexto = "C:\Fendatra\espelho_mfd.txt"

                iRetorno = Bematech_FI_NumeroSubstituicoesProprietario(Substituicoes2)
                gravaLog("Bematech_FI_NumeroSubstituicoesProprietario", "[" & Substituicoes2.ToString & "]", iRetorno, "-", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
                If iRetorno <> 1 Then
                    Throw New Exception("Não foi possível recuperar o número de substituições de proprietários do ECF.")
                End If

                ' Normalises the count, so "0001" becomes "1". A non-numeric reply throws.
                Substituicoes = Integer.Parse(Substituicoes2.ToString).ToString

                iRetorno = Bematech_FI_DownloadMFD(arquivoBinario, tipo_filtros, inicial, final, Substituicoes)
                gravaLog("Bematech_FI_DownloadMFD", "[" & arquivoBinario & "], [" & tipo_filtros & "], [" & inicial & "], [" & final & "], [" & Substituicoes & "]", iRetorno, "-", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
                If iRetorno <> 1 Then Throw New Exception("Não foi possível fazer o download dos dados da MFD.")

                Dim formato As String = "0"
                iRetorno = Bematech_FI_FormatoDadosMFD(arquivoBinario, arquivoTexto, formato, tipo_filtros, inicial, final, Substituicoes)
                gravaLog("Bematech_FI_FormatoDadosMFD", "[" & arquivoBinario & "], [" & arquivoTexto & "], [0], [" & tipo_filtros & "], [" & inicial & "], [" & final & "], [" & Substituicoes & "]", iRetorno, "-", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
                If iRetorno <> 1 Then Throw New Exception("Não foi possível converter os dados da MFD para texto.")

                If Not IO.File.Exists(arquivoTexto) Then Throw New Exception(String.Format("O arquivo {0} não foi encontrado.", arquivoTexto))

                IO.File.Delete(arquivoBinario) ' o arquivo binário é deletado antes das transferências de outros dados para não dar conflito com o nome do arquivo gerado oa gerar o AtoCotepe1704
                Return arquivoTexto
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Gera um arquivo do Ato Cotepe 17/04 
        ''' </summary>
        ''' <param name="tipo_filtros">Tipo do filtro (<paramref name="inicial"></paramref> e <paramref name="final"></paramref> devem ser datas; C = filtros devem ser 
        ''' períodos de Contador de Ordem de Operação (<paramref name="inicial"></paramref> e <paramref name="final"></paramref> devem ser números inteiros)</param>
        ''' <returns>O nome (e o caminho, se não estiver no diretório corrente) do arquivo gerado</returns>
        ''' <remarks>
        ''' Como o nome do arquivo gerado pode variar entre as impressoras, foi feita uma rotina auxiliar que gera o nome do arquivo, busca-o e 
        ''' renomeia-o. Esse nome é retornado por essa função.
        ''' </remarks>
        Function Fendatra_AtoCotepe1704(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String, ByVal tipo_geracao As Integer) As String Implements IImpressora.Fendatra_AtoCotepe1704
            If Not ImpressoraTermica() Then Return ""

            Dim iRetorno As Integer
            Dim tipo_arquivo As String
            Dim numero_substituicoes As String
            Dim SN_ECF As String, nome_arquivo_origem As String, nome_arquivo_destino As String
            Dim Substituicoes2 As StringBuilder

            Substituicoes2 = New StringBuilder(4)

            ' Dates here use "dd/MM/yyyy", unlike "ddMMyyyy" in Fendatra_EspelhoMFD. tipo_filtros
            ' itself reaches the DLL unchanged.
            If tipo_filtros = "C" Then
                inicial = Integer.Parse(inicial).ToString.PadLeft(6, "0"c)
                final = Integer.Parse(final).ToString.PadLeft(6, "0"c)
            Else
                inicial = DateTime.Parse(inicial).ToString("dd/MM/yyyy")
                final = DateTime.Parse(final).ToString("dd/MM/yyyy")
            End If

            ' Only 0, 1 and 2 are accepted; they select the MF, MFD and TDM name prefixes.
            Select Case tipo_geracao
                Case 0
                    tipo_arquivo = "MF"
                Case 1
                    tipo_arquivo = "MFD"
                Case 2
                    tipo_arquivo = "TDM"
                Case Else
                    Throw New ArgumentException("O tipo de geração especificado não é válido.")
            End Select

            iRetorno = Bematech_FI_NumeroSubstituicoesProprietario(Substituicoes2)
            iRetorno = VerificaRetorno(iRetorno)
            If iRetorno <> 1 Then
                Throw New Exception("Não foi possível recuperar o número de substituições de proprietários do ECF.")
            End If

            numero_substituicoes = Integer.Parse(Substituicoes2.ToString).ToString
            SN_ECF = Fendatra_NumeroSerieImpressora()
            nome_arquivo_destino = GeraNomeArquivoAtoCotepe1704(tipo_arquivo, SN_ECF, "C:\Fendatra\")
            Try
                ' Clears any file from an earlier run today so that the lookup after generation
                ' finds the new one. Errors here are only logged.
                nome_arquivo_origem = RetornoMFD(tipo_arquivo, SN_ECF)
                apagaArquivo(nome_arquivo_origem)
            Catch ex As Exception
                gravaLog("Fendatra_AtoCotepe1704", "-", "-", "Erro ao apagar os arquivos existentes.<B>Error Message:</B> " & ex.Message & "<BR><B>Source:</B> " & ex.Source & "<BR><B>Stack Trace:</B> " & ex.StackTrace, gravaLogI, LogType.Exception)
            End Try
            Dim chave_publica As String = "<CHAVE_PUBLICA>"
            Dim chave_privada As String = "<CHAVE_PRIVADA>"
            Dim modelo_arquivo As String = ""
            iRetorno = Bematech_FI_ArquivoMFD(modelo_arquivo, inicial, final, tipo_filtros, numero_substituicoes, tipo_geracao, chave_publica, chave_privada, 1)
            gravaLog("Bematech_FI_ArquivoMFD", "[], [" & inicial & "], [" & final & "], [" & tipo_filtros & "], [" & numero_substituicoes & "], [" & tipo_geracao & "], [], [], [1]", iRetorno.ToString, "-", gravaLogI, LogType.Information)
            ' This result is not acted on; the outcome is judged by the file lookup below. When no
            ' file matches, nome_arquivo_origem is "" and the steps below receive an empty path.
            iRetorno = VerificaRetorno(iRetorno)

            nome_arquivo_origem = RetornoMFD(tipo_arquivo, SN_ECF)
            RemoveLinhaEad(nome_arquivo_origem)
            IO.File.Move(nome_arquivo_origem, nome_arquivo_destino)
            If Not IO.File.Exists(nome_arquivo_destino) Then Throw New Exception(String.Format("O arquivo {0} não foi encontrado.", nome_arquivo_destino))

            Return nome_arquivo_destino
        End Function

        Function RetornoMFD(ByVal tipoGeracao As String, ByVal numeroSerie As String) As String
            Dim di As New IO.DirectoryInfo("C:\")

            Dim fi As IO.FileInfo
            Dim Retorno As String = ""
            ' The pattern is tipoGeracao, the serial, "_", the computer's date as yyyyMMdd, then
            ' "_*", searched in C:\. Because the computer's date is used, a file stamped on
            ' another day is not found. The last match enumerated wins, and "" is returned when
            ' there is none.
            For Each fi In di.GetFiles(tipoGeracao & numeroSerie & "_" & DateTime.Now.ToString("yyyyMMdd") & "_*")
                Retorno = fi.FullName
            Next
            Return Retorno
        End Function

        ''' <summary>
        ''' Salva em arquivo binário para trnasferência os dados da MFD usando os filtros escolhidos.
        ''' </summary>
        ''' <param name="tipo_filtros">Tipo do filtro (<paramref name="inicial"></paramref> e <paramref name="final"></paramref> devem ser datas;
        '''  C = filtros devem ser períodos de Contador de Ordem de Operação (<paramref name="inicial"></paramref> e <paramref name="final"></paramref> 
        ''' devem ser números inteiros)</param>
        ''' <returns>String com o nome (e o caminho, se não no diretório corrente) do arquivo gerado</returns>
        Function Fendatra_AtoCotepe1704Binario(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As TipoFiltroAtoCotepe1704, ByVal tipo_geracao As TipoArquivoAtoCotepe1704, ByVal destino_arquivos As String) As String Implements IImpressora.Fendatra_AtoCotepe1704Binario
            If Not ImpressoraTermica() Then Return ""

            Dim arquivo_binario As String = String.Empty
            Dim iRetorno As Integer
            Dim tipo_arquivo As String
            Dim numero_substituicoes As String
            Dim sn_ECF As String, nome_arquivo_destino As String
            Dim Substituicoes2 As StringBuilder
            Substituicoes2 = New StringBuilder(4)

            sn_ECF = Fendatra_NumeroSerieImpressora()

            iRetorno = Bematech_FI_NumeroSubstituicoesProprietario(Substituicoes2)
            iRetorno = VerificaRetorno(iRetorno)
            If iRetorno <> 1 Then
                Throw New Exception("Não foi possível recuperar o número de substituições de proprietários do ECF.")
            End If

            ' "0" stays when either bound is empty. Dates with both bounds give "1"; any other
            ' filter with both bounds gives "2" with six-digit COOs.
            tipo_arquivo = "0" 'dando preferência para comins por REDUÇÃO Z
            numero_substituicoes = "D"
            If tipo_filtros = TipoFiltroAtoCotepe1704.Data And Not [String].IsNullOrEmpty(inicial) And Not [String].IsNullOrEmpty(final) Then
                inicial = DateTime.Parse(inicial).ToString("dd/MM/yyyy")
                final = DateTime.Parse(final).ToString("dd/MM/yyyy")
                tipo_arquivo = "1"
                numero_substituicoes = "D"
            ElseIf Not [String].IsNullOrEmpty(inicial) And Not [String].IsNullOrEmpty(final) Then
                inicial = Integer.Parse(inicial).ToString.PadLeft(6, "0"c)
                final = Integer.Parse(final).ToString.PadLeft(6, "0"c)
                tipo_arquivo = "2"
                numero_substituicoes = "C"
            End If

            nome_arquivo_destino = GeraNomeArquivoAtoCotepe1704(tipo_geracao.ToString, sn_ECF, "C:\Fendatra")

            If tipo_geracao = TipoArquivoAtoCotepe1704.MF Then
                ' Replaces the last four characters of the target name, so "X.txt" becomes "X.mf".
                ' This relies on a four-character extension.
                arquivo_binario = String.Concat(nome_arquivo_destino.Substring(0, nome_arquivo_destino.Length - 4), ".mf")
                ' The old binary is deleted so the existence check below reflects this download
                ' only.
                If IO.File.Exists(arquivo_binario) Then IO.File.Delete(arquivo_binario)
                iRetorno = Bematech_FI_DownloadMF(arquivo_binario)
                gravaLog("Bematech_FI_DownloadMF", "[" & arquivo_binario & "]", iRetorno.ToString(), "-", gravaLogI, LogType.Information)
            ElseIf tipo_geracao = TipoArquivoAtoCotepe1704.MFD Then
                arquivo_binario = String.Concat(nome_arquivo_destino.Substring(0, nome_arquivo_destino.Length - 4), ".mfd")
                If IO.File.Exists(arquivo_binario) Then IO.File.Delete(arquivo_binario)
                iRetorno = Bematech_FI_DownloadMFD(arquivo_binario, tipo_arquivo, inicial, final, Substituicoes2.ToString)
                gravaLog("Bematech_FI_DownloadMF", "[" & arquivo_binario & "], [" & tipo_arquivo & "], [" & inicial & "], [" & final _
                         & "], [" & Substituicoes2.ToString() & "]", iRetorno.ToString(), "-", gravaLogI, LogType.Information)
            End If


            ' The 0/1 from VerificaRetorno is discarded, and the test below uses the raw DLL
            ' value. For TDM no download runs, arquivo_binario stays "" and "" is returned.
            VerificaRetorno(iRetorno)

            If iRetorno <> 1 OrElse Not IO.File.Exists(arquivo_binario) Then
                Return ""
            End If

            Dim nome_arquivo As String() = arquivo_binario.Split("\"c)
            ' destino_arquivos is concatenated without a separator, so it must end with "\".
            IO.File.Move(arquivo_binario, String.Concat(destino_arquivos, nome_arquivo(nome_arquivo.Length - 1)))

            Return String.Concat(destino_arquivos, nome_arquivo(nome_arquivo.Length - 1))

        End Function
        Function Fendatra_Cat52(ByVal data As String) As String Implements IImpressora.Fendatra_Cat52
            Dim PATH1 As String
            Dim mes As String
            Dim iRetorno As Integer
            Dim smd_path1 As New StringBuilder(4)
            Dim filePath As String
            Dim DataMovimento As Date

            DataMovimento = Date.Parse(data)
            ' 512 spaces give the DLL room for the path. All spaces are removed afterwards,
            ' including any inside the path.
            PATH1 = Space(512)

            data = DateTime.Parse(data).ToString("dd/MM/yyyy")

            iRetorno = Bematech_FI_GeraRegistrosCAT52MFDEx("", data.Replace("/", ""), PATH1)
            PATH1 = PATH1.Replace(" ", "")

            gravaLog("Bematech_FI_GeraRegistrosCAT52MFDEx", "[" & PATH1 & ", " & data & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)

            If iRetorno <> 1 Then Return ""

            mes = ""
            mes &= NumeroFormatoCat52(DataMovimento.Day)
            mes &= NumeroFormatoCat52(DataMovimento.Month)
            ' The extension is built from the day, the month and a two-digit year through
            ' NumeroFormatoCat52. Substring(2, 2) takes the last two digits of a four-digit year.
            mes &= NumeroFormatoCat52(CInt(DataMovimento.Year.ToString.Substring(2, 2)))

            ' The first file in C:\ with that extension is taken. When there is none, files(0)
            ' throws, the exception is logged and "" is returned.
            Dim files() As String = IO.Directory.GetFiles("C:\", String.Concat("*.", mes))
            Try
                filePath = files(0)
            Catch ex As Exception
                gravaLog("Bematech_FI_GeraRegistrosCAT52MFD", "-", "-", "Exceção ao buscar o nome do arquivo gerado por Bematech_FI_GeraRegistrosCAT52MFD. <B>Error Message:</B> " & ex.Message & "<BR><B>Source:</B> " & ex.Source & "<BR><B>Stack Trace:</B> " & ex.StackTrace, gravaLogI, LogType.Exception)
                Return ""
            End Try

            If IO.File.Exists(filePath) Then

                ' Removes the companion ".mfd" file; File.Delete does nothing when the file is
                ' absent.
                IO.File.Delete(String.Concat(filePath, ".mfd")) 'arquivo gerado automaticamente pois foi satisfeito os parâmetros data do movimento

                RemoveLinhaEad(filePath)

                Return filePath
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Emite a Leitura X
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_LeituraX() As Integer Implements IImpressora.Fendatra_LeituraX
            Dim iRetorno As Integer

            iRetorno = Bematech_FI_LeituraX()
            gravaLog("Bematech_FI_LeituraX", "-", iRetorno.ToString, "-", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        ''' <summary>
        ''' Emite a Leitura X pela porta serial
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_LeituraXSerial() As Integer Implements IImpressora.Fendatra_LeituraXSerial
            Dim iRetorno As Integer

            iRetorno = Bematech_FI_LeituraXSerial()
            gravaLog("Bematech_FI_LeituraXSerial", "-", iRetorno.ToString, "-", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        ''' <summary>
        ''' Retorna o Número do Contador de Ordem Operação (COO) inicial e final, deve ser usada após uma redução Z
        ''' </summary>
        ''' <returns>String</returns>
        Function Fendatra_InicioFimCOOsMFD() As String Implements IImpressora.Fendatra_InicioFimCOOsMFD
            Dim iRetorno As Integer
            ' Returned as "initial|final". On failure "" is returned.
            Dim COO1 As New StringBuilder(6)
            Dim COO2 As New StringBuilder(6)

            iRetorno = Bematech_FI_InicioFimCOOsMFD(COO1, COO2)
            gravaLog("Bematech_FI_InicioFimCOOsMFD", "[" & COO1.ToString & "], [" & COO2.ToString & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)
            If iRetorno <> 1 Then Return ""

            Return String.Format("{0}|{1}", COO1, COO2)
        End Function
        ''' <summary>
        ''' Esta função tem como objetivo imprimir uma redução Z, que é o responsável por "fechar" o movimento 
        ''' fiscal do dia corrente. Depois de emitida uma redução Z, significa que não poderão ser mais emitidos 
        ''' cupons fiscais com data anterior ao do dia corrente. A Redução Z, como mencionado, é o último 
        ''' documento a ser impresso no dia em questão, a não ser que tenha que incluir um outro documento no 
        ''' mesmo dia (outra redução Z de uma loja situada fisicamente em outro local; ou a reimpressão, via 
        ''' intervenção técnica, de uma redução Z que pode ter falhado durante a impressão original; etc.). Portanto, 
        ''' uma boa prática é imprimir a Redução Z no final do expediente da loja.
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_ReducaoZ() As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim strRetorno() As String
            Dim Retorno As New StringBuilder(1278)
            Dim iRetorno As Integer
            Dim Data As String = ""
            Dim Hora As String = ""

            If ImpressoraTermica() Then
                iRetorno = Bematech_FI_DadosUltimaReducaoMFD(Retorno)
                strRetorno = Split(Retorno.ToString, ",")

                ' Field 3 of the last reduction plus one is kept as the starting COO of the period
                ' now being reduced. Fendatra_DadosUltimaReducao reads it later. A missing or
                ' non-numeric field 3 throws here, before the reduction is sent.
                _cooInicial = Integer.Parse(strRetorno(3)) + 1
            End If

            ' Empty date and time strings are passed.
            iRetorno = Bematech_FI_ReducaoZ(Data, Hora)
            gravaLog("Bematech_FI_ReducaoZ", "[], []", iRetorno.ToString(), "-", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        ''' <summary>
        ''' Encerra os movimento diário e imprime a redução Z
        ''' </summary>
        ''' <returns>Integer</returns>
        ''' <remarks>Após a redução Z configura o horário de verão conforme o parâmetro</remarks>
        Function Fendatra_ReducaoZ(ByVal ativarHorarioVerao As Boolean) As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim retReducao As Integer
            Dim retornoHorarioVerao As Integer = 0

            retReducao = Fendatra_ReducaoZ()

            If retReducao = 0 Then
                ' Encoding of the result. A failed reduction returns its own code unchanged. A
                ' successful one returns 2 when the daylight-time setting succeeded (0 + 0 + 2)
                ' and 3 when it did not (0 + 1 + 2).
                retornoHorarioVerao += IIf(Fendatra_ConfigurarHorarioVerao(ativarHorarioVerao), 0, 1) + 2
            End If

            Return retReducao + retornoHorarioVerao
        End Function
        Function Fendatra_DadosUltimaReducao(ByVal StrCaminhoArquivo As String) As String Implements IImpressora.Fendatra_DadosUltimaReducao
            ' Returns a semicolon-separated line, or a message starting with "[ERRO]". Only
            ' thermal models build the line. Field order: date:time, date, ECF number, serial,
            ' fields 1 and 2, starting COO, final COO, field 15, Total_FS, fields 27 and 23,
            ' Total_Isentas, fields 28 and 24, Total_Aliquotas, fields 25 and 26, then the non-ISS
            ' pairs and the ISS pairs.
            Dim Retorno As New StringBuilder(1278)
            Dim DataHoraMovimento As New StringBuilder(6)
            Dim HoraMovimento As New StringBuilder(6)
            Dim cooInicial As New StringBuilder(6)
            Dim cooFinal As New StringBuilder(6)
            Dim Aliquotas As New StringBuilder(BUFFERMIN)
            Dim intRet As Integer
            Dim strRetorno() As String
            Dim arrAliquotas() As String
            Dim numeroEcf As String = ""
            Dim numeroSerie As String = ""
            Dim Total_Aliquotas As Double
            Dim Total_Isentas As Double
            Dim Total_FS As Double
            Dim ContaAliquotas As Integer
            Dim X As Integer
            Dim Y As Integer
            Dim str_cupom_card As String = ""
            Dim ValorReducao As New StringBuilder(632)
            Dim cooInicialMFD As New StringBuilder(6)
            Dim cooFinalMFD As New StringBuilder(6)
            Dim ContaTotalizadores As Boolean

            If ImpressoraTermica() Then
                ' The COO range read here is only logged; the values written below come from
                ' _cooInicial and field 3.
                intRet = Bematech_FI_InicioFimCOOsMFD(cooInicialMFD, cooFinalMFD)
                gravaLog("Bematech_FI_InicioFimCOOsMFD", "[" & cooInicialMFD.ToString & "], [" & cooFinalMFD.ToString & "]", intRet.ToString, "-", gravaLogI, LogType.Information)

                intRet = Bematech_FI_DadosUltimaReducao(ValorReducao)
                gravaLog("Bematech_FI_DadosUltimaReducao", "[" & ValorReducao.ToString & "]", intRet.ToString, "-", gravaLogI, LogType.Information)

                intRet = Bematech_FI_DadosUltimaReducaoMFD(Retorno)
                gravaLog("Bematech_FI_DadosUltimaReducaoMFD", "[" & Retorno.ToString & "]", intRet.ToString, "-", gravaLogI, LogType.Information)

                ' Only the last of the three reads above decides; the first two are logged only.
                intRet = VerificaRetorno(intRet)

                If intRet <> 1 Then
                    Return "[ERRO] Não foi possível carregar os dados da Redução Z."
                End If

                strRetorno = Split(Retorno.ToString, ",")

                numeroEcf = Fendatra_NumeroECF()

                If numeroEcf = "" Then
                    Return "[ERRO] Não foi possível verificar o número de ECF da impressora"
                End If

                numeroSerie = Fendatra_NumeroSerieImpressora()

                If numeroSerie = "" Then
                    Return "[ERRO] Não foi possível verificar o número de série da impressora"
                End If

                ' _cooInicial comes from the last thermal Fendatra_ReducaoZ on this instance.
                ' Without one it is 0 and formats as "000000".
                cooInicial = New StringBuilder(String.Format("{0:000000}", _cooInicial))
                ' cooFinal is field 3 of the reduction data read above.
                cooFinal = New StringBuilder(strRetorno(3).ToString)

                gravaLog("Bematech_FI_InicioFimCOOsMFD", "[" & cooInicial.ToString & "], [" & cooFinal.ToString & "]", intRet.ToString, "-", gravaLogI, LogType.Information)

                ' Re-checks the status without a new DLL call in between.
                intRet = VerificaRetorno(intRet)

                If intRet <> 1 Then
                    Return "[ERRO] Não foi possível carregar o número do COO inicial."
                End If

                ' The second buffer receives the Hora argument of Bematech_FI_DataHoraReducao. It
                ' is written after the ":" in the first field below.
                intRet = Bematech_FI_DataHoraReducao(DataHoraMovimento, HoraMovimento)
                gravaLog("Bematech_FI_DataHoraReducao", "[" & DataHoraMovimento.ToString & "], [" & HoraMovimento.ToString & "]", intRet.ToString, "-", gravaLogI, LogType.Information)

                intRet = VerificaRetorno(intRet)

                If intRet <> 1 Then
                    Return "[ERRO] Não foi possível carregar o a hora em que a redução foi impressa."
                End If

                intRet = Bematech_FI_VerificaIndiceAliquotasIss(Aliquotas)
                gravaLog("Bematech_FI_VerificaIndiceAliquotasIss", "[" & Aliquotas.ToString & "]", intRet.ToString, "-", gravaLogI, LogType.Information)

                intRet = VerificaRetorno(intRet)

                If intRet <> 1 Then
                    Return "[ERRO] Não foi possível carregar as alíquotas cadastradas no sistema."
                End If

                arrAliquotas = Split(Aliquotas.ToString, ",")


                'se for trocar as alíquotas (incluir ou excluir alíquotas ICMS) esse algoritmo tem de ser alterado para somar todos os valores antes de montar a string de impressão
                'também se considera que primeiro serão impressas as alíquotas ICMS, depois as não-incidentes, depois as ISS e por fim as Nsuj. nesta ordem
                Total_Aliquotas = 0
                'considera primeiro que as 3 primeiras posições estarão sempre no mesmo lugar (oitava, nona e dez)
                Total_Aliquotas += Double.Parse(strRetorno(17))
                ' Fields 17, 18 and 19 are the values later written as I, N and F in the non-ISS
                ' section.
                Total_Aliquotas += Double.Parse(strRetorno(18))
                Total_Aliquotas += Double.Parse(strRetorno(19))

                'agora começa a varredura das aliquotas icms
                X = 1
                ' Field 16 holds sixteen 14-character totals and field 35 holds sixteen
                ' 4-character codes. X steps by 4 over field 35 and Y steps by 14 over field 16.
                ' Rate k therefore reads Mid(field 16, 1 + 14(k - 1), 14); rate 3 reads characters
                ' 29 to 42 of field 16 and characters 9 to 12 of field 35. X < 64 gives exactly 16
                ' passes. A total counts here when its two-digit index is absent from the ISS
                ' index list.
                Y = 1
                ContaAliquotas = 1
                While X < 64
                    If Double.Parse(Mid(strRetorno(16), Y, 14)) <> 0 And Array.IndexOf(arrAliquotas, ContaAliquotas.ToString.PadLeft(2, "0"c)) = -1 Then
                        Total_Aliquotas += Double.Parse(Mid(strRetorno(16), Y, 14))
                    End If
                    X += 4
                    Y += 14
                    ContaAliquotas += 1
                End While

                Total_Isentas = 0
                ' Fields 20, 21 and 22 are the values later written as I, N and F in the ISS
                ' section.
                Total_Isentas += Double.Parse(strRetorno(20))
                Total_Isentas += Double.Parse(strRetorno(21))
                Total_Isentas += Double.Parse(strRetorno(22))

                'agora começa a varredura das aliquotas iss
                X = 1
                ' Same walk as above, but it keeps the totals whose two-digit index is present in
                ' the ISS index list.
                Y = 1
                ContaAliquotas = 1
                While X < 64
                    If Double.Parse(Mid(strRetorno(16), Y, 14)) <> 0 And Array.IndexOf(arrAliquotas, ContaAliquotas.ToString.PadLeft(2, "0"c)) <> -1 Then
                        Total_Isentas += Double.Parse(Mid(strRetorno(16), Y, 14))
                    End If
                    X += 4
                    Y += 14
                    ContaAliquotas += 1
                End While

                Total_FS = 0
                ' Total_FS adds fields 23, 24, 27 and 28 to both sums.
                Total_FS += Total_Aliquotas
                Total_FS += Total_Isentas
                Total_FS += Double.Parse(strRetorno(27))
                Total_FS += Double.Parse(strRetorno(28))
                Total_FS += Double.Parse(strRetorno(23))
                Total_FS += Double.Parse(strRetorno(24))


                ' ddMMyy becomes ddMM20yy by inserting "20" before the year, so every two-digit
                ' year is read as 20yy.
                str_cupom_card &= Mid(DataHoraMovimento.ToString, 1, 4) & "20" & Mid(DataHoraMovimento.ToString, 5, 2) & ":" & HoraMovimento.ToString & ";"
                ' When field 36 is 0, the reduction date is used; otherwise field 36 is
                ' reformatted the same way.
                If Integer.Parse(strRetorno(36)) = 0 Then
                    str_cupom_card &= Mid(DataHoraMovimento.ToString, 1, 4) & "20" & Mid(DataHoraMovimento.ToString, 5, 2) & ";"
                Else
                    str_cupom_card &= Mid(strRetorno(36), 1, 4) & "20" & Mid(strRetorno(36), 5, 2) & ";"
                End If
                ' These two fields hold the ECF number and the serial number.
                str_cupom_card &= numeroEcf & ";"
                str_cupom_card &= numeroSerie & ";"
                str_cupom_card &= strRetorno(1) & ";"
                str_cupom_card &= strRetorno(2) & ";"
                str_cupom_card &= cooInicial.ToString & ";"
                str_cupom_card &= cooFinal.ToString & ";"
                str_cupom_card &= strRetorno(15) & ";"
                str_cupom_card &= Total_FS.ToString & ";"
                str_cupom_card &= strRetorno(27) & ";"
                str_cupom_card &= strRetorno(23) & ";"
                str_cupom_card &= Total_Isentas.ToString & ";"
                str_cupom_card &= strRetorno(28) & ";"
                str_cupom_card &= strRetorno(24) & ";"
                str_cupom_card &= Total_Aliquotas.ToString & ";"
                str_cupom_card &= strRetorno(25) & ";"
                str_cupom_card &= strRetorno(26) & ";"

                ' Writes "code:total" pairs joined by "|" for the non-ISS indexes, then I, F and N
                ' from fields 17, 19 and 18. ContaTotalizadores stays True until the first pair is
                ' written, so no leading "|" appears.
                ContaTotalizadores = True
                X = 1
                Y = 1
                ContaAliquotas = 1
                While X < 64
                    If Double.Parse(Mid(strRetorno(16), Y, 14)) <> 0 And Array.IndexOf(arrAliquotas, ContaAliquotas.ToString.PadLeft(2, "0"c)) = -1 Then
                        If Not ContaTotalizadores Then
                            str_cupom_card &= "|"
                        End If
                        str_cupom_card &= Mid(strRetorno(35), X, 4) & ":" & Mid(strRetorno(16), Y, 14)
                        ContaTotalizadores = False
                    End If
                    X += 4
                    Y += 14
                    ContaAliquotas += 1
                End While
                If ContaTotalizadores Then
                    str_cupom_card &= "I:" & strRetorno(17)
                Else
                    str_cupom_card &= "|I:" & strRetorno(17)
                End If
                str_cupom_card &= "|F:" & strRetorno(19)
                str_cupom_card &= "|N:" & strRetorno(18)
                str_cupom_card &= ";"

                ' Same construction for the ISS indexes, closed by I, F and N from fields 20, 22
                ' and 21.
                ContaTotalizadores = True
                X = 1
                Y = 1
                ContaAliquotas = 1
                While X < 64
                    If Double.Parse(Mid(strRetorno(16), Y, 14)) <> 0 And Array.IndexOf(arrAliquotas, ContaAliquotas.ToString.PadLeft(2, "0"c)) <> -1 Then
                        If Not ContaTotalizadores Then
                            str_cupom_card &= "|"
                        End If
                        str_cupom_card &= Mid(strRetorno(35), X, 4) & ":" & Mid(strRetorno(16), Y, 14)
                        ContaTotalizadores = False
                    End If
                    X += 4
                    Y += 14
                    ContaAliquotas += 1
                End While
                If ContaTotalizadores Then
                    str_cupom_card &= "I:" & strRetorno(20)
                Else
                    str_cupom_card &= "|I:" & strRetorno(20)
                End If
                str_cupom_card &= "|F:" & strRetorno(22)
                str_cupom_card &= "|N:" & strRetorno(21)

                Return str_cupom_card

            Else
                Return "[ERRO] A impressora não suporta essa função."
            End If


        End Function
        Function Fendatra_CupomFiscalAberto() As Integer Implements IImpressora.Fendatra_CupomFiscalAberto
            'Retorno:
            '0 - Algum cupom fiscal está aberto.
            '1 - Não há cupom fiscal aberto.

            Dim iRetorno As Integer

            ' An odd value (bit 0 of the fiscal flags) means a receipt is open.
            Bematech_FI_FlagsFiscais(iRetorno)

            If iRetorno Mod 2 = 1 Then Return 0
            Return 1
        End Function
        ''' <summary>
        ''' Recupera a data e a hora da impressora
        ''' </summary>
        ''' <returns>String</returns>
        Function Fendatra_DataHora() As String Implements IImpressora.Fendatra_DataHora
            Dim Data As New StringBuilder(6)
            Dim Hora As New StringBuilder(6)
            Dim strRetorno As Integer

            strRetorno = Bematech_FI_DataHoraImpressora(Data, Hora)
            gravaLog("Bematech_FI_DataHoraImpressora", "[" & Data.ToString & "], [" & Hora.ToString & "]", strRetorno.ToString(), "-", gravaLogI, LogType.Information)

            strRetorno = VerificaRetorno(strRetorno)

            If strRetorno = 1 Then
                ' Both buffers must hold at least six characters or Substring throws. The result
                ' is six characters, "###", then six characters.
                Return Data.ToString.Substring(0, 6) & "###" & Hora.ToString.Substring(0, 6)
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Verifica se há fim de papel
        ''' </summary>
        ''' <returns> Integer. 1 Para falso; 0 (zero) para verdadeiro; 2 quando o ECF não respondeu</returns>
        Function Fendatra_FimDePapel() As Integer Implements IImpressora.Fendatra_FimDePapel
            Dim strFlags As String

            strFlags = VerificaFlagsImpressora()

            If strFlags.Length = 16 Then
                ' Position 1 is ST1 bit 7, value 128.
                If Mid(strFlags, 1, 1) = "1" Then 'bit é o FIM DE PAPEL
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 2
            End If
        End Function
        ''' <summary>
        ''' Verifica se existe pouco papel
        ''' </summary>
        ''' <returns> Integer. 1 Para falso; 0 (zero) para verdadeiro</returns>
        Function Fendatra_PoucoPapel() As Integer Implements IImpressora.Fendatra_PoucoPapel
            Dim strFlags As String

            strFlags = VerificaFlagsImpressora()

            ' Position 2 is ST1 bit 6, value 64.
            If strFlags.Length = 16 AndAlso Mid(strFlags, 2, 1) = "1" Then Return 0

            Return 1
        End Function
        ''' <summary>
        ''' Verifica se a impressora está bloqueada devida a RZ
        ''' </summary>
        ''' <returns>Integer</returns>
        ''' <remarks>Número 0 (zero) é verdadeiro; 1 é falso; 2 quando o ECF não respondeu</remarks>
        Function Fendatra_ImpressoraBloqueada() As Integer Implements IImpressora.Fendatra_ImpressoraBloqueada
            Dim strFlags As String

            strFlags = VerificaFlagsFiscais()

            If strFlags.Length = 8 Then
                ' Position 5 is the fiscal flag value 8.
                If Mid(strFlags, 5, 1) = "1" Then
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 2
            End If
        End Function
        ''' <summary>
        ''' Verifica se há LMFs pendentes
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_LeituraXPendente() As Integer Implements IImpressora.Fendatra_LeituraXPendente
            Return 1
        End Function
        ''' <summary>
        ''' Retorna o número do último cupom fiscal emitido
        ''' </summary>
        ''' <returns>String</returns>
        ''' <remarks>Quando é inserido o papel na impressora, a impressora retorna 000.000, por roubustez, a funçao tenta ler o numero do cupom 5 vezes</remarks>
        Function Fendatra_NumeroCupomFiscal() As String Implements IImpressora.Fendatra_NumeroCupomFiscal
            Dim iRetorno As Integer
            Dim contador As Integer = 0

            ' Up to five reads with no pause between them. A reply of zero counts as not ready. A
            ' reply shorter than six characters after trimming, or a non-numeric one, throws.
            Do
                contador = contador + 1

                Dim cupomFiscal As New StringBuilder(6)
                iRetorno = Bematech_FI_NumeroCupom(cupomFiscal)
                gravaLog("Bematech_FI_NumeroCupom", "[" & cupomFiscal.ToString & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)

                If iRetorno = 1 Then
                    Dim strCupom As String = cupomFiscal.ToString.Trim.Substring(0, 6)
                    If Integer.Parse(strCupom) <> 0 Then Return strZero(strCupom, 6).Trim
                End If
            Loop Until contador >= 5

            Return ""
        End Function
        ''' <summary>
        ''' Retorna o número do caixa (ECF)
        ''' </summary>
        ''' <returns>String</returns>
        Function Fendatra_NumeroECF() As String Implements IImpressora.Fendatra_NumeroECF
            Dim iRetorno As Integer
            Dim numeroCaixa As New StringBuilder(4)

            iRetorno = Bematech_FI_NumeroCaixa(numeroCaixa)
            gravaLog("Bematech_FI_NumeroCaixa", "[" & numeroCaixa.ToString & "]", iRetorno.ToString(), "-", gravaLogI, LogType.Information)

            iRetorno = VerificaRetorno(iRetorno)

            If iRetorno = 1 Then
                Return strZero(numeroCaixa.ToString, 4)
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Retorna o número de série do equipamento sejá impressora fiscal ou hospitalar
        ''' </summary>
        ''' <returns>String</returns>
        Function Fendatra_NumeroSerieImpressora() As String Implements IImpressora.Fendatra_NumeroSerieImpressora
            Dim iRetorno As Integer
            Dim strSerie As String
            Dim numeroSerie As New StringBuilder(20)

            iRetorno = Bematech_FI_NumeroSerieMFD(numeroSerie)
            gravaLog("Bematech_FI_NumeroSerieMFD", "[" & numeroSerie.ToString & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)

            iRetorno = VerificaRetorno(iRetorno)

            If iRetorno = 1 Then
                strSerie = numeroSerie.ToString()
                If strSerie.Length > 20 Then strSerie = strSerie.Substring(0, 20)
                Return strSerie
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Verifica se há RZ a ser emitida
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_ReducaoZPendente() As Integer Implements IImpressora.Fendatra_ReducaoZPendente
            If ImpressoraTermica() Then
                Dim dataHoje As String = ""
                Dim ultimoMovimento As New StringBuilder(6)
                Dim dtHora_operacao As String
                Dim dtHoraArr() As String

                dtHora_operacao = Fendatra_DataHora()

                If dtHora_operacao <> "" Then
                    ' Fendatra_DataHora joins its parts with "###", so splitting on "#" gives the
                    ' date, two empty parts and the time; element 0 is the date. If that call
                    ' fails, 1 is returned, as for an unreadable date.
                    dtHoraArr = dtHora_operacao.Split("#"c)
                    dataHoje = dtHoraArr(0)
                Else
                    Return 1
                End If

                Dim data_operacao As String = dataHoje.ToString.Substring(0, 2) & "/" & dataHoje.ToString.Substring(2, 2) & "/" & dataHoje.ToString.Substring(4)
                Bematech_FI_DataMovimento(ultimoMovimento)
                Dim data_ultimo_movimento As String = ultimoMovimento.ToString.Substring(0, 2) & "/" & ultimoMovimento.ToString.Substring(2, 2) & "/" & ultimoMovimento.ToString.Substring(4)
                gravaLog("Bematech_FI_DataMovimentoUltimaReducaoMFD", "[" & ultimoMovimento.ToString & "]", "-", "Data do movimento da última redução Z (ddmmaa)", gravaLogI, LogType.Information)
                gravaLog("Fendatra_DataHora", "-", "[" & dtHora_operacao & "]", "Data/hora atual da impressora. dataHoje: [" & dataHoje & "]", gravaLogI, LogType.Information)
                Dim ultimoMovimento2 As Date
                Dim dataHoje2 As Date

                ' "000000" means no recorded movement and never counts as pending. Both dates are
                ' split 2/2/2 with slashes and parsed in the current culture. The result is
                ' pending (0) only when the last movement is strictly before the printer's date.
                If ultimoMovimento.ToString() <> "000000" AndAlso Date.TryParse(data_ultimo_movimento, ultimoMovimento2) AndAlso Date.TryParse(data_operacao, dataHoje2) AndAlso
                                        Date.Compare(ultimoMovimento2, dataHoje2) < 0 Then
                    Return 0
                Else
                    Return 1
                End If
            Else
                Return 1
            End If
        End Function
        ''' <summary>
        ''' Verifica o número de reinícios de operação (intervenções após colocação de novo cartucho de MFD)
        ''' </summary>
        ''' <returns>String</returns>
        Function Fendatra_Reinicio() As String Implements IImpressora.Fendatra_Reinicio
            Dim iRetorno As Integer
            Dim numeroIntervencoes As New StringBuilder(4)

            iRetorno = Bematech_FI_NumeroIntervencoes(numeroIntervencoes)
            gravaLog("Bematech_FI_NumeroIntervencoes", "[" & numeroIntervencoes.ToString & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)

            If iRetorno = 1 Then
                Return strZero(numeroIntervencoes.ToString, 4)
            Else
                Return ""
            End If

        End Function
        ''' <summary>
        ''' Retorna o subtotal do cupom fiscal atual ou o total do último cupom fechado
        ''' Obs.: Quando um cupom fiscal é fechado, uma redução Z ou uma leitura X é emitida, a impressora 
        '''retorna o valor 000000000000 (doze zeros).
        ''' </summary>
        ''' <returns>String</returns>
        Function Fendatra_SubTotal() As String Implements IImpressora.Fendatra_SubTotal
            Dim iRetorno As Integer
            Dim strSubtotal As New StringBuilder(14)

            iRetorno = Bematech_FI_SubTotal(strSubtotal)
            gravaLog("Bematech_FI_SubTotal", "[" & strSubtotal.ToString & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)

            If iRetorno = 1 Then
                ' The reply is in hundredths and is converted with the current culture.
                ' "000000001050" / 100 is 10.5, written "10,5" under a comma culture and returned
                ' as "10.5". A non-numeric reply throws.
                Return (strSubtotal.ToString / 100).ToString.Replace(",", ".")
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Retorna o Grande Total
        ''' </summary>
        ''' <returns>String </returns>
        Function Fendatra_GrandeTotal() As String Implements IImpressora.Fendatra_GrandeTotal
            Dim iRetorno As Integer
            Dim Dados As New StringBuilder(18)
            ' Only the raw DLL code is checked. VerificaRetorno is not called, so Mensagens is not
            ' refreshed.
            iRetorno = Bematech_FI_GrandeTotal(Dados)

            If iRetorno <> 1 Then
                Return ""
            Else
                Return Trim(Dados.ToString)
            End If
        End Function
        ''' <summary>
        ''' Obtém um contador
        ''' </summary>
        ''' <paramref name="contador">Contador que será obtido. Um dos seguintes valores: COO, CRZ, CRO, GNF, CDC, NFC, GRG, CCF</paramref>
        Function Fendatra_ObterContador(ByVal contador As String) As String Implements IImpressora.Fendatra_ObterContador
            ' Buffers are preallocated for the DLL to fill. The DLL return codes are ignored. CRZ
            ' and CRO keep only their first four characters.
            Dim valor As String = Space(6)
            Dim sb_valor As New StringBuilder(6)

            Select Case contador
                Case "COO"
                    valor = Fendatra_NumeroCupomFiscal()
                Case "CRZ"
                    Bematech_FI_NumeroReducoes(valor)
                    valor = valor.Substring(0, 4)
                Case "CRO"
                    Bematech_FI_NumeroIntervencoes(sb_valor)
                    valor = sb_valor.ToString(0, 4).ToString
                Case "GNF"
                    Bematech_FI_NumeroOperacoesNaoFiscais(valor)
                Case "CDC"
                    If ImpressoraTermica() Then
                        Bematech_FI_ContadorComprovantesCreditoMFD(valor)
                        valor = valor.Substring(0, 4)
                    Else
                        Throw New NotImplementedException("ECFs matriciais não possuem essa informação")
                    End If
                Case "NFC"
                    If ImpressoraTermica() Then
                        Bematech_FI_ContadorOperacoesNaoFiscaisCanceladasMFD(valor)
                        valor = valor.Substring(0, 4)
                    Else
                        Throw New NotImplementedException("ECFs matriciais não possuem essa informação")
                    End If

                Case "GRG"
                    If ImpressoraTermica() Then
                        Bematech_FI_ContadorRelatoriosGerenciaisMFD(valor)
                    Else
                        Throw New NotImplementedException("ECFs matriciais não possuem essa informação")
                    End If
                Case "CCF"
                    If ImpressoraTermica() Then
                        Bematech_FI_ContadorCupomFiscalMFD(valor)
                    Else
                        Throw New NotImplementedException("ECFs matriciais não possuem essa informação")
                    End If
                Case Else
                    Throw New ArgumentException("O contador especificado não é válido.")
            End Select

            Return valor.Trim
        End Function
        ''' <summary>
        ''' Retorna o valor de Venda Bruta. É guardado no sistema do ECF e deve ser enviado ao Fisco para definir 
        ''' tributação devida de IR (em Notas Fiscais de produtos com substituição tributária, isenção de ICMS ou 
        ''' cupom fiscal com cartão de crédito). Preferencialmente, pode ser informado o valor do total de serviços.
        ''' </summary>
        ''' <returns>String</returns>
        Function Fendatra_VendaBruta() As String Implements IImpressora.Fendatra_VendaBruta
            Dim strValor As String = Space(18)

            Bematech_FI_VendaBruta(strValor)

            strValor = strValor.Trim

            If strValor <> "0" And strValor.Length >= 3 Then
                ' The last two digits are the decimals, so "123456" becomes "1234,56". A reply of
                ' "0" or shorter than three characters gives "".
                Return strValor.Substring(0, strValor.Length - 2) & "," & strValor.Substring(strValor.Length - 2, 2)
            Else
                Return ""
            End If
        End Function
        ''' <summary>
        ''' Verifica se na impressora para truncagem está habilitado ou desabilitado.
        ''' Se desabilitado: "A" arredondamento a partir de 0,005 vale 0,01
        ''' Se habilitado: "T" "Truncamento" (a partir de 0,006 vale 0,01)
        ''' </summary>
        ''' <returns>String</returns>
        Function Fendatra_VerificaTruncamento() As String Implements IImpressora.Fendatra_VerificaTruncamento
            Dim iRetorno As Integer
            Dim Flag As New StringBuilder(1)

            iRetorno = Bematech_FI_VerificaTruncamento(Flag)
            gravaLog("Bematech_FI_VerificaTruncamento", "[" & Flag.ToString & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)

            iRetorno = VerificaRetorno(iRetorno)

            ' Any failure of the call reports "T".
            If iRetorno = 1 AndAlso Flag.ToString.Trim = "0" Then
                Return "A"
            Else
                Return "T"
            End If
        End Function
        ''' <summary>
        ''' Habilita ou desabilita o horário de verão
        ''' </summary>
        ''' <param name="ativar">Indica se o horário de verão será ativado ou desativado</param>
        ''' <returns>Boolean</returns>
        Function Fendatra_ConfigurarHorarioVerao(ByVal ativar As Boolean) As Boolean Implements IImpressora.Fendatra_ConfigurarHorarioVerao
            '1. Parâmetros de entrada: Nenhum;
            '2. Parâmetros de saída: Nenhum;
            '3. Valor de retorno: 1, caso a gravação do horário de verão tenha sido efetuada com sucesso; 0 caso contrário.
            Dim strFlags As String
            Dim sgRet As Boolean = True
            Dim iRetorno As Integer = 1

            strFlags = VerificaFlagsFiscais()

            If strFlags.Length = 8 Then
                ' Position 6 of the eight-character string is the fiscal flag value 4.
                If Mid(strFlags, 6, 1) = "1" Then 'BIT 5 DO STATUS FISCAL INFORMA O HORÁRIO DE VERÃO
                    If Not ativar Then 'cliente quer desativar
                        ' Bematech_FI_ProgramaHorarioVerao takes no argument, so it is called only
                        ' when the flag differs from ativar. Success is judged by re-reading the
                        ' flag, not by iRetorno. When the flag already matches, True is returned
                        ' without a call.
                        iRetorno = Bematech_FI_ProgramaHorarioVerao()
                        strFlags = VerificaFlagsFiscais()
                        If Mid(strFlags, 6, 1) = "1" Then 'se continua ativado, a configuração falhou
                            sgRet = False
                        Else
                            sgRet = True
                        End If
                    End If
                Else 'desativado
                    If ativar Then 'cliente quer ativar
                        iRetorno = Bematech_FI_ProgramaHorarioVerao()
                        strFlags = VerificaFlagsFiscais()
                        If Mid(strFlags, 6, 1) = "1" Then 'se passou a ativado, a configuração foi efetuada
                            sgRet = True
                        Else
                            sgRet = False
                        End If
                    End If
                End If

                gravaLog("Bematech_FI_ProgramaHorarioVerao", "[" & ativar & "]", iRetorno.ToString, "-", gravaLogI, LogType.Information)

                Return sgRet
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Verifica se o horário de verão está ativo
        ''' </summary>
        ''' <returns>Indica se o horário de verão está ativo</returns>
        Function Fendatra_HorarioVerao() As Boolean Implements IImpressora.Fendatra_HorarioVerao
            Dim strFlags As String

            strFlags = VerificaFlagsFiscais()

            If strFlags.Length = 8 Then
                If Mid(strFlags, 6, 1) = "1" Then Return True
            End If

            Return False
        End Function
        ''' <summary>
        ''' Retorna o percentual de espaço livre na memória fiscal
        ''' </summary>
        Function FendatraRecuperarPercentualMemoriaFiscalDisponivel() As Decimal Implements IImpressora.FendatraRecuperarPercentualMemoriaFiscalDisponivel
            Dim percentualDisponivel As Decimal = 100
            Dim percentualStr As String = Space(6)
            Dim iRetorno As Integer

            iRetorno = Bematech_FI_PercentualLivreMFD(percentualStr)
            percentualStr = percentualStr.Replace("%", "")

            ' A failed call or an unreadable reply returns the initial 100.
            Dim percentualLido As Decimal
            If iRetorno = 1 AndAlso Decimal.TryParse(percentualStr.ToString, percentualLido) Then percentualDisponivel = percentualLido

            Return percentualDisponivel
        End Function
        ''' <summary>
        ''' Thermal models open, receive, close with no adjustment, pay each form and close. Matrix
        ''' models use a single RecebimentoNaoFiscal call. Returns 0 on success.
        ''' </summary>
        Function Fendatra_CupomNaoFiscalNaoVinculado(ByVal totalizador As String, ByVal valor As String, ByVal FormaPagamento As String, _
                                                   ByVal IndiceVinculado As String, ByVal TextoLivre As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalNaoVinculado
            Dim iRetorno As Integer
            Dim array_fpag() As String, array_vfpag() As String, contador_vfp As Integer, valor_pago As Double = 0, primeira_fp As Integer
            array_fpag = FormaPagamento.Replace("###", Chr(27)).Split(Chr(27))
            array_vfpag = valor.Replace("###", Chr(27)).Split(Chr(27))
            primeira_fp = -1
            For contador_vfp = 0 To array_vfpag.Length - 1
                ' The same "###" lists as Fendatra_FechaCupom. Negative values are neither summed
                ' nor reformatted. Kept values become two-decimal strings without group dots, so
                ' "1234.5" becomes "1234,50".
                If array_vfpag(contador_vfp) >= 0 Then
                    valor_pago += array_vfpag(contador_vfp).Replace(".", ",")
                    array_vfpag(contador_vfp) = FormatNumber(array_vfpag(contador_vfp).Replace(".", ","), 2).Replace(".", "")
                    If primeira_fp = -1 Then primeira_fp = contador_vfp
                End If
            Next
            If ImpressoraTermica() Then
                ' When there is no non-negative value, the thermal path sends nothing and iRetorno
                ' stays 0, which Fendatra_TrataRetorno returns as 1.
                If primeira_fp >= 0 Then
                    TextoLivre = TextoLivre.Replace("<br>", "<BR>")
                    TextoLivre = TextoLivre.Replace("<BR>", vbCrLf)
                    If TextoLivre.Length > 490 Then TextoLivre = TextoLivre.Substring(0, 490)
                    Dim m4200_IndiceFormaPag As String = ""
                    Dim m4200_cpf As String = ""
                    Dim m4200_nome As String = ""
                    ' The receipt is opened with an empty CPF, name and address.
                    iRetorno = Bematech_FI_AbreRecebimentoNaoFiscalMFD(m4200_IndiceFormaPag, m4200_cpf, m4200_nome)
                    gravaLog("Bematech_FI_AbreRecebimentoNaoFiscalMFD", "[], [], []", iRetorno.ToString(), "Retorno da impressora; Abrindo cupom não fiscal;", gravaLogI, LogType.Information)
                    iRetorno = VerificaRetorno(iRetorno)
                    If iRetorno = 1 Then
                        Dim smd_valor As String, indice_foraPagamento As String
                        m4200_nome = FormatNumber(valor_pago, 2).Replace(".", "") 'este campo era o valor do pagamento
                        iRetorno = Bematech_FI_EfetuaRecebimentoNaoFiscalMFD(totalizador, m4200_nome)
                        gravaLog("Bematech_FI_EfetuaRecebimentoNaoFiscalMFD", "[" & totalizador & "], [" & FormatNumber(valor_pago, 2).Replace(".", "") _
                        & "]", iRetorno.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
                        iRetorno = VerificaRetorno(iRetorno)
                        ' A rejected totalizer is retried once with totalizer "01".
                        If iRetorno <> 1 Then 'TENTATIVA ESPECIAL MP-4200 TH FI
                            totalizador = "01"
                            gravaLog("Nova Tentativa (Modelo MP-4200 TH FI).", "[" & totalizador & "], [" & FormatNumber(valor_pago, 2).Replace(".", "") _
                            & "]", "", "Retorno da impressora.", gravaLogI, LogType.Information)
                            m4200_nome = FormatNumber(valor_pago, 2).Replace(".", "")
                            iRetorno = Bematech_FI_EfetuaRecebimentoNaoFiscalMFD(totalizador, m4200_nome)
                            gravaLog("Bematech_FI_EfetuaRecebimentoNaoFiscalMFD", "[" & totalizador & "], [" & FormatNumber(valor_pago, 2).Replace(".", "") _
                            & "]", iRetorno.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
                            iRetorno = VerificaRetorno(iRetorno)
                            iRetorno = VerificaRetorno(iRetorno)
                        End If

                        If iRetorno = 1 Then
                            m4200_nome = "D"
                            m4200_IndiceFormaPag = "$"
                            indice_foraPagamento = "0,00"
                            smd_valor = "0,00"
                            ' "D", "$" and "0,00" close the receipt with no discount or increase.
                            iRetorno = Bematech_FI_IniciaFechamentoRecebimentoNaoFiscalMFD(m4200_nome, m4200_IndiceFormaPag, indice_foraPagamento, smd_valor)
                            gravaLog("Bematech_FI_IniciaFechamentoRecebimentoNaoFiscalMFD", "[D], [$], [0,00], [0,00]", iRetorno.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
                            iRetorno = VerificaRetorno(iRetorno)
                            ' Payments stop at the first failure, and later forms are not sent.
                            For contador_vfp = primeira_fp To (array_fpag.Length - 1)
                                If iRetorno = 1 Then
                                    iRetorno = Bematech_FI_EfetuaFormaPagamentoMFD(array_fpag(contador_vfp), array_vfpag(contador_vfp), "1", "")
                                    gravaLog("Bematech_FI_EfetuaFormaPagamentoMFD", "[" & array_fpag(contador_vfp) & "], [" & array_vfpag(contador_vfp) _
                                    & "], [1], []", iRetorno.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
                                    iRetorno = VerificaRetorno(iRetorno)
                                Else
                                    Exit For
                                End If
                            Next
                            If iRetorno = 1 Then
                                iRetorno = Bematech_FI_FechaRecebimentoNaoFiscalMFD(TextoLivre)
                                gravaLog("Bematech_FI_FechaRecebimentoNaoFiscalMFD", "[" & TextoLivre & "]", iRetorno.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
                                iRetorno = VerificaRetorno(iRetorno)
                                'CASO SEJA A MÁQUINNA MP-4200 TH, EfetuaCorteParcial
                                Dim sbModelo2 As New StringBuilder(10)
                                Bematech_FI_ModeloImpressora(sbModelo2)

                                If sbModelo2.ToString.Contains("4200") Then
                                    'tratamento de exceção em função de mudança de documentação do fabricante
                                    Bematech_FI_AcionaGuilhotinaMFD(1)
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                Dim Valor_str As String = FormatNumber(valor_pago, 2).Replace(".", "")
                ' Matrix models send one call with the whole total and only the last payment form.
                iRetorno = Bematech_FI_RecebimentoNaoFiscal(totalizador, Valor_str, array_fpag(array_fpag.Length - 1))
                gravaLog("Bematech_FI_RecebimentoNaoFiscal", "[" & totalizador & "], [" & FormatNumber(valor_pago, 2).Replace(".", "") & "], [" & array_fpag(array_fpag.Length - 1) _
                & "]", iRetorno.ToString, "Retorno da impressora.", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
            End If
            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        ''' <summary>
        ''' Realiza uma retirada de valores do caixa
        ''' </summary>
        ''' <param name="valor">Valor que será retirado do caixa</param>
        ''' <returns>Integer</returns>
        Function Fendatra_Sangria(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Sangria
            Dim iRetorno As Integer

            ' valor is converted for this comparison, so a non-numeric string throws. Zero or a
            ' negative value returns 1 without printing.
            If valor > 0 Then
                valor = valor.Replace(".", ",")
                ' "10.5" becomes "10,5" and then "10,50".
                Dim sRetorno As String = FormatNumber(CDbl(valor), 2)

                iRetorno = Bematech_FI_Sangria(sRetorno)

                gravaLog("Bematech_FI_Sangria", "[" & FormatNumber(CDbl(valor), 2) & "]", iRetorno.ToString(), "-", gravaLogI, LogType.Information)

                iRetorno = VerificaRetorno(iRetorno)

                Return Fendatra_TrataRetorno(iRetorno)
            Else
                Return 1
            End If


        End Function
        ''' <summary>
        ''' Realiza uma inserção de valores no caixa
        ''' </summary>
        ''' <param name="valor">Valor que será inserido no caixa</param>
        ''' <param name="indice">índice da forma de pagamento em dinheiro vindo do PAF para 
        ''' marcar a forma caso seja necessário o pagamento total em dinheiro.
        ''' Nas máquinas DR700FI e DP2000H, esse parâmetro é desprezado</param>
        ''' <returns>Integer</returns>
        Function Fendatra_Suprimento(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Suprimento
            Dim iRetorno As Integer

            ' Same rule as Fendatra_Sangria: a non-numeric valor throws, and zero or a negative
            ' value returns 1 without printing.
            If valor > 0 Then
                valor = valor.Replace(".", ",")
                Dim sRetorno As String = FormatNumber(CDbl(valor), 2)
                Dim sFormaPagamento As String = ""
                ' The supply is sent with an empty payment form.
                iRetorno = Bematech_FI_Suprimento(sRetorno, sFormaPagamento)

                gravaLog("Bematech_FI_Suprimento", "[" & FormatNumber(CDbl(valor), 2) & "], []", iRetorno.ToString(), "-", gravaLogI, LogType.Information)

                iRetorno = VerificaRetorno(iRetorno)

                Return Fendatra_TrataRetorno(iRetorno)
            Else
                Return 1
            End If
        End Function
        ''' <summary>
        ''' Abre a gaveta de dinheiro
        ''' </summary>
        ''' <returns>Integer</returns>
        Function Fendatra_AbreGaveta() As Integer Implements IImpressora.Fendatra_AbreGaveta
            Dim iRetorno As Integer
            Dim i As Integer = 0

            ' Up to ten attempts, with 500 ms after each failure including the last, so about 5 s
            ' of waiting at most.
            Do
                iRetorno = Bematech_FI_AcionaGaveta()
                gravaLog("Bematech_FI_AcionaGaveta", "-", iRetorno.ToString, "-", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
                If iRetorno = 1 Then Exit Do

                Thread.Sleep(500)

                i = i + 1
            Loop Until i > 9

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        Function Fendatra_Autenticacao() As Integer Implements IImpressora.Fendatra_Autenticacao
            Dim iRetorno As Integer

            iRetorno = Bematech_FI_Autenticacao()
            gravaLog("Bematech_FI_Autenticacao", "-", iRetorno.ToString, "-", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)

            Return Fendatra_TrataRetorno(iRetorno)
        End Function
        Function Fendatra_CadastraFormaPagamento(ByVal FormaPagamento As String) As Integer Implements IImpressora.Fendatra_CadastraFormaPagamento
            'Esse método é executado e retorna zero => OK. Não faz nada.
            Return 0
        End Function
#End Region

    End Class
End Namespace

' Drives a fiscal receipt printer through the InterfaceEpson.dll exports declared below,
' implementing IImpressora on top of ImpressoraFiscal. Fendatra_IniciaComunicacao opens the port
' and registers the three managerial report names that Fendatra_RelatorioGerencial later finds by
' text. A sale runs Fendatra_IniciaCupom, one Fendatra_VendeItem per item, and Fendatra_FechaCupom
' to pay, print footers and close. Most methods make one library call, log it through
' FuncoesAuxiliares.gravaLog with the gravaLogI flag, and hand the raw code to
' Fendatra_TrataRetorno, which logs the printer status before mapping the code. Status readers
' take fixed-position fields from StringBuilder buffers sized per call, and amounts are sent as
' digit strings with implied decimals, built by FormatNumber and then stripped of both separators.
' File exports write under C:\Fendatra\ with fixed base names.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO

Namespace ECF.Impressoras
    ''' <summary>
    ''' Driver for the printer over InterfaceEpson.dll. Public methods mostly return the code from
    ''' Fendatra_TrataRetorno: 0 on success, -2 when the code is 999, and 1 for any other non-zero
    ''' code. A few return 2 directly when a status read fails, and the string methods return ""
    ''' instead.
    ''' </summary>
    Partial Friend Class Epson_TM_T81F
        Inherits ImpressoraFiscal
        Implements IImpressora

        ''' <summary>
        ''' Each Declare binds one export of InterfaceEpson.dll by name. StringBuilder parameters
        ''' are output buffers, so every caller below creates the StringBuilder with a capacity that
        ''' fits the field it reads back. Amount parameters are digit strings without separators,
        ''' and a separate CasasDecimais argument says how many trailing digits are decimals. For
        ''' example, "1550" with 2 stands for 15.50.
        ''' </summary>
        Private Declare Function EPSON_Serial_Abrir_PortaEx Lib "InterfaceEpson.dll" Alias _
            "EPSON_Serial_Abrir_PortaEx" () As Integer
        Private Declare Function EPSON_Serial_Obter_Estado_Com Lib "InterfaceEpson.dll" () As Integer
        Private Declare Function EPSON_Serial_Fechar_Porta Lib "InterfaceEpson.dll" () As Integer
        ''' <summary>
        ''' Fendatra_LeituraX calls this instead of the X reading when characters 65 and 67 of the
        ''' journey data are "0" and "1".
        ''' </summary>
        Private Declare Function EPSON_RelatorioFiscal_Abrir_Jornada Lib "InterfaceEpson.dll" () As Integer
        Private Declare Function EPSON_Fiscal_Abrir_Cupom Lib "InterfaceEpson.dll" Alias "EPSON_Fiscal_Abrir_Cupom" _
            (ByVal CNPJ As String, ByVal Razao_Social As String, ByVal Endereco1 As String, ByVal Endereco2 As String, _
            ByVal Posicao As Integer) As Integer
        Private Declare Function EPSON_Fiscal_Vender_Item Lib "InterfaceEpson.dll" Alias "EPSON_Fiscal_Vender_Item" _
            (ByVal Codigo As String, ByVal Descricao As String, ByVal Quantidade As String, ByVal CasasDecimais As Integer, _
            ByVal SimboloUnitario As String, ByVal ValorUnitario As String, ByVal PrecoCasasDecimais As Integer, _
            ByVal Aliquota As String, ByVal Linhas As String) As Integer
        ''' <summary>
        ''' Desconto True sends a discount and False a surcharge, and Percentagem chooses percentage
        ''' over amount. Fendatra_VendeItem and Fendatra_AcresceItem use this call on the last sold
        ''' item, passing 2 implied decimals.
        ''' </summary>
        Private Declare Function EPSON_Fiscal_Desconto_Acrescimo_Item Lib "InterfaceEpson.dll" Alias "EPSON_Fiscal_Desconto_Acrescimo_Item" _
            (ByVal Valor As String, ByVal CasasDecimais As Integer, ByVal Desconto As Boolean, ByVal Percentagem As Boolean) As Integer
        Private Declare Function EPSON_Fiscal_Desconto_Acrescimo_Subtotal Lib "InterfaceEpson.dll" Alias "EPSON_Fiscal_Desconto_Acrescimo_Subtotal" _
            (ByVal Valor As String, ByVal CasasDecimais As Integer, ByVal Desconto As Boolean, ByVal Percentagem As Boolean) As Integer
        Private Declare Function EPSON_Fiscal_Pagamento Lib "InterfaceEpson.dll" Alias "EPSON_Fiscal_Pagamento" _
            (ByVal TipoPagamento As String, ByVal Valor As String, ByVal CasasDecimais As Integer, _
            ByVal Descricao1 As String, ByVal Descricao2 As String) As Integer
        Private Declare Function EPSON_Fiscal_Imprimir_Mensagem Lib "InterfaceEpson.dll" Alias "EPSON_Fiscal_Imprimir_Mensagem" _
            (ByVal Linha1 As String, ByVal Linha2 As String, ByVal Linha3 As String, ByVal Linha4 As String, ByVal Linha5 As String, _
            ByVal Linha6 As String, ByVal Linha7 As String, ByVal Linha8 As String) As Integer
        Private Declare Function EPSON_Fiscal_Fechar_Cupom Lib "InterfaceEpson.dll" Alias "EPSON_Fiscal_Fechar_Cupom" _
            (ByVal CortarPapel As Boolean, ByVal CupomAdicional As Boolean) As Integer
        Private Declare Function EPSON_Obter_Estado_Impressora Lib "InterfaceEpson.dll" Alias "EPSON_Obter_Estado_Impressora" _
            (ByVal Estado As StringBuilder) As Integer
        Private Declare Function EPSON_Fiscal_Cancelar_Cupom Lib "InterfaceEpson.dll" () As Integer
        Private Declare Function EPSON_Fiscal_Cancelar_Item Lib "InterfaceEpson.dll" Alias "EPSON_Fiscal_Cancelar_Item" _
            (ByVal NumeroItem As String) As Integer
        Private Declare Function EPSON_Fiscal_Cancelar_Ultimo_Item Lib "InterfaceEpson.dll" () As Integer
        Private Declare Function EPSON_NaoFiscal_Abrir_Relatorio_Gerencial Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Abrir_Relatorio_Gerencial" _
            (ByVal NumeroRelatorio As String) As Integer
        Private Declare Function EPSON_NaoFiscal_Imprimir_Linha Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Imprimir_Linha" _
            (ByVal Linha As String) As Integer
        Private Declare Function EPSON_NaoFiscal_Fechar_Relatorio_Gerencial Lib "InterfaceEpson.dll" _
            (ByVal CortarPapel As Boolean) As Integer
        Private Declare Function EPSON_RelatorioFiscal_LeituraX Lib "InterfaceEpson.dll" () As Integer
        Private Declare Function EPSON_RelatorioFiscal_RZ Lib "InterfaceEpson.dll" _
         (ByVal NovaData As String, ByVal NovoHorario As String, ByVal HorarioVerao As Integer, ByVal Crz As StringBuilder) As Integer
        ''' <summary>
        ''' TipoImpressao is built by the Fendatra_LeituraMemoriaFiscal methods as a base value plus
        ''' 4 or 16. TamanhoBuffer is ByRef so the library can write a size back into the caller's
        ''' variable, and TamBuffer is the capacity the caller gave Buffer.
        ''' </summary>
        Private Declare Function EPSON_RelatorioFiscal_Leitura_MF Lib "InterfaceEpson.dll" Alias "EPSON_RelatorioFiscal_Leitura_MF" _
            (ByVal CRZInicial As String, ByVal CRZFinal As String, ByVal TipoImpressao As Integer, ByVal Buffer As StringBuilder, _
             ByVal Arquivo As String, ByRef TamanhoBuffer As Integer, ByVal TamBuffer As Integer) As Integer
        Private Declare Function EPSON_Impressora_Abrir_Gaveta Lib "InterfaceEpson.dll" Alias "EPSON_Impressora_Abrir_Gaveta" () As Integer
        Private Declare Function EPSON_NaoFiscal_Sangria Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Sangria" _
            (ByVal Valor As String, ByVal CasasDecimais As Integer) As Integer
        Private Declare Function EPSON_NaoFiscal_Fundo_Troco Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Fundo_Troco" _
            (ByVal Valor As String, ByVal CasasDecimais As Integer) As Integer
        Private Declare Function EPSON_NaoFiscal_Fechar_Comprovante Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Fechar_Comprovante" _
           (ByVal CortarPapel As Boolean) As Integer
        Private Declare Function EPSON_NaoFiscal_Cancelar_Comprovante Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Cancelar_Comprovante" _
             () As Integer
        Private Declare Function EPSON_Obter_Informacao_Ultimo_Documento Lib "InterfaceEpson.dll" Alias "EPSON_Obter_Informacao_Ultimo_Documento" _
            (ByVal Estado As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_Mensagem_Erro Lib "InterfaceEpson.dll" Alias "EPSON_Obter_Mensagem_Erro" _
            (ByVal Estado As String, ByVal Mensagem As StringBuilder) As Integer
        Private Declare Function EPSON_NaoFiscal_Abrir_Comprovante Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Abrir_Comprovante" _
            (ByVal CNPJ As String, ByVal RazaoSocial As String, ByVal Endereco1 As String, ByVal Endereco2 As String, ByVal Posicao As Integer) As Integer
        Private Declare Function EPSON_Obter_Estado_Cupom Lib "InterfaceEpson.dll" _
            (ByVal Estado As StringBuilder) As Integer
        Private Declare Function EPSON_Fiscal_Obter_SubTotal Lib "InterfaceEpson.dll" _
            (ByVal SubTotal As StringBuilder) As Integer
        Private Declare Function EPSON_NaoFiscal_Obter_SubTotal Lib "InterfaceEpson.dll" _
            (ByVal SubTotal As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_Hora_Relogio Lib "InterfaceEpson.dll" _
            (ByVal DataHora As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_Numero_ECF_Loja Lib "InterfaceEpson.dll" _
            (ByVal Dados As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_Dados_Jornada Lib "InterfaceEpson.dll" _
            (ByVal Dados As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_Dados_Impressora Lib "InterfaceEpson.dll" _
            (ByVal Dados As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_Contadores Lib "InterfaceEpson.dll" _
            (ByVal Dados As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_Tabela_Aliquotas Lib "InterfaceEpson.dll" Alias "EPSON_Obter_Tabela_Aliquotas" _
            (ByVal Dados As String) As Integer
        Private Declare Function EPSON_Config_Forma_Pagamento Lib "InterfaceEpson.dll" Alias "EPSON_Config_Forma_Pagamento" _
            (ByVal Vinculado As Boolean, ByVal Numero As String, ByVal Descricao As String) As Integer
        Private Declare Function EPSON_NaoFiscal_Vender_Item Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Vender_Item" _
            (ByVal NumeroOperacao As String, ByVal Valor As String, ByVal CasasDecimais As Integer) As Integer
        Private Declare Function EPSON_NaoFiscal_Pagamento Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Pagamento" _
            (ByVal FormaPagamento As String, ByVal Valor As String, ByVal CasasDecimais As Integer, ByVal Linha1 As String, ByVal Linha2 As String) As Integer
        Private Declare Function EPSON_Config_Totalizador_NaoFiscal Lib "InterfaceEpson.dll" Alias "EPSON_Config_Totalizador_NaoFiscal" _
            (ByVal Descricao As String, ByRef Numero As Integer) As Integer
        ''' <summary>
        ''' Fendatra_CupomNaoFiscalVinculado always passes "1" as Parcelas, and it passes the
        ''' payment amount with 2 implied decimals.
        ''' </summary>
        Private Declare Function EPSON_NaoFiscal_Abrir_CCD Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Abrir_CCD" _
            (ByVal FormaPagamento As String, ByVal Valor As String, ByVal CasasDecimais As Integer, ByVal Parcelas As String) As Integer
        Private Declare Function EPSON_NaoFiscal_Fechar_CCD Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Fechar_CCD" _
            (ByVal CortarPapel As Boolean) As Integer
        Private Declare Function EPSON_Obter_Tabela_Pagamentos Lib "InterfaceEpson.dll" Alias "EPSON_Obter_Tabela_Pagamentos" _
            (ByVal pszTabelaPagamentos As StringBuilder) As Integer
        Private Declare Function EPSON_Config_Dados_Sintegra Lib "InterfaceEpson.dll" Alias "EPSON_Config_Dados_Sintegra" _
            (ByVal pszRazaoSocial As String, ByVal pszLogradouro As String, _
            ByVal pszNumero As String, ByVal pszComplemento As String, _
            ByVal pszBairro As String, ByVal pszMunicipio As String, _
            ByVal pszCEP As String, ByVal pszUF As String, _
            ByVal pszFax As String, ByVal pszFone As String, _
            ByVal pszNomeContato As String) As Integer
        Private Declare Function EPSON_Obter_Dados_MF_MFD Lib "InterfaceEpson.dll" Alias "EPSON_Obter_Dados_MF_MFD" _
            (ByVal pszInicio As String, ByVal pszFinal As String, ByVal dwTipoEntrada As Integer, _
            ByVal dwEspelhos As Integer, ByVal dwAtoCotepe As Integer, ByVal dwSintegra As Integer, _
            ByVal pszArquivoSaida As String) As Integer
        ''' <summary>
        ''' Fendatra_CancelaCupomFiscal fills only pszNumeroCupom, with the current COO. It sends
        ''' the other strings empty and the decimal count as 0.
        ''' </summary>
        Private Declare Function EPSON_NaoFiscal_Cancelar_CCD Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Cancelar_CCD" _
         (ByVal pszNumeroPagamento As String, ByVal pszValor As String, ByVal dwCasasDecimais As Integer, _
          ByVal pszParcelas As String, ByVal pszNumeroCupom As String) As Integer
        Private Declare Function EPSON_Fiscal_Mensagem_Aplicacao Lib "InterfaceEpson.dll" Alias "EPSON_Fiscal_Mensagem_Aplicacao" _
            (ByVal pszLinha01 As String, ByVal pszLinha02 As String) As Integer
        Private Declare Function EPSON_NaoFiscal_Imprimir_LinhaEX Lib "InterfaceEpson.dll" Alias "EPSON_NaoFiscal_Imprimir_LinhaEX" _
            (ByVal pszTexto As String) As Integer
        Private Declare Function EPSON_Obter_Dados_Ultima_RZ Lib "InterfaceEpson.dll" _
            (ByVal pszLastRZData As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_Venda_Bruta Lib "InterfaceEpson.dll" _
            (ByVal pszBrutAmount As StringBuilder, ByVal pszLastBrutAmount As StringBuilder) As Integer
        ''' <summary>
        ''' Declared twice under the same alias, once taking a String and once taking a
        ''' StringBuilder. IndiceAliquota passes a StringBuilder, so overload resolution picks this
        ''' form.
        ''' </summary>
        Private Declare Function EPSON_Obter_Tabela_Aliquotas Lib "InterfaceEpson.dll" Alias "EPSON_Obter_Tabela_Aliquotas" _
            (ByVal pszTabelaAliquotas As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_GT Lib "InterfaceEpson.dll" _
            (ByVal Dados As StringBuilder) As Integer
        Private Declare Function EPSON_Obter_Total_JornadaEX Lib "InterfaceEpson.dll" _
            (ByVal opcao As Char, ByVal numero_reducao_z As String, ByVal Dados As StringBuilder) As Integer
        Private Declare Function EPSON_Config_Relatorio_Gerencial Lib "InterfaceEpson.dll" Alias _
            "EPSON_Config_Relatorio_Gerencial" (ByVal nomeRelatorio As String) As Integer
        Private Declare Function EPSON_Obter_Tabela_Relatorios_Gerenciais Lib "InterfaceEpson.dll" Alias "EPSON_Obter_Tabela_Relatorios_Gerenciais" _
            (ByVal Relatorios As StringBuilder) As Integer
        ''' <summary>
        ''' Fendatra_VerificaTruncamento passes one-character buffers and compares only pszModo,
        ''' against "S".
        ''' </summary>
        Private Declare Function EPSON_Obter_Arredonda_Trunca_Fabricacao Lib "InterfaceEpson.dll" _
            Alias "EPSON_Obter_Arredonda_Trunca_Fabricacao" (ByVal pszModo As StringBuilder, _
                                                             ByVal pszFabPropria As StringBuilder) As Integer
        Private Declare Function EPSON_Config_Habilita_EAD Lib "InterfaceEpson.dll" Alias "EPSON_Config_Habilita_EAD" _
            (ByVal bHabilita As Boolean) As Integer
        ''' <summary>
        ''' All four buffers are filled by one call. Fendatra_TrataRetorno sizes them 17, 17, 5 and
        ''' 101 and only logs them.
        ''' </summary>
        Private Declare Function EPSON_Obter_Estado_ImpressoraEX Lib "InterfaceEpson.dll" _
            (ByVal szEstadoImpressora As StringBuilder, ByVal szEstadoFiscal As StringBuilder, _
             ByVal szRetornoComando As StringBuilder, ByVal szMsgErro As StringBuilder) As Integer
        Private Declare Function EPSON_Fiscal_Imprimir_MensagemEX Lib "InterfaceEpson.dll" _
            (ByVal texto As String) As Integer
        Private Declare Function EPSON_Config_Horario_Verao Lib "InterfaceEpson.dll" Alias _
            "EPSON_Config_Horario_Verao" () As Integer
        ''' <summary>
        ''' ativo is ByRef so the library can set the caller's Boolean.
        ''' Fendatra_ConfigurarHorarioVerao and Fendatra_HorarioVerao read it right after the call.
        ''' </summary>
        Private Declare Function EPSON_Obter_Estado_Horario_Verao Lib "InterfaceEpson.dll" _
            (ByRef ativo As Boolean) As Integer
        Private Declare Function EPSON_Obter_Numero_Ultimo_Item Lib "InterfaceEpson.dll" _
            (ByVal ultimoItem As StringBuilder) As Integer
        Private Declare Function EPSON_Fiscal_Desconto_Acrescimo_ItemEX Lib "InterfaceEpson.dll" _
            (ByVal numeroItem As String, ByVal valor As String, ByVal casasDecimais As Integer, ByVal desconto As Boolean, ByVal porcentagem As Boolean) As Integer
        Private Declare Function EPSON_Obter_Estado_Memoria_Fiscal Lib "InterfaceEpson.dll" _
            (ByVal memoriaTotal As String) As Integer
        Private Declare Function EPSON_Obter_Estado_MFD Lib "InterfaceEpson.dll" _
            (ByVal memoriaTotal As String) As Integer
        Private Declare Function EPSON_NaoFiscal_Imprimir_Codigo_Barras Lib "InterfaceEpson.dll" _
            (ByVal tipoCodigo As Integer, ByVal altura As Integer, ByVal largura As Integer, ByVal posicao As Integer, _
             ByVal tipoCaracter As Integer, ByVal codigo As String) As Integer

        ''' <summary>
        ''' _gravaLog backs gravaLogI, the flag handed to FuncoesAuxiliares.gravaLog on the logged
        ''' calls, while Fendatra_AcresceItem passes the field directly. As Boolean fields, both
        ''' start False.
        ''' </summary>
        Private _gravaLog, _impressaoLinha As Boolean
        ''' <summary>
        ''' _arquivoDeEstado is the state-file path that Fendatra_FechaCupom updates. VB compares
        ''' Nothing equal to "", so either value skips the update. _arredondamento receives "A" or
        ''' "T" from Fendatra_VerificaTruncamento each time communication starts.
        ''' </summary>
        Private _arquivoDeEstado, _arredondamento As String
        Private Const BUFFERMIN As Integer = 48
        Private Const BUFFERMAX As Integer = 300
        ''' <summary>
        ''' Printed as the first line of the application message that Fendatra_FechaCupom sends just
        ''' before closing a receipt.
        ''' </summary>
        Private _nomeAplicativo As String

        Private Property gravaLogI() As Boolean Implements IImpressora.gravaLogI
            Get
                If IsNothing(_gravaLog) Then _gravaLog = False
                Return _gravaLog
            End Get
            Set(ByVal value As Boolean)
                _gravaLog = value
            End Set
        End Property

        ''' <summary>
        ''' Set by the caller through IImpressora. Fendatra_FechaCupom writes "estado=2" to this
        ''' file after the printer accepts a subtotal adjustment, and again when any exception
        ''' passes through it.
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
                If IsNothing(_impressaoLinha) Then _impressaoLinha = False
                Return _impressaoLinha
            End Get
            Set(ByVal value As Boolean)
                _impressaoLinha = value
            End Set
        End Property

        ''' <summary>
        ''' Reads the plain printer status, then asks the library for the error message belonging to
        ''' characters 17–20 of that status, and logs both. The value returned is the code of the
        ''' message lookup, not of the status read, and it does not pass through
        ''' Fendatra_TrataRetorno.
        ''' </summary>
        Private Function ImprimeEstado(ByVal parametro As Integer) As Integer
            Dim bufferEstadoImpress As New StringBuilder(20)
            Dim bufferMsgErro As New StringBuilder(100)
            Dim retorno As Integer
            retorno = EPSON_Obter_Estado_Impressora(bufferEstadoImpress)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_Impressora", "[" & bufferEstadoImpress.ToString & "]", retorno.ToString, "Obtendo estado da impressora;", gravaLogI, LogType.Information)
            retorno = EPSON_Obter_Mensagem_Erro(Mid(bufferEstadoImpress.ToString, 17, 4), bufferMsgErro)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Mensagem_Erro", "[" & Mid(bufferEstadoImpress.ToString, 17, 4) & "], [" & bufferMsgErro.ToString & "]", retorno.ToString, "Obtendo mensagem de erro;", gravaLogI, LogType.Information)
            ImprimeEstado = retorno
        End Function

        ''' <summary>
        ''' Maps a raw library code to this class's result: 0 stays 0, 999 becomes -2, and every
        ''' other value becomes 1, so an input of 2 also comes back as 1. Before mapping, it always
        ''' queries the extended status, the plain status and the error message for characters 17–20
        ''' of the plain status, only to log them. Their outcomes never change the returned value,
        ''' so each mapped result costs three extra library calls, even on success.
        ''' </summary>
        Private Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno
            ' If the plain status is shorter than 20 characters, Mid returns fewer than four
            ' characters, or "", without throwing. The lookup then receives whatever part is
            ' there.
            Dim bufferEstado As New StringBuilder(20), bufferMsgErro As New StringBuilder(100)
            Dim estadoImpressora As New StringBuilder(17)
            Dim estadoFiscal As New StringBuilder(17)
            Dim retornoComando As New StringBuilder(5)
            Dim msgErro As New StringBuilder(101)

            EPSON_Obter_Estado_ImpressoraEX(estadoImpressora, estadoFiscal, retornoComando, msgErro)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_ImpressoraEX", String.Format("[{0}], [{1}], [{2}], [{3}]", estadoImpressora, estadoFiscal, retornoComando, msgErro), "-", "-", gravaLogI, LogType.Information)

            EPSON_Obter_Estado_Impressora(bufferEstado)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_Impressora", "-", bufferEstado.ToString, "-", gravaLogI, LogType.Information)
            EPSON_Obter_Mensagem_Erro(Mid(bufferEstado.ToString, 17, 4), bufferMsgErro)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Mensagem_Erro", "[" & Mid(bufferEstado.ToString, 17, 4) & "], [" & bufferMsgErro.ToString & "]", "-", "", gravaLogI, LogType.Information)

            If fRetorno = 0 Then
                Fendatra_TrataRetorno = 0
            Else
                ' 999 is also produced inside this class by Fendatra_CancelaCupomFiscal when the
                ' last document is of no type it can cancel, so that case surfaces as -2.
                If fRetorno = 999 Then
                    Fendatra_TrataRetorno = -2
                Else
                    Fendatra_TrataRetorno = 1
                End If
            End If
        End Function

        ''' <summary>
        ''' Only checks that the DLL file sits in the Windows system directory. It does not load the
        ''' library or call any export. The 0 for found and 1 for missing are returned directly,
        ''' without Fendatra_TrataRetorno and its status logging.
        ''' </summary>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias
            If File.Exists(Environment.SystemDirectory & "\InterfaceEpson.dll") Then
                Fendatra_CarregamentoDependencias = 0
            Else
                Fendatra_CarregamentoDependencias = 1
            End If
        End Function

        ''' <summary>
        ''' Closes the serial port and returns the mapped code. The status logging inside
        ''' Fendatra_TrataRetorno runs after the close call has returned.
        ''' </summary>
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao
            Fendatra_FinalizaComunicacao = Fendatra_TrataRetorno(EPSON_Serial_Fechar_Porta())
        End Function

        ''' <summary>
        ''' Opens the port, caches the rounding mode and registers three managerial report names, in
        ''' that order. Only the port-open code decides the result. The three registration codes are
        ''' just logged, so a name that fails to register shows up only later, when
        ''' Fendatra_RelatorioGerencial cannot find it and falls back to the caller's index or "01".
        ''' </summary>
        Public Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressora.Fendatra_IniciaComunicacao
            Dim retorno As Integer
            Dim retornoConfig As Integer
            retorno = EPSON_Serial_Abrir_PortaEx()
            FuncoesAuxiliares.gravaLog("EPSON_Serial_Abrir_PortaEx", "-", retorno.ToString, "-", gravaLogI, LogType.Information)
            ' Fendatra_VerificaTruncamento turns a failed query into "T", so a failed read here
            ' still leaves a definite mode in _arredondamento.
            _arredondamento = Fendatra_VerificaTruncamento()
            ' These three names are looked up again by text in Fendatra_RelatorioGerencial to find
            ' each report's index. They must stay identical there, including case and the accented
            ' characters of "DOAÇÃO".
            retornoConfig = EPSON_Config_Relatorio_Gerencial("IDENT PAF-ECF")
            FuncoesAuxiliares.gravaLog("EPSON_Config_Relatorio_Gerencial", "[IDENT PAF-ECF]", retornoConfig.ToString, "Configurando relatório do PAF.", gravaLogI, LogType.Information)
            retornoConfig = EPSON_Config_Relatorio_Gerencial("IMPRESSAO DAV")
            FuncoesAuxiliares.gravaLog("EPSON_Config_Relatorio_Gerencial", "[IMPRESSAO DAV]", retornoConfig.ToString, "Configurando relatório do PAF.", gravaLogI, LogType.Information)
            retornoConfig = EPSON_Config_Relatorio_Gerencial("DOAÇÃO")
            FuncoesAuxiliares.gravaLog("EPSON_Config_Relatorio_Gerencial", "[DOAÇÃO]", retornoConfig.ToString, "Configurando relatório do PAF.", gravaLogI, LogType.Information)
            Fendatra_IniciaComunicacao = Fendatra_TrataRetorno(retorno)
        End Function

        ''' <summary>
        ''' Queries the serial-port state. Fendatra_RelatorioGerencial calls this first and stops on
        ''' any non-zero result.
        ''' </summary>
        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada
            Fendatra_VerificaImpressoraLigada = Fendatra_TrataRetorno(EPSON_Serial_Obter_Estado_Com())
        End Function

        ''' <summary>
        ''' Finishes an open fiscal receipt in four stages: an optional subtotal adjustment, the
        ''' payments, the optional footer texts, and the close. formasPagamento and
        ''' valoresFormasPagamento are parallel lists joined with "###" and must have the same
        ''' number of entries, since one index addresses both. Each adjustment, payment and close
        ''' step repeats while the printer refuses and the operator answers Yes, and an answer of No
        ''' returns "". On success the COO read before the close is returned.
        ''' </summary>
        Public Function Fendatra_FechaCupom(ByVal formasPagamento As String, ByVal valoresFormasPagamento As String, _
                                            ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, _
                                            ByVal textoComplementar As String, ByVal IndiceVinculado As String, _
                                            ByVal Nome As String, ByVal Cpf As String) As String Implements IImpressora.Fendatra_FechaCupom
            Dim retorno As Integer

            ' The check receives the current subtotal from Fendatra_SubTotal. When it returns
            ' False, nothing is sent to the printer and the caller gets "", as with any other
            ' refusal.
            Try
                'Fecha cupom
                If Not FuncoesAuxiliares.ValorFormasPagamentoFechaCupom(valoresFormasPagamento, Me.Fendatra_SubTotal(), TipoAcrescimoDesconto, ValorAcrescimoDesconto, gravaLogI) _
                    Then Return ""
                Dim arrayFormasPagamento As String() = Split(formasPagamento, "###")
                Dim arrayValoresFormasPagamento As String() = Split(valoresFormasPagamento, "###")

                ' Finds the first payment whose amount is positive, and payments before it are
                ' never sent. For "0###25.00###10.00" the index is 1. If no amount is positive,
                ' none of the stages run, and the method logs that and returns "". CDbl throws on
                ' non-numeric text, and the Catch below handles it.
                Dim indexNotOfZero As Integer = -1
                For index As Integer = 0 To UBound(arrayValoresFormasPagamento)
                    If CDbl(arrayValoresFormasPagamento(index)) > 0 Then
                        indexNotOfZero = index
                        Exit For
                    End If
                Next
                If indexNotOfZero >= 0 Then
                    ' The adjustment is formatted under the current culture after "." is turned
                    ' into ",". In a comma-decimal culture, "5.5" becomes "5,50", and once both
                    ' separators are stripped it becomes "550", sent with 2 implied decimals.
                    Dim valorAcrescimoDescontoFormatado As String = FormatNumber(ValorAcrescimoDesconto.Replace(".", ","), 2)
                    Dim acrescimoOuDesconto As Boolean
                    ' The Boolean goes to the library's Desconto argument. So "1" yields False and
                    ' means a surcharge, while any other value, including "", means a discount.
                    ' The adjustment is always sent as an amount, never as a percentage.
                    If "1".Equals(TipoAcrescimoDesconto) Then
                        acrescimoOuDesconto = False
                    Else
                        acrescimoOuDesconto = True
                    End If
                    ' A zero adjustment skips the call completely. The separators are stripped
                    ' inside the loop, which does no harm on a retry, because the string no longer
                    ' contains any.
                    If CDbl(valorAcrescimoDescontoFormatado) > 0 Then
                        Do
                            valorAcrescimoDescontoFormatado = Replace(valorAcrescimoDescontoFormatado, ",", "")
                            valorAcrescimoDescontoFormatado = Replace(valorAcrescimoDescontoFormatado, ".", "")
                            retorno = EPSON_Fiscal_Desconto_Acrescimo_Subtotal(valorAcrescimoDescontoFormatado, 2, acrescimoOuDesconto, False)
                            FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Desconto_Acrescimo_Subtotal", "[" & valorAcrescimoDescontoFormatado & "], [2], [" & acrescimoOuDesconto & "], [False]", retorno.ToString, _
                            "Retorno da impressora; Pagamento com acréscimo ou desconto;", gravaLogI, LogType.Information)
                            If retorno = 0 Then
                                If Me.arquivoDeEstadoI <> "" Then
                                    FuncoesAuxiliares.atualizaArquivo(Me.arquivoDeEstadoI, "estado=2", "=")
                                End If
                                Exit Do
                            Else
                                If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then _
                                    Return ""
                            End If
                        Loop
                    End If

                    'Formas de pagamento
                    For indexFormaPagamento As Integer = indexNotOfZero To UBound(arrayValoresFormasPagamento)
                        ' Each remaining amount is normalised as the adjustment was. In a
                        ' comma-decimal culture, 1234.5 formats as "1.234,50" and becomes
                        ' "123450", which is why both "," and "." are removed. Zero amounts after
                        ' the first positive one are skipped rather than sent as empty payments.
                        arrayValoresFormasPagamento(indexFormaPagamento) = arrayValoresFormasPagamento(indexFormaPagamento).Replace(".", ",")
                        Dim valorFormatado As String = FormatNumber(arrayValoresFormasPagamento(indexFormaPagamento), 2)
                        If CDbl(valorFormatado) > 0 Then
                            Do
                                valorFormatado = Replace(valorFormatado, ",", "")
                                valorFormatado = Replace(valorFormatado, ".", "")
                                ' The payment name is trimmed and both description lines go out
                                ' empty. The entry at the same index of formasPagamento names the
                                ' payment, so the two lists must stay aligned.
                                retorno = EPSON_Fiscal_Pagamento(arrayFormasPagamento(indexFormaPagamento).Trim, valorFormatado, 2, "", "")

                                FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Pagamento", "[" & arrayFormasPagamento(indexFormaPagamento).Trim & "], [" & valorFormatado & "], [2], [], []", retorno.ToString, _
                                "Retorno da impressora; Pagamento;", gravaLogI, LogType.Information)
                                If retorno = 0 Then
                                    Exit Do
                                Else
                                    If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then _
                                        Return ""
                                End If
                            Loop
                        End If
                    Next

                    'Impressao do texto complementar no rodape
                    If Not String.IsNullOrEmpty(textoComplementar) Then
                        ' Both "<br>" and "<BR>" become CRLF, a literal backslash-n pair is
                        ' dropped, and <B> tags are removed. The 448-character cap is applied
                        ' after these replacements, so it counts each CRLF as two characters. The
                        ' print result is only logged, so a refused footer does not stop the
                        ' close.
                        textoComplementar = textoComplementar.Replace("<br>", "<BR>")
                        textoComplementar = textoComplementar.Replace("<BR>", vbCrLf)
                        textoComplementar = textoComplementar.Replace("\n", "")
                        textoComplementar = textoComplementar.Replace("<B>", "")
                        textoComplementar = textoComplementar.Replace("</B>", "")
                        If (textoComplementar.Length > 448) Then
                            textoComplementar = textoComplementar.Substring(0, 448)
                        End If
                        EPSON_Fiscal_Imprimir_MensagemEX(textoComplementar)
                        FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Imprimir_MensagemEX", "[" & textoComplementar & "]", "Textto Complementar", "", True, gravaLogI)
                    End If

                    ' Sent after the footer and before the COO read. Its return code is not
                    ' checked.
                    EPSON_Fiscal_Mensagem_Aplicacao(_nomeAplicativo, "")
                    FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Mensagem_Aplicacao", "[Fendatra], []", "-", "Imprimindo informações da aplicação (final do cupom);", gravaLogI, LogType.Information)

                    'questao 227
                    Dim numeroCoo As String = Fendatra_NumeroCupomFiscal()
                    FuncoesAuxiliares.gravaLog("Fendatra_NumeroCupomFiscal", "-", numeroCoo, "Lendo o número de cupom;", gravaLogI, LogType.Information)

                    'fechando o cupom
                    Do
                        ' The close is sent with paper cut and no additional receipt. The COO
                        ' captured above, read while the receipt was still open, is what the
                        ' caller receives. If that counter read failed, the method returns "" even
                        ' though the close succeeded.
                        retorno = EPSON_Fiscal_Fechar_Cupom(True, False)
                        FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Fechar_Cupom", "[True], [False]", retorno.ToString, "Fechando o cupom;", gravaLogI, LogType.Information)
                        If retorno = 0 Then
                            Return numeroCoo
                        Else
                            If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then _
                                Return ""
                        End If
                    Loop
                End If

                ' Reached only when no amount is positive, because every other path inside the If
                ' returns.
                FuncoesAuxiliares.gravaLog("Fendatra_FechaCupom", "-", "-", "Nenhuma forma de pagamento com valor maior que zero.", gravaLogI, LogType.Information)
                Return ""


            Catch ex As Exception
                ' Any exception, whether from the amount checks, CDbl or a library call, marks the
                ' state file with "estado=2" and is then rethrown unchanged.
                If Me.arquivoDeEstadoI <> "" Then
                    FuncoesAuxiliares.atualizaArquivo(Me.arquivoDeEstadoI, "estado=2", "=")
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Sends nothing to the printer. It only lets Fendatra_TrataRetorno log the printer status,
        ''' and then reports 0.
        ''' </summary>
        Public Function Fendatra_ImprimeCabecalho() As Integer Implements IImpressora.Fendatra_ImprimeCabecalho
            Fendatra_ImprimeCabecalho = Fendatra_TrataRetorno(0)
        End Function

        ''' <summary>
        ''' Clears whatever document is left open, then opens a fiscal receipt. A card voucher
        ''' ("02") is closed and a non-fiscal voucher ("05") is cancelled, and neither result is
        ''' checked. A failed state read returns its mapped code without opening anything. The
        ''' customer fields are cut to 20, 30 and 40 characters, with Cpf going into the library's
        ''' CNPJ slot. Only the open's code decides the result.
        ''' </summary>
        Public Function Fendatra_IniciaCupom(ByVal Nome As String, ByVal Cpf As String, ByVal Endereco As String) As Integer Implements IImpressora.Fendatra_IniciaCupom
            Dim retorno As Integer
            Dim bufferEstadoCupom As New StringBuilder(57)
            retorno = EPSON_Obter_Estado_Cupom(bufferEstadoCupom)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_Cupom", "[" & bufferEstadoCupom.ToString & "]", retorno.ToString, "Lendo informações do documento.", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Fendatra_IniciaCupom = Fendatra_TrataRetorno(retorno)
            Else
                If Mid(bufferEstadoCupom.ToString, 1, 2) = "02" Then 'This receipt is paid with a credit/debit card.
                    EPSON_NaoFiscal_Fechar_CCD(True)
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Fechar_CCD", "[True]", "-", "Fechando comprovante de crédito ou débito.", gravaLogI, LogType.Information)
                Else
                    If Mid(bufferEstadoCupom.ToString, 1, 2) = "05" Then 'This is a non-fiscal document.
                        EPSON_NaoFiscal_Cancelar_Comprovante()
                        FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Cancelar_Comprovante", "-", "-", "Cancelando último cupom não fiscal;", gravaLogI, LogType.Information)
                    End If
                End If
                retorno = EPSON_Fiscal_Abrir_Cupom(Left(Cpf, 20), Left(Nome, 30), Left(Endereco, 40), "", 3) 'Numero do Posicao pode ser 1 = linha acima, 2 = linha abaixo
                FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Abrir_Cupom", "[" & Left(Cpf, 20) & "], [" & Left(Nome, 30) & "], [" & Left(Endereco, 40) & "], [], [3]", retorno.ToString, "Abrindo cupom fiscal;", gravaLogI, LogType.Information)
                Fendatra_IniciaCupom = Fendatra_TrataRetorno(retorno)
            End If
        End Function

        ''' <summary>
        ''' Registers one item, then applies at most one item adjustment. tipoAcrescDesc needs at
        ''' least two characters: the first is "D" for a discount or "A" for a surcharge, and the
        ''' second is "$" for an amount or "%" for a percentage. A shorter string makes Substring
        ''' throw, and any other first character means no adjustment. Both modes convert the value
        ''' the same way, so "2.5" becomes "250" in a comma-decimal culture.
        ''' </summary>
        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, _
                            ByVal qtde_tipo As String, ByVal valor_unitario As String, _
                            ByVal valor_unitario_decimais As String, ByVal Aliquota As String, _
                            ByVal valorAcrescDesc As String, ByVal unidade_medida As String, _
                            ByVal tipoAcrescDesc As String) As Integer Implements IImpressora.Fendatra_VendeItem
            Dim retorno As Integer
            Dim valorDesconto As String = ""
            Dim valorAcrescimo As String = ""
            Dim AcrescDesc As String = tipoAcrescDesc.Substring(0, 1)
            Dim modoAcrescDesc As String = tipoAcrescDesc.Substring(1, 1)

            If AcrescDesc = "D" Then 'DESCONTO
                If modoAcrescDesc = "$" Then 'VALOR
                    valorDesconto = FormatNumber(valorAcrescDesc.Replace(".", ","), 2).ToString().Replace(",", "").Replace(".", "")
                Else 'PERCENTUAL
                    ' A percentage is sent with two implied decimals, as an amount is, so "10.5"
                    ' becomes "1050", meaning 10.50 percent.
                    valorDesconto = FormatNumber(valorAcrescDesc.Replace(".", ","), 2).ToString().Replace(",", "").Replace(".", "")
                End If
            Else 'ACRESCIMO
                If AcrescDesc = "A" Then 'ACRESCIMO
                    If modoAcrescDesc = "$" Then 'VALOR
                        valorAcrescimo = FormatNumber(valorAcrescDesc.Replace(".", ","), 2).ToString().Replace(",", "").Replace(".", "")
                    Else 'PERCENTUAL
                        valorAcrescimo = FormatNumber(valorAcrescDesc.Replace(".", ","), 2).ToString().Replace(",", "").Replace(".", "")
                    End If
                End If
            End If

            qtde = qtde.Replace(".", ",")
            Dim decimaisQuantidade As Integer
            ' A quantity type of "I" sends a whole quantity with 0 decimals, and Int drops any
            ' fraction. Any other type sends three implied decimals. Above its limit, either is
            ' sent as that limit, 9999 or 9999.999.
            If "I".Equals(qtde_tipo) Then
                ' Int converts the text under the current culture, so in a comma-decimal culture
                ' "2,7" gives 2 and the quantity is sent as "2". The CInt comparison below then
                ' caps it.
                qtde = FormatNumber(Int(qtde), 0)
                If CInt(qtde) > 9999 Then
                    qtde = 9999
                End If
                decimaisQuantidade = 0
            Else
                ' For example, "1.5" becomes "1,5", then "1,500" from FormatNumber, then "1500"
                ' after stripping, which is sent with decimaisQuantidade 3.
                qtde = FormatNumber(CDbl(qtde), 3)
                If CDbl(qtde) > 9999.999 Then
                    ' qtde is a String, so the Double 9999.999 is converted by the current
                    ' culture: it becomes "9999,999" in a comma-decimal culture and "9999999"
                    ' after the stripping that follows.
                    qtde = 9999.999 'qtde maxima
                End If
                qtde = Replace(qtde, ",", "")
                qtde = Replace(qtde, ".", "")
                decimaisQuantidade = 3
            End If
            ' The unit price keeps the caller's own decimal count. "3.5" with
            ' valor_unitario_decimais "2" becomes "3,50" and then "350", and the same count goes
            ' to the library as PrecoCasasDecimais, so digits and decimals agree. A decimal count
            ' that is not an integer makes CInt throw.
            valor_unitario = FormatNumber(valor_unitario.Replace(".", ","), CInt(valor_unitario_decimais))
            valor_unitario = Replace(valor_unitario, ",", "")
            valor_unitario = Replace(valor_unitario, ".", "")

            ' The cap applies before "<BR>" is expanded. Each four-character tag becomes a
            ' two-character CRLF, so the text sent never exceeds 232 characters, though a tag cut
            ' at the boundary stays as a partial tag.
            If descricao.Length > 232 Then
                descricao = descricao.Substring(0, 232)
            End If
            descricao = Replace(descricao, "<BR>", vbCrLf)

            ' Keeps the first two characters and trims spaces: "KG " gives "KG", "UNID" gives
            ' "UN", and "" becomes "  " and then "". A Nothing unit throws on PadRight.
            unidade_medida = unidade_medida.PadRight(2, " ").Substring(0, 2)
            unidade_medida = unidade_medida.Trim

            ' The code is cut to 14 characters and Linhas is sent as "1". If the printer refuses
            ' the item, the mapped code returns at once and no adjustment is attempted.
            retorno = EPSON_Fiscal_Vender_Item(Left(Codigo, 14), descricao, qtde, decimaisQuantidade, unidade_medida, valor_unitario, CInt(valor_unitario_decimais), Aliquota, CStr(1))
            FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Vender_Item", "[" & Left(Codigo, 14) & "], [" & descricao & "], [" & qtde & "], [" & decimaisQuantidade & "], [" & unidade_medida & "], [" & valor_unitario & "], [" & valor_unitario_decimais & "], [" & Aliquota & "], [1]", retorno.ToString, "Retorno da impressora; Vendendo item;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Fendatra_VendeItem = Fendatra_TrataRetorno(retorno)
                Exit Function
            End If

            ' The discount applies to the last sold item through the plain item call, with
            ' Desconto True and the percentage flag taken from the second character of
            ' tipoAcrescDesc. A zero value sends nothing, and retorno keeps the sale's 0.
            If Not String.IsNullOrEmpty(valorDesconto) Then
                Dim descontoPercentual As Boolean = False
                If modoAcrescDesc = "%" Then
                    descontoPercentual = True
                End If
                If CDbl(valorDesconto) > 0 Then
                    retorno = EPSON_Fiscal_Desconto_Acrescimo_Item(valorDesconto, 2, True, descontoPercentual)
                    FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Desconto_Acrescimo_Item", "[" & valorDesconto & "], [2], [True], [False]", retorno.ToString, "Retorno da impressora; Vendendo item;", gravaLogI, LogType.Information)
                End If
            End If

            ' Runs only for "A", and only while retorno is still 0. The last item number is read
            ' into a four-character buffer, without checking the read, and handed to
            ' Fendatra_AcresceItem, whose raw code is mapped below.
            If retorno = 0 And AcrescDesc = "A" Then 'ACRESCIMO
                Dim numeroDoItem As New StringBuilder(4)
                EPSON_Obter_Numero_Ultimo_Item(numeroDoItem)

                retorno = Fendatra_AcresceItem(numeroDoItem.ToString, modoAcrescDesc, valorAcrescimo)
            End If

            Fendatra_VendeItem = Fendatra_TrataRetorno(retorno)
        End Function

        ''' <summary>
        ''' Looks up the printer's rate index for the given percentage through IndiceAliquota, then
        ''' delegates to the other overload. When no table entry matches, the raw Aliquota text is
        ''' passed on unchanged. Percentual_desconto and tipo_desconto become the adjustment value
        ''' and the two-character adjustment type of the other overload, so the same "D"/"A" and
        ''' "$"/"%" rules apply.
        ''' </summary>
        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, _
                            ByVal qtde_tipo As String, ByVal valor_unitario As String, _
                            ByVal valor_unitario_decimais As String, ByVal Aliquota As String, _
                            ByVal tipo_aliquota As TipoAliquota, _
                            ByVal Percentual_desconto As String, ByVal unidade_medida As String, _
                            ByVal tipo_desconto As String) _
                            As Integer Implements IImpressora.Fendatra_VendeItem
            Dim novaAliquota As String = IndiceAliquota(Aliquota, tipo_aliquota)
            If String.IsNullOrEmpty(novaAliquota) Then
                novaAliquota = Aliquota
            End If
            Return Fendatra_VendeItem(Codigo, descricao, qtde, qtde_tipo, valor_unitario, valor_unitario_decimais, _
                            novaAliquota, Percentual_desconto, unidade_medida, tipo_desconto)
        End Function

        ''' <summary>
        ''' Sends a surcharge (Desconto False) to the last sold item with 2 implied decimals, as a
        ''' percentage when TipoAcrescimo is "%" and otherwise as an amount. The raw library code is
        ''' returned, and Fendatra_VendeItem does the mapping.
        ''' </summary>
        Private Function Fendatra_AcresceItem(ByVal NumeroItem As String, ByVal TipoAcrescimo As String, ByVal ValorAcrescimo As String) As Integer
            Dim retorno As Integer
            Dim acrescimoPercentual As Boolean = False
            If TipoAcrescimo = "%" Then
                acrescimoPercentual = True
            End If

            ' The item number is cut or zero-padded to three characters, so "7" becomes "007" and
            ' "0012" becomes "012". The result appears in the two log entries.
            If NumeroItem.Length > 3 Then
                NumeroItem = NumeroItem.Substring(NumeroItem.Length - 3, 3)
            Else
                NumeroItem = NumeroItem.PadLeft(3, "0")
            End If

            FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Desconto_Acrescimo_ItemEX", "[" + NumeroItem + "], [" + TipoAcrescimo + "], [" + ValorAcrescimo + "]", "-", "Entrando na função", _gravaLog, LogType.Information)

            retorno = EPSON_Fiscal_Desconto_Acrescimo_Item(ValorAcrescimo, 2, False, acrescimoPercentual)

            FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Desconto_Acrescimo_ItemEX", "[" + NumeroItem + "], [" + TipoAcrescimo + "], [" + ValorAcrescimo + "]", "-", "Saindo da função", _gravaLog, LogType.Information)

            Fendatra_AcresceItem = retorno
        End Function

        ''' <summary>
        ''' Returns the two-character index of a rate in the printer's rate table, or "" when
        ''' nothing matches. The table text is cut to 553 characters and split into 23-character
        ''' records. Characters 3–6 of a record hold the rate as four digits, and the first
        ''' character separates ICMS ("T") from ISS ("S"). Records whose rate is zero or not numeric
        ''' are skipped, and the first match wins.
        ''' </summary>
        Private Function IndiceAliquota(ByVal valor_aliquota As String, ByVal tipo_aliquota As TipoAliquota) As String
            Dim indice As String = ""

            Dim bufferResposta As New StringBuilder(553)
            EPSON_Obter_Tabela_Aliquotas(bufferResposta)

            Dim linha As String = FuncoesAuxiliares.Truncate(bufferResposta.ToString, 553)
            Dim idx As Integer = 0
            Dim arrayAliquotas As String() = FuncoesAuxiliares.SplitByLength(linha, 23)
            Dim aliquota As Decimal

            For idx = 0 To arrayAliquotas.Length - 1
                ' Each record must be at least six characters long, or Substring throws
                ' ArgumentOutOfRangeException, including on a short final piece from
                ' SplitByLength.
                If Not String.IsNullOrEmpty(arrayAliquotas(idx).Substring(2, 4)) Then
                    If Decimal.TryParse(arrayAliquotas(idx).Substring(2, 4), aliquota) And aliquota > 0 Then
                        Dim nome As String = arrayAliquotas(idx).ToString.Substring(0, 6)
                        If tipo_aliquota = TipoAliquota.ICMS And nome.StartsWith("T") Then
                            ' The rate is compared as text after zero-padding on the right to four
                            ' characters. So "18" is compared as "1800" and "7" as "7000", and a
                            ' value longer than four characters never matches.
                            If nome.Substring(2, 4) = valor_aliquota.PadRight(4, "0") Then
                                indice = nome.Substring(0, 2)
                                Exit For
                            End If
                        ElseIf tipo_aliquota = TipoAliquota.ISS And nome.StartsWith("S") Then
                            If nome.Substring(2, 4) = valor_aliquota.PadRight(4, "0") Then
                                indice = nome.Substring(0, 2)
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next

            Return indice
        End Function

        ''' <summary>
        ''' Cancels whatever document is open or was issued last. A failed state read returns 2
        ''' directly. An open card voucher is closed and an open non-fiscal voucher is cancelled,
        ''' and that call's code becomes the mapped result. Any other state is decided by the type
        ''' of the last document, as the branches below show.
        ''' </summary>
        Public Function Fendatra_CancelaCupomFiscal() As Integer Implements IImpressora.Fendatra_CancelaCupomFiscal
            Dim retorno As Integer
            Dim bufferEstadoCupom As New StringBuilder(57)
            Dim bufferTipo As New StringBuilder(30)
            Dim coo As String
            retorno = EPSON_Obter_Estado_Cupom(bufferEstadoCupom)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_Cupom", "[" & bufferEstadoCupom.ToString & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Fendatra_CancelaCupomFiscal = 2
            Else
                If Mid(bufferEstadoCupom.ToString, 1, 2) = "02" Then 'This receipt is paid with a credit/debit card.
                    retorno = EPSON_NaoFiscal_Fechar_CCD(True)
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Fechar_CCD", "-", retorno.ToString, "Retorno da impressora; Cancelando cupom;", gravaLogI, LogType.Information)
                Else
                    If Mid(bufferEstadoCupom.ToString, 1, 2) = "05" Then 'This is a non-fiscal document.
                        retorno = EPSON_NaoFiscal_Cancelar_Comprovante()
                        FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Cancelar_Comprovante", "-", retorno.ToString, "Retorno da impressora; Cancelando cupom;", gravaLogI, LogType.Information)
                    Else
                        ' The type is the first two characters of this information. If the read
                        ' fails and leaves the buffer shorter than two characters, the Substring
                        ' calls below throw.
                        retorno = EPSON_Obter_Informacao_Ultimo_Documento(bufferTipo)
                        FuncoesAuxiliares.gravaLog("EPSON_Obter_Informacao_Ultimo_Documento", "[" & bufferTipo.ToString & "]", retorno.ToString, "Retorno da impressora; Verificando o tipo do último cupom;", gravaLogI, LogType.Information)
                        If retorno = 0 Then
                            ' For type "27", the linked voucher is cancelled using the current
                            ' COO, then a blank line is printed and the voucher is closed, each
                            ' step only if the one before succeeded. An empty COO skips the whole
                            ' block. The cancel attempts that follow overwrite retorno, so these
                            ' codes reach only the log.
                            If bufferTipo.ToString.Substring(0, 2).Equals("27") Then 'CUPOM_TIPO_NAO_FISCAL_NAO_VINCULADO
                                coo = Fendatra_NumeroCupomFiscal()
                                FuncoesAuxiliares.gravaLog("Fendatra_NumeroCupomFiscal", "", coo, "Número do cupom vinculado que será cancelado;", gravaLogI, LogType.Information)
                                If coo <> "" Then
                                    retorno = EPSON_NaoFiscal_Cancelar_CCD("", "", 0, "", coo)
                                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Cancelar_CCD", "[], [], [], [], [" & coo & "]", retorno.ToString, "Retorno da impressora; Cancelando o vinvulado;", gravaLogI, LogType.Information)
                                    If retorno = 0 Then
                                        retorno = EPSON_NaoFiscal_Imprimir_Linha("")
                                        FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Imprimir_Linha", "[]", retorno.ToString, "Retorno da impressora; Cancelando o vinvulado;", gravaLogI, LogType.Information)
                                        If retorno = 0 Then
                                            retorno = EPSON_NaoFiscal_Fechar_CCD(True)
                                            FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Fechar_CCD", "[True]", retorno.ToString, "Retorno da impressora; Cancelando o vinvulado;", gravaLogI, LogType.Information)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' The non-fiscal cancel is tried first because the last document may be
                        ' either kind. The fiscal cancel runs only when the non-fiscal one is
                        ' refused. Any other document type ends with 999, which
                        ' Fendatra_TrataRetorno turns into -2.
                        If bufferTipo.ToString.Substring(0, 2).Equals("27") Or _
                           bufferTipo.ToString.Substring(0, 2).Equals("1") Or bufferTipo.ToString.Substring(0, 2).Equals("01") Then
                            retorno = EPSON_NaoFiscal_Cancelar_Comprovante()
                            FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Cancelar_Comprovante", "-", retorno.ToString, "Retorno da impressora; Cancelando cupom não fiscal;", gravaLogI, LogType.Information)
                            If retorno = 0 Then
                                Return Fendatra_TrataRetorno(retorno)
                            End If
                            retorno = EPSON_Fiscal_Cancelar_Cupom()
                            FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Cancelar_Cupom", "-", retorno.ToString, "Retorno da impressora; Cancelando cupom;", gravaLogI, LogType.Information)
                        Else
                            retorno = 999
                        End If
                    End If
                End If

                Fendatra_CancelaCupomFiscal = Fendatra_TrataRetorno(retorno)
            End If
        End Function

        ''' <summary>
        ''' NumeroItem reaches the library exactly as given, so the caller must already use the
        ''' format the printer accepts.
        ''' </summary>
        Public Function Fendatra_CancelaItem(ByVal NumeroItem As String) As Integer Implements IImpressora.Fendatra_CancelaItem
            Dim retorno As Integer
            retorno = EPSON_Fiscal_Cancelar_Item(NumeroItem)
            FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Cancelar_Item", "[" & NumeroItem & "]", retorno.ToString, "Retorno da impressora; Cancelando cupom;", gravaLogI, LogType.Information)
            Fendatra_CancelaItem = Fendatra_TrataRetorno(retorno)
        End Function

        Public Function Fendatra_CancelaUltimoItem() As Integer Implements IImpressora.Fendatra_CancelaUltimoItem
            Dim retorno As Integer
            retorno = EPSON_Fiscal_Cancelar_Ultimo_Item()
            FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Cancelar_Ultimo_Item", "-", retorno.ToString, "Retorno da impressora; Cancelando cupom;", gravaLogI, LogType.Information)
            Fendatra_CancelaUltimoItem = Fendatra_TrataRetorno(retorno)
        End Function

        ''' <summary>
        ''' Runs a fiscal-memory reading between two dates. Slashes are removed, so "dd/MM/yyyy"
        ''' becomes "ddMMyyyy". A tipo_leitura of "C" picks base 1 and arquivo_lmfc.txt, and
        ''' anything else picks base 3 and arquivo_lmfs.txt. When impressao is "S" the base gets 4
        ''' and "" is always returned. Otherwise it gets 16 and the file path is returned only on
        ''' success. So "C" to file sends 17, and a printed simplified reading sends 7.
        ''' </summary>
        Public Function Fendatra_LeituraMemoriaFiscalPorData(ByVal inicial As String, ByVal final As String, _
                                                 ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorData
            Dim caminho As String = "C:\Fendatra\"
            Dim tamBufferOutput As Integer
            ' 50 serves as both the StringBuilder capacity and the TamBuffer argument, so the
            ' library is told exactly how much room Buffer has. tamBufferOutput starts at 0 and
            ' goes by reference.
            Dim tamBufferEntrada As Integer = 50
            Dim bufferOutput As New StringBuilder(tamBufferEntrada)
            Dim destino As String = ""
            Dim retorno As Integer
            inicial = inicial.Replace("/", "")
            final = final.Replace("/", "")

            Dim tipoSaida As Integer
            If tipo_leitura = "C" Then
                tipoSaida = 1 '(consolidado)
                ' Output files go to fixed names under C:\Fendatra\ and are overwritten by the
                ' next reading. Date and reduction readings share the same two names.
                destino = caminho & "arquivo_lmfc.txt"
            Else
                tipoSaida = 3 '(simplificado)
                destino = caminho & "arquivo_lmfs.txt"
            End If
            If impressao = "S" Then
                tipoSaida = tipoSaida + 4
                retorno = EPSON_RelatorioFiscal_Leitura_MF(inicial, final, tipoSaida, bufferOutput, destino, tamBufferOutput, tamBufferEntrada)
                FuncoesAuxiliares.gravaLog("EPSON_RelatorioFiscal_Leitura_MF", "[" & inicial.ToString & "], [" & final.ToString & "], [" & tipoSaida & "], [" & bufferOutput.ToString & "], [" & destino & "], [" & tamBufferOutput & "], [" & tamBufferEntrada & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
                Fendatra_LeituraMemoriaFiscalPorData = ""
            Else
                'Obtem a leitura com log em arquivo e em memória
                tipoSaida = tipoSaida + 16
                retorno = EPSON_RelatorioFiscal_Leitura_MF(inicial, final, tipoSaida, bufferOutput, destino, tamBufferOutput, tamBufferEntrada)
                FuncoesAuxiliares.gravaLog("EPSON_RelatorioFiscal_Leitura_MF", "[" & inicial.ToString & "], [" & final.ToString & "], [" & tipoSaida & "], [" & bufferOutput.ToString & "], [" & destino & "], [" & tamBufferOutput & "], [" & tamBufferEntrada & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
                If retorno = 0 Then
                    Fendatra_LeituraMemoriaFiscalPorData = destino
                Else
                    Fendatra_LeituraMemoriaFiscalPorData = ""
                End If
            End If

        End Function

        Public Function Fendatra_LeituraXSerial() As Integer Implements IImpressora.Fendatra_LeituraXSerial
            Return 1
        End Function

        Public Function Fendatra_InicioFimCOOsMFD() As String Implements IImpressora.Fendatra_InicioFimCOOsMFD
            'Na emissao do arquivo de MF/MFD/TDM (comando abaixo) ou leitura de ECF por COO (laudos tecnicos), eh preciso informar os COOs inicial e final. Esses números sao alfanumericos na Bematech e numericos na Epson. Qual sera o retorno de inicio e fim na Epson?"

            Return "1"
        End Function

        ''' <summary>
        ''' Same flow as the date reading, except the bases are 0 and 2 instead of 1 and 3, and the
        ''' limits are reduction numbers passed through as given. A consolidated reading by
        ''' reduction to file therefore sends 16, and a printed simplified one sends 6. The same two
        ''' output names are used.
        ''' </summary>
        Public Function Fendatra_LeituraMemoriaFiscalPorReducao(ByVal inicial As String, ByVal final As String, _
                                    ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorReducao
            Dim caminho As String = "C:\Fendatra\"
            Dim tamBufferOutput As Integer
            Dim tamBufferEntrada As Integer = 50
            Dim bufferOutput As New StringBuilder(tamBufferEntrada)
            Dim destino As String = ""
            Dim retorno As Integer
            Dim tipoSaida As Integer
            If tipo_leitura = "C" Then
                tipoSaida = 0 '(consolidado)
                destino = caminho & "arquivo_lmfc.txt"
            Else
                tipoSaida = 2 '(simplificado)
                destino = caminho & "arquivo_lmfs.txt"
            End If
            If impressao = "S" Then
                tipoSaida = tipoSaida + 4
                retorno = EPSON_RelatorioFiscal_Leitura_MF(inicial, final, tipoSaida, bufferOutput, destino, tamBufferOutput, tamBufferEntrada)
                FuncoesAuxiliares.gravaLog("EPSON_RelatorioFiscal_Leitura_MF", "[" & inicial.ToString & "], [" & final.ToString & "], [" & tipoSaida & "], [" & bufferOutput.ToString & "], [" & destino & "], [" & tamBufferOutput & "], [" & tamBufferEntrada & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
                Fendatra_LeituraMemoriaFiscalPorReducao = ""
            Else
                'Obtem a leitura com log em arquivo e em memória
                tipoSaida = tipoSaida + 16
                retorno = EPSON_RelatorioFiscal_Leitura_MF(inicial, final, tipoSaida, bufferOutput, destino, tamBufferOutput, tamBufferEntrada)
                FuncoesAuxiliares.gravaLog("EPSON_RelatorioFiscal_Leitura_MF", "[" & inicial.ToString & "], [" & final.ToString & "], [" & tipoSaida & "], [" & bufferOutput.ToString & "], [" & destino & "], [" & tamBufferOutput & "], [" & tamBufferEntrada & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
                If retorno = 0 Then
                    Fendatra_LeituraMemoriaFiscalPorReducao = destino
                Else
                    Fendatra_LeituraMemoriaFiscalPorReducao = ""
                End If
            End If
        End Function

        ''' <summary>
        ''' Writes a mirror file either for a date range ("D", slashes removed, filter 0) or for any
        ''' other range kind with filter 2. The library gets the base name C:\Fendatra\espelho_mfd.
        ''' On success the method returns that name plus "_ESP.txt", without checking that the file
        ''' exists. The Fendatra_TrataRetorno call only logs the status; its result is discarded and
        ''' the raw code decides.
        ''' </summary>
        Public Function Fendatra_EspelhoMFD(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String) As String Implements IImpressora.Fendatra_EspelhoMFD
            Dim caminho As String = "C:\Fendatra\"
            Dim arquivo As String = caminho & "espelho_mfd"
            Dim retorno As Integer
            Dim tipoFiltros As Integer

            If tipo_filtros = "D" Then
                inicial = inicial.Replace("/", "")
                final = final.Replace("/", "")
                tipoFiltros = 0
            Else
                tipoFiltros = 2
            End If

            retorno = EPSON_Obter_Dados_MF_MFD(inicial, final, tipoFiltros, &HFFFF, 0, 0, arquivo)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_MF_MFD", "[" & inicial.ToString & "], [" & final.ToString & "], [" & tipoFiltros & "], [65535], [0], [0], [" & arquivo & "]", "0", "-", gravaLogI, LogType.Information)
            Fendatra_TrataRetorno(retorno)

            If retorno = 0 Then
                Return arquivo & "_ESP.txt"
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Generates an MF, MFD or TDM file and moves it to the name that
        ''' FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704 builds from the extension and the serial
        ''' number. Date filters ("D") are parsed by DateTime.Parse under the current culture and
        ''' rewritten as ddMMyyyy. Any other filter is allowed only for MF, with reduction numbers
        ''' padded to four digits ("7" becomes "0007"). Otherwise it throws NotSupportedException.
        ''' The result is the new path, or "" when generation or the move fails.
        ''' </summary>
        Public Function Fendatra_AtoCotepe1704(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String, ByVal tipo_geracao As Integer) As String Implements IImpressora.Fendatra_AtoCotepe1704
            Dim arquivo As String = "C:\Fendatra\arquivo_mfd"
            Dim extensao As String
            Dim convFiltros As Integer
            Dim tipoArq As Integer
            Dim tipoDestino As String

            If tipo_filtros = "D" Then
                inicial = DateTime.Parse(inicial).ToString("ddMMyyyy")
                final = DateTime.Parse(final).ToString("ddMMyyyy")
                convFiltros = 0
            Else
                If tipo_geracao = 0 Then
                    'Fitas MF, só são aceitos filtros pelo intervalo de reducoes
                    'Pra fita MF, os dias sao passados como CRZ
                    convFiltros = 1
                    inicial = inicial.PadLeft(4, "0")
                    final = final.PadLeft(4, "0")
                Else
                    Throw New System.NotSupportedException("Esta impressora não suporta a geração dos arquivos MFD ou TDM filtrando por COO.")
                End If
            End If

            ' The filter check runs first, so a non-date filter with an invalid tipo_geracao
            ' throws NotSupportedException before this ArgumentException is reached. The values 0,
            ' 1 and 2 map to library file types 1, 2 and 3.
            Select Case tipo_geracao
                Case 0
                    ' questao 21
                    'assinatura "PODE ESCOLHER O TIPO DO ARQUIVO ENTRE MF,
                    ' MFD E TDM, MAS O RETORNO NÃO É EXATAMENTE O TIPO QUE FOI PEDIDO"
                    tipoArq = 1
                    extensao = "MF"
                Case 1
                    tipoArq = 2
                    extensao = "MFD"
                Case 2
                    tipoArq = 3
                    extensao = "TDM"
                Case Else
                    Throw New System.ArgumentException("O tipo de geração especificado não é válido.")
            End Select

            ' If the serial-number read fails, "" is passed to the name builder, and generation
            ' still goes ahead.
            Dim numero_serie As String = Fendatra_NumeroSerieImpressora()
            tipoDestino = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704(extensao, numero_serie, "C:\Fendatra\")

            ' EAD is switched off before each export, here and in Fendatra_AtoCotepe1704Binario
            ' and Fendatra_Cat52. Its code is only logged.
            Dim retorno As Integer = EPSON_Config_Habilita_EAD(False)
            FuncoesAuxiliares.gravaLog("EPSON_Config_Habilita_EAD", "[False]", retorno.ToString, "-", gravaLogI, LogType.Information)
            retorno = EPSON_Obter_Dados_MF_MFD(inicial, final, convFiltros, 0, tipoArq, 0, arquivo)

            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_MF_MFD", "[" & inicial.ToString & "], [" & final.ToString & "], [" & convFiltros & "], [0], [" & tipoArq & "], [0], [" & arquivo & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
            Fendatra_TrataRetorno(retorno)
            ' The output looked for is the base name plus "_CTP.txt". If that file is absent, ""
            ' is returned even when the library reported 0. File.Move throws IOException when a
            ' file already exists at tipoDestino, and that exception reaches the caller.
            arquivo &= "_CTP.txt"
            If retorno = 0 AndAlso File.Exists(arquivo) Then
                File.Move(arquivo, tipoDestino)
                If File.Exists(tipoDestino) Then
                    Fendatra_AtoCotepe1704 = tipoDestino
                    GoTo Fim
                End If
            End If
            Fendatra_AtoCotepe1704 = ""
Fim:
        End Function

        ''' <summary>
        ''' Same flow as Fendatra_AtoCotepe1704, taking the filter and file type as enums. Any file
        ''' type other than MF or MFD falls through to TDM.
        ''' </summary>
        Public Function Fendatra_AtoCotepe1704Binario(ByVal inicial As String, ByVal final As String, _
                                                      ByVal tipo_filtros As TipoFiltroAtoCotepe1704, _
                                                      ByVal tipo_geracao As TipoArquivoAtoCotepe1704, _
                                                      ByVal destino_arquivos As String) As String Implements IImpressora.Fendatra_AtoCotepe1704Binario
            Dim arquivo As String = "C:\Fendatra\arquivo_mfd"
            Dim extensao As String
            Dim convFiltros As Integer
            Dim tipoArq As Integer
            Dim tipoDestino As String

            If tipo_filtros = TipoFiltroAtoCotepe1704.Data Then
                ' DateTime.Parse uses the current culture and throws FormatException on text it
                ' cannot read, before anything is sent to the printer.
                inicial = DateTime.Parse(inicial).ToString("ddMMyyyy")
                final = DateTime.Parse(final).ToString("ddMMyyyy")
                convFiltros = 0
            Else
                If tipo_geracao = TipoArquivoAtoCotepe1704.MF Then
                    'Fitas MF, só são aceitos filtros pelo intervalo de reducoes
                    'Pra fita MF, os dias sao passados como CRZ
                    convFiltros = 1
                    inicial = inicial.PadLeft(4, "0")
                    final = final.PadLeft(4, "0")
                Else
                    Throw New System.NotSupportedException("Esta impressora não suporta a geração dos arquivos MFD ou TDM filtrando por COO.")
                End If
            End If

            If tipo_geracao = TipoArquivoAtoCotepe1704.MF Then
                ' questao 21
                'assinatura "PODE ESCOLHER O TIPO DO ARQUIVO ENTRE MF,
                ' MFD E TDM, MAS O RETORNO NÃO É EXATAMENTE O TIPO QUE FOI PEDIDO"
                tipoArq = 1
                extensao = "MF"
            ElseIf tipo_geracao = TipoArquivoAtoCotepe1704.MFD Then
                tipoArq = 2
                extensao = "MFD"
            Else
                tipoArq = 3
                extensao = "TDM"
            End If

            Dim numero_serie As String = Fendatra_NumeroSerieImpressora()
            tipoDestino = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704(extensao, numero_serie, "C:\Fendatra\")

            Dim retorno As Integer = EPSON_Config_Habilita_EAD(False)
            FuncoesAuxiliares.gravaLog("EPSON_Config_Habilita_EAD", "[False]", retorno.ToString, "-", gravaLogI, LogType.Information)
            retorno = EPSON_Obter_Dados_MF_MFD(inicial, final, convFiltros, 0, tipoArq, 0, arquivo)

            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_MF_MFD", "[" & inicial.ToString & "], [" & final.ToString & "], [" & convFiltros & "], [0], [" & tipoArq & "], [0], [" & arquivo & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
            Fendatra_TrataRetorno(retorno)
            arquivo &= "_CTP.txt"
            If retorno = 0 AndAlso File.Exists(arquivo) Then
                File.Move(arquivo, tipoDestino)
                If File.Exists(tipoDestino) Then
                    Fendatra_AtoCotepe1704Binario = tipoDestino
                    GoTo Fim
                End If
            End If
            Fendatra_AtoCotepe1704Binario = ""
Fim:
        End Function


        ''' <summary>
        ''' Exports one day: the same date, slashes removed, is both start and end, with filter 0
        ''' and file type 3, the value the other exports use for TDM. Any non-zero code is shown to
        ''' the operator as no movement in the period, and "" is returned. On success the path is
        ''' the base name plus "_CTP.txt", not checked for existence and not renamed.
        ''' </summary>
        Public Function Fendatra_Cat52(ByVal data As String) As String Implements IImpressora.Fendatra_Cat52
            Dim caminho As String = "C:\Fendatra\"
            Dim retorno As Integer
            Dim arquivo As String = caminho & "ato_cotepe_cat_52"

            data = data.Replace("/", "")
            retorno = EPSON_Config_Habilita_EAD(False)
            FuncoesAuxiliares.gravaLog("EPSON_Config_Habilita_EAD", "[False]", retorno.ToString, "-", gravaLogI, LogType.Information)
            retorno = EPSON_Obter_Dados_MF_MFD(data, data, 0, 0, 3, 0, arquivo)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_MF_MFD", "[" & data.ToString & "], [" & data.ToString & "], [0], [0], [2], [0], [" & arquivo & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
            If retorno = 0 Then
                Fendatra_Cat52 = arquivo & "_CTP.txt"
            Else
                MsgBox("Não existe movimentação no período informado.")
                Fendatra_Cat52 = ""
            End If
        End Function

        ''' <summary>
        ''' Reads the journey flags at positions 65 and 67 of the 68-character buffer. When they are
        ''' "0" and "1", the same test used in Fendatra_LeituraXPendente, the day is opened instead
        ''' of an X reading being printed. A failed read returns 2 directly.
        ''' </summary>
        Public Function Fendatra_LeituraX() As Integer Implements IImpressora.Fendatra_LeituraX
            Dim retorno As Integer
            Dim bufferDadosJornada As New StringBuilder(68)
            retorno = EPSON_Obter_Dados_Jornada(bufferDadosJornada)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_Jornada", "[" & bufferDadosJornada.ToString & "]", retorno.ToString, "Lendo dados da jornada fiscal corrente;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Fendatra_LeituraX = 2
            Else
                If Mid(bufferDadosJornada.ToString, 65, 1) = "0" And Mid(bufferDadosJornada.ToString, 67, 1) = "1" Then
                    'abertura
                    retorno = EPSON_RelatorioFiscal_Abrir_Jornada()
                    Fendatra_LeituraX = Fendatra_TrataRetorno(retorno) 'atualiza arquivo de estado
                Else
                    retorno = EPSON_RelatorioFiscal_LeituraX()
                    Fendatra_LeituraX = Fendatra_TrataRetorno(retorno)
                End If
            End If
        End Function

        ''' <summary>
        ''' Issues the Z reduction with empty new date and time and 2 as the daylight-saving
        ''' argument, while the overload below sends 1 or 0 instead. The result is the mapped code
        ''' of the reduction call.
        ''' </summary>
        Public Function Fendatra_ReducaoZ() As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim buffer As New StringBuilder(5)
            Dim NovaData As String = ""
            Dim novoHorario As String = ""

            Return Fendatra_TrataRetorno(EPSON_RelatorioFiscal_RZ(NovaData, novoHorario, 2, buffer))
        End Function

        Public Function Fendatra_ReducaoZ(ByVal ativarHorarioVerao As Boolean) As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim buffer As New StringBuilder(5)
            Dim NovaData As String = ""
            Dim novoHorario As String = ""

            ' IIf returns Object, which converts to the Integer parameter, so True sends 1 and
            ' False sends 0.
            Return Fendatra_TrataRetorno(EPSON_RelatorioFiscal_RZ(NovaData, novoHorario, IIf(ativarHorarioVerao, 1, 0), buffer))
        End Function

        ''' <summary>
        ''' Prints free text as a managerial report. It checks the port, then clears an open card
        ''' voucher ("02"), managerial report ("04") or non-fiscal voucher ("05") without checking
        ''' those calls, before opening the report. The report index comes from the printer's table
        ''' when TipoRelatorio names one of the three reports registered in
        ''' Fendatra_IniciaComunicacao, otherwise from Totalizador, otherwise "01". A failed state
        ''' read returns 2, and any later refusal returns its mapped code without closing the
        ''' report.
        ''' </summary>
        Public Function Fendatra_RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, _
                                     ByVal TipoRelatorio As String) As Integer Implements IImpressora.Fendatra_RelatorioGerencial
            Dim retorno As Integer
            Dim totalizadorAux As String
            Dim bufferEstadoCupom As New StringBuilder(57)
            Dim bufferTotalizadores As New StringBuilder(421)
            Dim arrayLinhas As String()
            Dim Linha As String
            Dim i As Integer
            Dim posicaoInicio As Integer

            retorno = Fendatra_VerificaImpressoraLigada()
            FuncoesAuxiliares.gravaLog("Fendatra_VerificaImpressoraLigada", "-", retorno.ToString, "-", gravaLogI, LogType.Information)
            ' Fendatra_VerificaImpressoraLigada already returns a mapped code (0 or 1), and
            ' mapping it again leaves 1 as 1.
            If retorno <> 0 Then
                Return Fendatra_TrataRetorno(retorno)
            End If

            retorno = EPSON_Obter_Estado_Cupom(bufferEstadoCupom)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_Cupom", "[" & bufferEstadoCupom.ToString & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return 2
            End If

            If Mid(bufferEstadoCupom.ToString, 1, 2) = "02" Then 'This receipt is paid with a credit/debit card.
                EPSON_NaoFiscal_Fechar_CCD(True)
                FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Fechar_CCD", "[True]", "-", "Fechando comprovante de crédito ou débito", gravaLogI, LogType.Information)
            Else
                If Mid(bufferEstadoCupom.ToString, 1, 2) = "04" Then 'Non-fiscal receipt is open - Relatorio gerencial.
                    EPSON_NaoFiscal_Fechar_Relatorio_Gerencial(True)
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Fechar_Relatorio_Gerencial", "[True]", "-", "Fechando relatório gerencial", gravaLogI, LogType.Information)
                ElseIf Mid(bufferEstadoCupom.ToString, 1, 2) = "05" Then 'This is a non-fiscal document.
                    EPSON_NaoFiscal_Cancelar_Comprovante()
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Cancelar_Comprovante", "-", "-", "Cancelando último comprovante não fiscal;", gravaLogI, LogType.Information)
                End If
            End If

            totalizadorAux = Totalizador
            If String.IsNullOrEmpty(totalizadorAux) Then
                totalizadorAux = "01"
            End If
            retorno = EPSON_Obter_Tabela_Relatorios_Gerenciais(bufferTotalizadores)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Tabela_Relatorios_Gerenciais", "[]", retorno.ToString, "Buscando relatórios cadastrados;", gravaLogI, LogType.Information)
            If retorno = 0 Then
                posicaoInicio = -1
                Select Case TipoRelatorio
                    Case "identificacao_paf"
                        posicaoInicio = bufferTotalizadores.ToString().IndexOf("IDENT PAF-ECF")
                    Case "impressao_dav"
                        posicaoInicio = bufferTotalizadores.ToString().IndexOf("IMPRESSAO DAV")
                    Case "comprovante_doacao"
                        posicaoInicio = bufferTotalizadores.ToString().IndexOf("DOAÇÃO")
                End Select
                ' The index is the two characters just before the name in the table text: if
                ' "IMPRESSAO DAV" starts at position 40, positions 38 and 39 are taken. Requiring
                ' more than 1 keeps the Substring start at zero or above and also excludes the -1
                ' of a missing name. An unknown TipoRelatorio or a failed table read keeps the
                ' fallback index.
                If posicaoInicio > 1 Then
                    totalizadorAux = bufferTotalizadores.ToString().Substring(posicaoInicio - 2, 2)
                End If
            End If

            retorno = EPSON_NaoFiscal_Abrir_Relatorio_Gerencial(totalizadorAux)
            FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Abrir_Relatorio_Gerencial", "[01]", retorno.ToString, "Abrindo relatório gerencial;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return Fendatra_TrataRetorno(retorno)
            End If

            ' CRLF is folded into LF before splitting, so both line endings give the same lines.
            ' Lines over 56 characters are printed in 56-character pieces, so a 130-character line
            ' goes out as 56, 56 and 18. An empty line is printed as a single space. The report is
            ' closed with a paper cut only after every line is accepted.
            Texto = Texto.Replace(vbCrLf, vbLf)
            arrayLinhas = Split(Texto, vbLf)
            For i = 0 To UBound(arrayLinhas)
                Linha = arrayLinhas(i)
                If Len(Linha) > 56 Then
                    Do
                        retorno = ImprimirNoRelatorioGerencial(Left(Linha, 56))
                        FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Imprimir_Linha", "[" & Left(Linha, 56) & "]", retorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                        If retorno <> 0 Then
                            Return Fendatra_TrataRetorno(retorno)
                        End If
                        If Len(Linha) - 56 > 0 Then
                            Linha = Right(Linha, Len(Linha) - 56)
                        Else
                            Linha = ""
                        End If
                    Loop Until Linha = ""
                ElseIf Len(Linha) = 0 Then
                    retorno = ImprimirNoRelatorioGerencial(" ")
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Imprimir_Linha", "[ ]", retorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                    If retorno <> 0 Then
                        Return Fendatra_TrataRetorno(retorno)
                    End If
                Else
                    retorno = ImprimirNoRelatorioGerencial(Linha)
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Imprimir_Linha", "[" & Linha & "]", retorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                    If retorno <> 0 Then
                        Return Fendatra_TrataRetorno(retorno)
                    End If
                End If
            Next

            retorno = EPSON_NaoFiscal_Fechar_Relatorio_Gerencial(True)
            FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Fechar_Relatorio_Gerencial", "[True]", retorno.ToString, "Fechando o relatório gerencial;", gravaLogI, LogType.Information)
            Return Fendatra_TrataRetorno(retorno)
        End Function

        ''' <summary>
        ''' Prints one plain non-fiscal line and returns the raw library code, not mapped through
        ''' Fendatra_TrataRetorno.
        ''' </summary>
        Protected Overrides Function ImprimirTexto(ByVal texto As String) As Integer
            Return EPSON_NaoFiscal_Imprimir_Linha(texto)
        End Function

        ''' <summary>
        ''' The barcode type, height, width and position are fixed. The code is uppercased and
        ''' prefixed with "{A" before it is sent. The raw library result is returned, not a
        ''' Fendatra_TrataRetorno code.
        ''' </summary>
        Protected Overrides Function ImprimirCodigoBarras(codigo As String) As Integer
            Dim retorno As Integer = 0
            Dim tipoCodigo As Integer = 73
            Dim tipoCaracter As Integer = 0
            Dim posicao As Integer = 2
            Dim largura As Integer = 2
            Dim altura As Integer = 60
            Dim ConfiguraCodigo As String = String.Format("{{A{0}", UCase(codigo))


            retorno = EPSON_NaoFiscal_Imprimir_Codigo_Barras(tipoCodigo, altura, largura, posicao, tipoCaracter, ConfiguraCodigo)
            FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Imprimir_Codigo_Barras", String.Format("{{A{0}", UCase(codigo)), retorno.ToString, String.Empty, gravaLogI, LogType.Information)

            Return retorno
        End Function

        ''' <summary>
        ''' Builds one semicolon-separated record describing the last Z reduction. If the reduction
        ''' data, the ECF number, the serial number or the previous gross sale cannot be read, it
        ''' returns a message starting with "[ERRO]" instead of throwing. The rest comes from fixed
        ''' positions in the 1167-character reduction buffer, plus ICMS and ISS totals and rate
        ''' lists computed from its tax tables.
        ''' </summary>
        Public Function Fendatra_DadosUltimaReducao(ByVal StrCaminhoArquivo As String) As String Implements IImpressora.Fendatra_DadosUltimaReducao
            Dim bufferLastRZData As New StringBuilder(1167)
            Dim bufferLastBrutAmount As New StringBuilder(15)
            Dim bufferBrutAmount As New StringBuilder(15)
            Dim numeroSerie As String, numeroEcf As String
            Dim saida, stringAliquotas, stringIss, somaIcms, somaIss As String
            Dim i As Integer
            Dim liquidoIcms, liquidoIss As Double
            Dim impostosEpson As New List(Of ImpostoEpson)

            Dim retornoComando As Integer
            saida = ""
            stringIss = ""
            stringAliquotas = ""
            somaIss = ""
            somaIcms = ""

            liquidoIss = 0
            liquidoIcms = 0

            retornoComando = EPSON_Obter_Dados_Ultima_RZ(bufferLastRZData)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_Ultima_RZ", "[" & bufferLastRZData.ToString & "]", retornoComando.ToString, "-", gravaLogI, LogType.Information)
            ' The reduction read is judged by its code. The ECF and serial reads are judged by an
            ' empty result, and the gross-sale read by empty text in the previous-sale buffer
            ' rather than its code.
            If retornoComando <> 0 Then
                Return "[ERRO] Não foi possível carregar os dados da última Redução Z"
            End If

            numeroEcf = Fendatra_NumeroECF()
            FuncoesAuxiliares.gravaLog("Fendatra_NumeroECF", "-", numeroEcf, "-", gravaLogI, LogType.Information)
            If numeroEcf = "" Then
                Return "[ERRO] Não foi possível carregar o número do ECF da impressora"
            End If

            numeroSerie = Fendatra_NumeroSerieImpressora()
            FuncoesAuxiliares.gravaLog("Fendatra_NumeroSerieImpressora", "-", numeroSerie, "-", gravaLogI, LogType.Information)
            If numeroSerie = "" Then
                Return "[ERRO] Não foi possível carregar a série da impressora"
            End If

            retornoComando = EPSON_Obter_Venda_Bruta(bufferBrutAmount, bufferLastBrutAmount)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Venda_Bruta", "[" & bufferBrutAmount.ToString & "], [" & bufferLastBrutAmount.ToString & "]", retornoComando.ToString, "Obtendo valores de venda bruta da jornada atual e anterior;", gravaLogI, LogType.Information)

            If bufferLastBrutAmount.ToString = "" Then
                Return "[ERRO] Não foi possível carregar o valor de venda bruta da impressora"
            End If


            ' The tax table holds 24 slots: characters 258–377 split into 5-character rates, and
            ' characters 384–791 into 17-character bases, matched by index. Blank rate slots are
            ' skipped together with their bases. Each kept pair becomes an ImpostoEpson, and
            ' Fendatra_VerificaTruncamento runs once per record to decide rounding versus
            ' truncation.
            Dim arrayAliquotas As String() = FuncoesAuxiliares.SplitByLength(Mid(bufferLastRZData.ToString, 258, 120), 5)
            Dim arrayBases As String() = FuncoesAuxiliares.SplitByLength(Mid(bufferLastRZData.ToString, 384, 408), 17)

            For i = 0 To arrayAliquotas.Length - 1
                If Not String.IsNullOrEmpty(arrayAliquotas(i).Trim) Then
                    impostosEpson.Add(New ImpostoEpson(arrayAliquotas(i), arrayBases(i), Fendatra_VerificaTruncamento.Equals("A")))
                End If
            Next

            ' ICMS records add their base to liquidoIcms and their text to stringAliquotas, and
            ' all other records go to liquidoIss and stringIss, each list joined with "|". Exempt,
            ' non-incidence and substitution records are summed as well, since the split looks
            ' only at IsIcms.
            For i = 0 To impostosEpson.Count - 1
                If impostosEpson(i).IsIcms Then
                    liquidoIcms = liquidoIcms + impostosEpson(i).BaseCalculo
                    If String.IsNullOrEmpty(stringAliquotas) Then
                        stringAliquotas = impostosEpson(i).Format
                    Else
                        stringAliquotas = stringAliquotas & "|" & impostosEpson(i).Format
                    End If
                Else
                    liquidoIss = liquidoIss + impostosEpson(i).BaseCalculo
                    If String.IsNullOrEmpty(stringIss) Then
                        stringIss = impostosEpson(i).Format
                    Else
                        stringIss = stringIss & "|" & impostosEpson(i).Format
                    End If
                End If
            Next

            ' The totals become digit strings with two implied decimals: 1234.5 formats as
            ' "1.234,50" in a comma-decimal culture and becomes "123450".
            somaIcms = FormatNumber(liquidoIcms, 2).Replace(".", "").Replace(",", "")
            somaIss = FormatNumber(liquidoIss, 2).Replace(".", "").Replace(",", "")
            'monta string
            saida = saida & Mid(bufferLastRZData.ToString, 1, 8) & ":" & Mid(bufferLastRZData.ToString, 9, 6) & ";"
            'data de inclusao eh o numero da redução Z (questao 5)
            saida = saida & Right(bufferLastRZData.ToString, 8) & ";" 'Data REDUÇÃO
            ' Buffer fields are written in an order different from their positions: COO at
            ' characters 27–32 follows CRO at 33–38, and CRZ at 15–20 follows COO. Any change to a
            ' position must keep this output order.
            saida = saida & numeroEcf & ";" 'ECF
            saida = saida & numeroSerie & ";" 'Fabricação
            saida = saida & Mid(bufferLastRZData.ToString, 33, 6) & ";" 'CRO
            saida = saida & Mid(bufferLastRZData.ToString, 27, 6) & ";" 'COO
            saida = saida & Mid(bufferLastRZData.ToString, 15, 6) & ";" 'CRZ
            saida = saida & Mid(bufferLastRZData.ToString, 21, 6) & ";" 'CCF
            saida = saida & Mid(bufferLastRZData.ToString, 87, 18) & ";" 'venda bruta diaria
            saida = saida & bufferLastBrutAmount.ToString & ";" 'origem da proxima coluna questao 4
            saida = saida & Mid(bufferLastRZData.ToString, 105, 17) & ";" 'DESCONTO_CANCELAMENTO
            saida = saida & Mid(bufferLastRZData.ToString, 156, 17) & ";" 'ACRESCIMO_ICMS
            saida = saida & somaIcms & ";" 'TOTALIZADOR DE ICMS
            saida = saida & Mid(bufferLastRZData.ToString, 122, 17) & ";" 'DESCONTO_TOTALIZACAO_PARCIAL
            saida = saida & Mid(bufferLastRZData.ToString, 173, 17) & ";" 'ACRESCIMO ISS
            saida = saida & somaIss & ";" 'TOTALIZADOR DE ISS
            saida = saida & Mid(bufferLastRZData.ToString, 207, 17) & ";" 'GNF
            saida = saida & Mid(bufferLastRZData.ToString, 224, 17) & ";" 'CDC
            ' The two rate lists are the last fields. ISS is appended without a trailing
            ' separator, so a reduction with no ISS rates ends in ";".
            saida = saida & stringAliquotas & ";" 'STRING DAS ALIQUOTAS e BASES
            Return saida & stringIss
        End Function

        ''' <summary>
        ''' Returns 0 only when the state is "01". Passing 2 through Fendatra_TrataRetorno yields 1,
        ''' so a failed state read returns the same value as a receipt that is not open.
        ''' </summary>
        Public Function Fendatra_CupomFiscalAberto() As Integer Implements IImpressora.Fendatra_CupomFiscalAberto
            Dim bufferEstadoCupom As New StringBuilder(57)
            Dim retorno As Integer
            retorno = EPSON_Obter_Estado_Cupom(bufferEstadoCupom)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_Cupom", "[" & bufferEstadoCupom.ToString & "]", retorno.ToString, "Lendo informações do cupom atual;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Fendatra_CupomFiscalAberto = Fendatra_TrataRetorno(2)
            Else
                If Mid(bufferEstadoCupom.ToString, 1, 2) <> "01" Then  'The receipt is already open
                    Fendatra_CupomFiscalAberto = Fendatra_TrataRetorno(1) 'Não Está Aberto
                Else
                    Fendatra_CupomFiscalAberto = Fendatra_TrataRetorno(0) 'Está Aberto
                End If
            End If
        End Function

        ''' <summary>
        ''' Returns the printer clock as two parts joined by "###". The first part keeps characters
        ''' 1–4 and 7–8 of the buffer and drops 5–6, and the second part is characters 9–14. A
        ''' buffer "ABCDEFGHIJKLMN" gives "ABCDGH###IJKLMN". A failed read returns "", and a buffer
        ''' shorter than eight characters makes Substring throw.
        ''' </summary>
        Public Function Fendatra_DataHora() As String Implements IImpressora.Fendatra_DataHora
            Dim bufferHora As New StringBuilder(14)
            Dim retorno As Integer
            Dim data As String
            retorno = EPSON_Obter_Hora_Relogio(bufferHora)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Hora_Relogio", "[" & bufferHora.ToString & "]", retorno.ToString, "Lendo hora atual;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return ""
            End If
            data = bufferHora.ToString.Substring(0, 4) & bufferHora.ToString.Substring(6, 2)

            Return data & "###" & Mid(bufferHora.ToString, 9, 6)
        End Function

        ''' <summary>
        ''' Character 12 of the printer status is read as a digit. 8 or 2 maps to 0, and any other
        ''' digit maps to 1. A failed read returns 2 directly, and a non-digit at that position
        ''' makes CInt throw.
        ''' </summary>
        Public Function Fendatra_FimDePapel() As Integer Implements IImpressora.Fendatra_FimDePapel
            Dim bufferEstadoImpress As New StringBuilder(20)
            Dim retorno As Integer

            retorno = EPSON_Obter_Estado_Impressora(bufferEstadoImpress)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_Impressora", "[" & bufferEstadoImpress.ToString & "]", retorno.ToString, "Lendo estado da impressora;", gravaLogI, LogType.Information)
            If retorno = 0 Then
                If CInt(Mid(bufferEstadoImpress.ToString, 12, 1)) = 8 Or CInt(Mid(bufferEstadoImpress.ToString, 12, 1)) = 2 Then 'There is no paper in the printer.
                    Fendatra_FimDePapel = Fendatra_TrataRetorno(0)
                Else
                    Fendatra_FimDePapel = Fendatra_TrataRetorno(1)
                End If
            Else
                Fendatra_FimDePapel = 2
            End If
        End Function

        ''' <summary>
        ''' Treats character 12 of the printer status as bits: bit 1 or bit 4 set maps to 0. So 1, 4
        ''' and 5 report low paper, while 2 and 8, the out-of-paper values of Fendatra_FimDePapel,
        ''' do not. Unlike Fendatra_FimDePapel, a failed read falls through to 1, the same answer as
        ''' paper being fine.
        ''' </summary>
        Public Function Fendatra_PoucoPapel() As Integer Implements IImpressora.Fendatra_PoucoPapel
            Dim bufferEstadoImpress As New StringBuilder(20)
            Dim retorno As Integer
            Dim valorBit As Integer

            retorno = EPSON_Obter_Estado_Impressora(bufferEstadoImpress)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_Impressora", "[" & bufferEstadoImpress.ToString & "]", retorno.ToString, "Lendo estado da impressora;", gravaLogI, LogType.Information)
            If retorno = 0 Then
                valorBit = CInt(Mid(bufferEstadoImpress.ToString, 12, 1))
                If (valorBit And 1) = 1 OrElse (valorBit And 4) = 4 Then 'Near end of paper
                    Fendatra_PoucoPapel = Fendatra_TrataRetorno(0)
                    Exit Function
                End If
            End If
            Fendatra_PoucoPapel = Fendatra_TrataRetorno(1)
        End Function

        ''' <summary>
        ''' Checks characters 65 and 67 of the journey data: both "0" maps to 0, any other pair maps
        ''' to 1, and a failed read returns 2. Fendatra_LeituraXPendente reads the same buffer, so
        ''' the pair "0","1" counts as blocked here and as an X reading pending there.
        ''' </summary>
        Public Function Fendatra_ImpressoraBloqueada() As Integer Implements IImpressora.Fendatra_ImpressoraBloqueada
            Dim retorno As Integer
            Dim bufferDadosJornada As New StringBuilder(68)
            retorno = EPSON_Obter_Dados_Jornada(bufferDadosJornada)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_Jornada", "[" & bufferDadosJornada.ToString & "]", retorno.ToString, "Lendo dados da jornada fiscal atual;", gravaLogI, LogType.Information)
            If retorno = 0 Then
                If Mid(bufferDadosJornada.ToString, 65, 1) = "0" And Mid(bufferDadosJornada.ToString, 67, 1) = "0" Then
                    Fendatra_ImpressoraBloqueada = Fendatra_TrataRetorno(0) 'Ok nao esta bloqueada
                Else
                    Fendatra_ImpressoraBloqueada = Fendatra_TrataRetorno(1) 'Esta bloqueada
                    Exit Function
                End If
            Else
                Fendatra_ImpressoraBloqueada = 2 'Erro de comunicação com a impressora.
            End If
        End Function

        ''' <summary>
        ''' Returns 0 for the same pair, "0" at 65 and "1" at 67, that makes Fendatra_LeituraX open
        ''' the journey instead of printing an X reading. Any other pair maps to 1.
        ''' </summary>
        Public Function Fendatra_LeituraXPendente() As Integer Implements IImpressora.Fendatra_LeituraXPendente
            Dim retorno As Integer
            Dim bufferDadosJornada As New StringBuilder(68)
            retorno = EPSON_Obter_Dados_Jornada(bufferDadosJornada)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_Jornada", "[" & bufferDadosJornada.ToString & "]", retorno.ToString, "Lendo dados da jornada fiscal atual;", gravaLogI, LogType.Information)
            If retorno = 0 Then
                If Mid(bufferDadosJornada.ToString, 65, 1) = "0" And Mid(bufferDadosJornada.ToString, 67, 1) = "1" Then
                    Fendatra_LeituraXPendente = Fendatra_TrataRetorno(0)
                Else
                    Fendatra_LeituraXPendente = Fendatra_TrataRetorno(1)
                    Exit Function
                End If
            Else
                Fendatra_LeituraXPendente = 2 'Erro de comunicação com a impressora.
            End If
        End Function

        Public Function Fendatra_NumeroCupomFiscal() As String Implements IImpressora.Fendatra_NumeroCupomFiscal
            Dim retorno As Integer
            Dim numeroCupom As String
            Dim bufferContadores As New StringBuilder(84)
            retorno = EPSON_Obter_Contadores(bufferContadores)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Contadores", "[" & bufferContadores.ToString & "]", retorno.ToString, "Lendo o valor dos contadores;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return ""
            Else
                ' The first six characters of the counters are the same field
                ' Fendatra_ObterContador returns for "COO".
                numeroCupom = Mid(bufferContadores.ToString, 1, 6)
                Return numeroCupom
            End If
        End Function

        ''' <summary>
        ''' Passes the first three characters of the store/ECF buffer, with width 4, to
        ''' FuncoesAuxiliares.strZero. Fendatra_DadosUltimaReducao treats the "" from a failed read
        ''' as an error.
        ''' </summary>
        Public Function Fendatra_NumeroECF() As String Implements IImpressora.Fendatra_NumeroECF
            Dim retorno As Integer
            Dim bufferNumeroECFLoja As New StringBuilder(7)
            retorno = EPSON_Obter_Numero_ECF_Loja(bufferNumeroECFLoja)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Numero_ECF_Loja", "[" & bufferNumeroECFLoja.ToString & "]", retorno.ToString, "Lendo os números da loja e da impressora;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return ""
            Else
                Return FuncoesAuxiliares.strZero(Mid(bufferNumeroECFLoja.ToString, 1, 3), 4)
            End If
        End Function

        ''' <summary>
        ''' The serial number is the first 20 characters, trimmed. Both Ato Cotepe exports and
        ''' Fendatra_DadosUltimaReducao call this, and only the last rejects "".
        ''' </summary>
        Public Function Fendatra_NumeroSerieImpressora() As String Implements IImpressora.Fendatra_NumeroSerieImpressora
            Dim retorno As Integer
            Dim bufferDadosImpressora As New StringBuilder(108)
            retorno = EPSON_Obter_Dados_Impressora(bufferDadosImpressora)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_Impressora", "[" & bufferDadosImpressora.ToString & "]", retorno.ToString, "Lendo os dados de serialização da impressora;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return ""
            Else
                Return Trim(Mid(bufferDadosImpressora.ToString, 1, 20))
            End If
        End Function

        ''' <summary>
        ''' Returns 0 when characters 65 and 66 of the journey data are both "1". Character 67,
        ''' which the other journey checks use, is not examined here.
        ''' </summary>
        Public Function Fendatra_ReducaoZPendente() As Integer Implements IImpressora.Fendatra_ReducaoZPendente
            Dim retorno As Integer
            Dim bufferDadosJornada As New StringBuilder(68)
            retorno = EPSON_Obter_Dados_Jornada(bufferDadosJornada)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Dados_Jornada", "[" & bufferDadosJornada.ToString & "]", retorno.ToString, "Lendo dados da jornada fiscal atual;", gravaLogI, LogType.Information)
            If retorno = 0 Then
                If Mid(bufferDadosJornada.ToString, 65, 1) = "1" And Mid(bufferDadosJornada.ToString, 66, 1) = "1" Then
                    Fendatra_ReducaoZPendente = Fendatra_TrataRetorno(0)
                Else
                    Fendatra_ReducaoZPendente = Fendatra_TrataRetorno(1)
                End If
            Else
                Fendatra_ReducaoZPendente = 2 'Erro de comunicação com a impressora.
            End If
        End Function

        Public Function Fendatra_Reinicio() As String Implements IImpressora.Fendatra_Reinicio
            Dim retorno As Integer
            Dim bufferContadores As New StringBuilder(84)
            retorno = EPSON_Obter_Contadores(bufferContadores)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Contadores", "[" & bufferContadores.ToString & "]", retorno.ToString, "Lendo o valor dos contadores;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return ""
            Else
                ' Characters 13–18 are the same field Fendatra_ObterContador returns for "CRO".
                Return Mid(bufferContadores.ToString, 13, 6)
            End If
        End Function

        ''' <summary>
        ''' Reads the subtotal of the open document, fiscal ("01") or non-fiscal ("05"). For any
        ''' other state nothing is read, the buffer stays empty and "" is returned. The buffer holds
        ''' whole cents, rewritten with a point: "5" gives "0.05", "45" gives "0.45", "1234" gives
        ''' "12.34". CInt throws on non-integer text or a value beyond Integer's range.
        ''' </summary>
        Public Function Fendatra_SubTotal() As String Implements IImpressora.Fendatra_SubTotal
            Dim bufferEstadoCupom As New StringBuilder(57)
            Dim retorno As Integer
            Dim bufferSubTotal As New StringBuilder(22)
            retorno = EPSON_Obter_Estado_Cupom(bufferEstadoCupom)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Estado_Cupom", "[" & bufferEstadoCupom.ToString & "]", retorno.ToString, "Lendo informações do cupom atual;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return ""
            Else
                If Mid(bufferEstadoCupom.ToString, 1, 2) = "01" Then 'The receipt is already open
                    retorno = EPSON_Fiscal_Obter_SubTotal(bufferSubTotal)
                    FuncoesAuxiliares.gravaLog("EPSON_Fiscal_Obter_SubTotal", "[" & bufferSubTotal.ToString & "]", retorno.ToString, "Recuperando subtotal do ticket;", gravaLogI, LogType.Information)
                ElseIf Mid(bufferEstadoCupom.ToString, 1, 2) = "05" Then 'This is a non-fiscal document.
                    retorno = EPSON_NaoFiscal_Obter_SubTotal(bufferSubTotal)
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Obter_SubTotal", "[" & bufferSubTotal.ToString & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
                End If

                'Recupera o subtotal do cupom
                If Trim(bufferSubTotal.ToString) = "" Then
                    Fendatra_SubTotal = ""
                    Exit Function
                Else
                    Dim valorInteiro As Integer = CInt(bufferSubTotal.ToString)
                    If valorInteiro < 10 Then 'centavos
                        Return "0.0" & valorInteiro.ToString
                    ElseIf valorInteiro < 100 Then 'centavos
                        Return "0." & valorInteiro.ToString
                    ElseIf valorInteiro >= 100 Then 'Reais e centavos
                        Return Left(valorInteiro.ToString, valorInteiro.ToString.Length - 2) & "." & Right(valorInteiro.ToString, 2)
                    Else
                        Return bufferSubTotal.ToString
                    End If
                End If
            End If
        End Function

        ''' <summary>
        ''' Returned trimmed, as the library wrote it, without the decimal point that
        ''' Fendatra_SubTotal inserts.
        ''' </summary>
        Public Function Fendatra_GrandeTotal() As String Implements IImpressora.Fendatra_GrandeTotal
            Dim bufferGrandeTotal As New StringBuilder(18)
            Dim retorno As Integer
            retorno = EPSON_Obter_GT(bufferGrandeTotal)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_GT", "[" & bufferGrandeTotal.ToString & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return ""
            Else
                Return Trim(bufferGrandeTotal.ToString)
            End If
        End Function

        ''' <summary>
        ''' Returns one six-character counter from the counters buffer. The name is trimmed and
        ''' uppercased, so " coo " works. The eight names map to consecutive six-character slots
        ''' from offset 0 (COO) to 42 (CCF). An unknown name throws ArgumentException, but only
        ''' after a successful read; a failed read returns "" for any name.
        ''' </summary>
        Public Function Fendatra_ObterContador(ByVal contador As String) As String Implements IImpressora.Fendatra_ObterContador
            Dim bufferContadores As New StringBuilder(84)
            Dim retorno As Integer
            retorno = EPSON_Obter_Contadores(bufferContadores)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Contadores", "[" & bufferContadores.ToString & "]", retorno.ToString, "-", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return ""
            Else
                contador = contador.Trim().ToUpper()
                Select Case contador
                    Case "COO"
                        Return bufferContadores.ToString.Substring(0, 6)
                    Case "CRZ"
                        Return bufferContadores.ToString.Substring(6, 6)
                    Case "CRO"
                        Return bufferContadores.ToString.Substring(12, 6)
                    Case "GNF"
                        Return bufferContadores.ToString.Substring(18, 6)
                    Case "CDC"
                        Return bufferContadores.ToString.Substring(24, 6)
                    Case "NFC"
                        Return bufferContadores.ToString.Substring(30, 6)
                    Case "GRG"
                        Return bufferContadores.ToString.Substring(36, 6)
                    Case "CCF"
                        Return bufferContadores.ToString.Substring(42, 6)
                    Case Else
                        Throw New ArgumentException("O contador especificado não é válido.")
                End Select
            End If

        End Function

        ''' <summary>
        ''' Returns the current gross sale with two decimals and no thousands separator: "123456"
        ''' gives 1234.56, formatted "1.234,56" in a comma-decimal culture and returned as
        ''' "1234,56". Integer.Parse accepts at most 2147483647, so a larger buffer throws
        ''' OverflowException, and non-digit text throws FormatException.
        ''' </summary>
        Public Function Fendatra_VendaBruta() As String Implements IImpressora.Fendatra_VendaBruta
            Dim bufferBrutAmount As New StringBuilder(15)
            Dim bufferLastBrutAmount As New StringBuilder(15)
            Dim retorno As Integer
            Dim valor As Double

            retorno = EPSON_Obter_Venda_Bruta(bufferBrutAmount, bufferLastBrutAmount)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Venda_Bruta", "[" & bufferBrutAmount.ToString & "], [" & bufferLastBrutAmount.ToString & "]", retorno, "-", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return ""
            Else
                valor = Integer.Parse(bufferBrutAmount.ToString) / 100
                Return FormatNumber(valor, 2).Replace(".", "")
            End If
        End Function

        ''' <summary>
        ''' Gives "A" when the library reports mode "S", and "T" for any other mode or a failed
        ''' query. Fendatra_DadosUltimaReducao hands "A" to ImpostoEpson as the choice to round tax
        ''' values, and any other answer makes them truncated.
        ''' </summary>
        Public Function Fendatra_VerificaTruncamento() As String Implements IImpressora.Fendatra_VerificaTruncamento
            Dim bufferModo As New StringBuilder(1)
            Dim bufferFabPropria As New StringBuilder(1)
            Dim retorno As Integer

            retorno = EPSON_Obter_Arredonda_Trunca_Fabricacao(bufferModo, bufferFabPropria)
            FuncoesAuxiliares.gravaLog("EPSON_Obter_Arredonda_Trunca_Fabricacao", "[" & bufferModo.ToString & "], [" & bufferFabPropria.ToString & "]", retorno, "-", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Fendatra_VerificaTruncamento = "T"
                Exit Function
            End If

            If bufferModo.ToString.Equals("S") Then
                Fendatra_VerificaTruncamento = "A"
            Else
                Fendatra_VerificaTruncamento = "T"
            End If
        End Function

        ''' <summary>
        ''' The same call switches daylight saving either way, so it is sent only when the current
        ''' state differs from ativar. When the state already matches, nothing is sent and False is
        ''' returned, because retorno keeps its initial 1. True means a switch was sent and
        ''' accepted. A failed state read leaves the status False.
        ''' </summary>
        Public Function Fendatra_ConfigurarHorarioVerao(ByVal ativar As Boolean) As Boolean Implements IImpressora.Fendatra_ConfigurarHorarioVerao
            Dim retorno As Integer = 1, statusHorarioVerao As Boolean
            EPSON_Obter_Estado_Horario_Verao(statusHorarioVerao)

            If statusHorarioVerao Then
                If Not ativar Then
                    retorno = EPSON_Config_Horario_Verao()
                End If
            Else
                If ativar Then
                    retorno = EPSON_Config_Horario_Verao()
                End If
            End If

            Return retorno = 0
        End Function

        ''' <summary>
        ''' A failed read reports False, the same answer as daylight saving being off.
        ''' </summary>
        Public Function Fendatra_HorarioVerao() As Boolean Implements IImpressora.Fendatra_HorarioVerao
            Dim ret As Integer
            Dim ativo As Boolean

            ret = EPSON_Obter_Estado_Horario_Verao(ativo)
            If ret = 0 Then
                Return ativo
            End If

            Return False
        End Function

        ''' <summary>
        ''' The 19-space string is handed to the library and then parsed by
        ''' CalcularPercentualMemoriaFiscalDisponivel, which produces the value returned.
        ''' </summary>
        Public Function FendatraRecuperarPercentualMemoriaFiscalDisponivel() As Decimal _
            Implements IImpressora.FendatraRecuperarPercentualMemoriaFiscalDisponivel

            Dim percentualDisponivel As Decimal = 100
            Dim memoriaTotal As String = Space(19)
            Dim retorno As Integer

            retorno = EPSON_Obter_Estado_Memoria_Fiscal(memoriaTotal)
            percentualDisponivel = CalcularPercentualMemoriaFiscalDisponivel(memoriaTotal)
            Return percentualDisponivel
        End Function

        ''' <summary>
        ''' Prints a non-fiscal voucher: one item on totalizador for the sum of all amounts, then
        ''' each payment, optional free text and the close. FormaPagamento and valor are parallel
        ''' "###" lists, and "10.00###5.50" gives a total of 15.5, sent as "1550". Unlike
        ''' Fendatra_FechaCupom, zero amounts are sent as payments too, and &lt;B&gt; tags stay in
        ''' the text.
        ''' </summary>
        Public Function Fendatra_CupomNaoFiscalNaoVinculado(ByVal totalizador As String, ByVal valor As String, _
                                        ByVal FormaPagamento As String, ByVal IndiceVinculado As String, _
                                        ByVal TextoLivre As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalNaoVinculado
            Dim arrayFormasPagamento As String() = Split(FormaPagamento, "###")
            Dim arrayValoresFormasPagamento As String() = Split(valor, "###")
            Dim valorTotal As Double = 0
            For index As Integer = 0 To arrayValoresFormasPagamento.Length - 1
                valorTotal += CDbl(arrayValoresFormasPagamento(index).Replace(".", ","))
            Next
            Dim retorno As Integer
            Dim valorInte, descricao1, descricao2 As String

            retorno = EPSON_NaoFiscal_Abrir_Comprovante("", "", "", "", 1)
            FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Abrir_Comprovante", "[], [], [], [], [1]", retorno.ToString, "Retorno da impressora; Cupom não fiscal.", gravaLogI, LogType.Information)
            ' Every failure path passes 1 to Fendatra_TrataRetorno, so the caller gets 1 whatever
            ' the library code was. No cancel is sent, so the voucher stays as the printer left
            ' it.
            If retorno <> 0 Then
                Return Fendatra_TrataRetorno(1)
            End If
            valorInte = FormatNumber(valorTotal, 2).Replace(".", "").Replace(",", "")
            retorno = EPSON_NaoFiscal_Vender_Item(totalizador, valorInte, 2)
            FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Vender_Item", "[" & totalizador & "], [" & FormatNumber(valorTotal, 2).Replace(".", "").Replace(",", "") & "], [2]", retorno.ToString, "Retorno da impressora;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                Return Fendatra_TrataRetorno(1)
            End If

            ' retorno is 0 on entry, so payments are sent in order until the first refusal. The
            ' loop then exits and 1 is returned.
            For index As Integer = 0 To arrayValoresFormasPagamento.Length - 1
                If retorno = 0 Then
                    valorInte = FormatNumber(CDbl(arrayValoresFormasPagamento(index).Replace(".", ",")), 2).Replace(".", "").Replace(",", "")
                    descricao1 = ""
                    descricao2 = ""
                    retorno = EPSON_NaoFiscal_Pagamento(arrayFormasPagamento(index), valorInte, 2, descricao1, descricao2)
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Pagamento", "[" & arrayFormasPagamento(index) & "], [" & valorInte & "], [2], [], []", retorno.ToString, "Retorno da impressora;", gravaLogI, LogType.Information)
                Else
                    Exit For
                End If
            Next
            If retorno <> 0 Then
                Return Fendatra_TrataRetorno(1)
            End If

            'Imprimindo o texto complementar
            If Not String.IsNullOrEmpty(TextoLivre) Then
                ' Same "<br>"/"<BR>" handling and 448-character cap as the footer in
                ' Fendatra_FechaCupom, counted after the replacements. The print result is not
                ' checked.
                TextoLivre = TextoLivre.Replace("<br>", "<BR>")
                TextoLivre = TextoLivre.Replace("<BR>", vbCrLf)
                TextoLivre = TextoLivre.Replace("\n", "")
                If (TextoLivre.Length > 448) Then
                    TextoLivre = TextoLivre.Substring(0, 448)
                End If
                EPSON_Fiscal_Imprimir_MensagemEX(TextoLivre)
            End If

            ' The close cuts paper, and its mapped code is the result whenever every earlier step
            ' succeeded.
            retorno = EPSON_NaoFiscal_Fechar_Comprovante(True)
            Return Fendatra_TrataRetorno(retorno)
        End Function

        ''' <summary>
        ''' Opens a card voucher for one payment, prints Texto and closes it. The amount becomes
        ''' digits with two implied decimals, as in Fendatra_FechaCupom. NumeroCupom is set to "1"
        ''' before the open, where it fills the Parcelas parameter, and it is then reused to hold
        ''' each printed piece, so the caller's value does not reach the library.
        ''' </summary>
        Public Function Fendatra_CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, _
                                               ByVal Texto As String, ByVal NumeroCupom As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalVinculado
            Dim retorno As Integer

            ValorForma = Replace(ValorForma, ".", ",")
            ValorForma = FormatNumber(ValorForma, 2)
            ValorForma = Replace(ValorForma, ",", "")
            ValorForma = Replace(ValorForma, ".", "")
            NumeroCupom = CStr(1)
            retorno = EPSON_NaoFiscal_Abrir_CCD(FormaPagamento, ValorForma, 2, NumeroCupom)
            FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Abrir_CCD", "[" & FormaPagamento & "], [" & ValorForma & "] ,[2], [1]", retorno.ToString, "Abrindo comprovante de crédito ou débito;", gravaLogI, LogType.Information)
            If retorno <> 0 Then
                FuncoesAuxiliares.gravaLog("Fendatra_TrataRetorno", "[" & retorno & "]", "-", "-", gravaLogI, LogType.Information)
                Fendatra_CupomNaoFiscalVinculado = Fendatra_TrataRetorno(retorno)
                Exit Function
            End If

            Texto = Texto.Replace(vbCrLf, vbLf)
            Dim auxArray As String() = Split(Texto, vbLf)
            Dim Linha As String
            Dim i As Integer

            ' Lines are split as in Fendatra_RelatorioGerencial, into 56-character pieces with a
            ' space for an empty line, but are sent straight to EPSON_NaoFiscal_Imprimir_Linha.
            ' The first refusal returns its mapped code without closing the voucher.
            For i = 0 To UBound(auxArray)
                Linha = auxArray(i)
                If Len(Linha) > 56 Then
                    Do
                        NumeroCupom = Left(Linha, 56)
                        retorno = EPSON_NaoFiscal_Imprimir_Linha(NumeroCupom)
                        FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Imprimir_Linha", "[" & Left(Linha, 56) & "]", retorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                        If retorno <> 0 Then
                            Fendatra_CupomNaoFiscalVinculado = Fendatra_TrataRetorno(retorno)
                            Exit Function
                        End If
                        If Len(Linha) - 56 > 0 Then
                            Linha = Right(Linha, Len(Linha) - 56)
                        Else
                            Linha = ""
                        End If
                    Loop Until Linha = ""
                ElseIf Len(Linha) = 0 Then
                    NumeroCupom = " "
                    retorno = EPSON_NaoFiscal_Imprimir_Linha(NumeroCupom)
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Imprimir_Linha", "[ ]", retorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                    If retorno <> 0 Then
                        Fendatra_CupomNaoFiscalVinculado = Fendatra_TrataRetorno(retorno)
                        Exit Function
                    End If
                Else
                    retorno = EPSON_NaoFiscal_Imprimir_Linha(Linha)
                    FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Imprimir_Linha", "[" & Linha & "]", "-", "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                    If retorno <> 0 Then
                        Fendatra_CupomNaoFiscalVinculado = Fendatra_TrataRetorno(retorno)
                        Exit Function
                    End If
                End If
            Next

            retorno = EPSON_NaoFiscal_Fechar_CCD(True)
            FuncoesAuxiliares.gravaLog("EPSON_NaoFiscal_Fechar_CCD", "[True]", retorno.ToString, "-", gravaLogI, LogType.Information)
            Fendatra_CupomNaoFiscalVinculado = Fendatra_TrataRetorno(retorno)
        End Function

        ''' <summary>
        ''' Accepts only an amount with exactly one "." and two digits after it: "150.00" goes out
        ''' as "15000" with 2 decimals, while "150", "150.5" and "1.500.00" return 1. A non-positive
        ''' amount also returns 1, through Fendatra_TrataRetorno. CDbl runs first, so non-numeric
        ''' text throws instead of returning 1.
        ''' </summary>
        Public Function Fendatra_Sangria(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Sangria
            Dim retorno As Integer
            Dim valorTotal As Double = CDbl(valor)
            Dim valorInte As String

            If valorTotal > 0 Then
                Dim valorSeparado As String() = Split(valor, ".")
                If UBound(valorSeparado) <> 1 Then
                    Fendatra_Sangria = Fendatra_TrataRetorno(1)
                    Exit Function
                End If
                If valorSeparado(1).Length <> 2 Then
                    Fendatra_Sangria = Fendatra_TrataRetorno(1)
                    Exit Function
                End If

                valorInte = Join(valorSeparado, "")
                retorno = EPSON_NaoFiscal_Sangria(valorInte, Len(valorSeparado(1)))
                Fendatra_Sangria = Fendatra_TrataRetorno(retorno)
            Else
                Fendatra_Sangria = Fendatra_TrataRetorno(1)
                Exit Function
            End If
        End Function

        Public Function Fendatra_Suprimento(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Suprimento
            Dim retorno As Integer
            Dim valorTotal As Double = CDbl(valor)
            Dim valorInte As String

            ' Same format rule as Fendatra_Sangria. A non-positive amount returns 1 directly,
            ' without the status logging that Fendatra_TrataRetorno would add.
            If valorTotal > 0 Then
                Dim valorSeparado As String() = Split(valor, ".")
                If UBound(valorSeparado) <> 1 Then
                    Fendatra_Suprimento = Fendatra_TrataRetorno(1)
                    Exit Function
                End If
                If valorSeparado(1).Length <> 2 Then
                    Fendatra_Suprimento = Fendatra_TrataRetorno(1)
                    Exit Function
                End If

                valorInte = Join(valorSeparado, "")
                ' The decimal count is always 2 here, since the checks above allow only two digits
                ' after the point.
                retorno = EPSON_NaoFiscal_Fundo_Troco(valorInte, Len(valorSeparado(1)))
                Fendatra_Suprimento = Fendatra_TrataRetorno(retorno)
            Else
                Fendatra_Suprimento = 1
                Exit Function
            End If
        End Function

        ''' <summary>
        ''' Tries the drawer up to ten times, waiting 500 ms after each refusal, including the last
        ''' one. A drawer that never answers holds the caller for about five seconds. The final code
        ''' is mapped.
        ''' </summary>
        Public Function Fendatra_AbreGaveta() As Integer Implements IImpressora.Fendatra_AbreGaveta
            Dim retorno As Integer
            Dim CountSleep As Integer = 0

            Do
                retorno = EPSON_Impressora_Abrir_Gaveta()
                FuncoesAuxiliares.gravaLog("EPSON_Impressora_Abrir_Gaveta", "-", retorno.ToString, "-", gravaLogI, LogType.Information)
                If retorno = 0 Then Exit Do
                Threading.Thread.Sleep(500)
                CountSleep += 1
            Loop While CountSleep <= 9

            Fendatra_AbreGaveta = Fendatra_TrataRetorno(retorno)
        End Function

        ''' <summary>
        ''' Sends nothing to the printer. It reports 0 after the status logging done by
        ''' Fendatra_TrataRetorno.
        ''' </summary>
        Public Function Fendatra_Autenticacao() As Integer Implements IImpressora.Fendatra_Autenticacao
            Fendatra_Autenticacao = Fendatra_TrataRetorno(0)
        End Function

        Private Function CalcularPercentualMemoriaFiscalDisponivel(ByVal memoriaTotal As String) As Decimal
            Dim capacidadeTotal As Double = (Convert.ToDouble(Mid(memoriaTotal, 1, 9))) / 1024 / 1024
            Dim capacidadeUsada As Double = (Convert.ToDouble(Mid(memoriaTotal, 10, 18))) / 1024 / 1024
            Dim percentualUsado As Decimal = New Decimal(capacidadeUsada * 100 / capacidadeTotal)

            Return System.Math.Round((New Decimal(100) - percentualUsado), 2)
        End Function

        ''' <summary>
        ''' Registers a linked payment method in the slot after the last used one. The name is
        ''' trimmed and cut to 15 characters, and an empty name sends nothing and returns 1. The
        ''' payment table is read as 44-character records whose characters 3–17 hold the
        ''' description. The two-digit number of the last described record is kept, so "04" gives 5,
        ''' which strZero receives with width 2.
        ''' </summary>
        Public Function Fendatra_CadastraFormaPagamento(ByVal FormaPagamento As String) As Integer Implements IImpressora.Fendatra_CadastraFormaPagamento
            Dim retorno As Integer = 1
            Dim bufferTotalizadores As New StringBuilder(881)
            Dim linha As String = ""

            FormaPagamento = Trim(FormaPagamento)
            If FormaPagamento <> "" Then
                If FormaPagamento.Length > 15 Then
                    FormaPagamento = FormaPagamento.Substring(0, 15)
                End If

                retorno = EPSON_Obter_Tabela_Pagamentos(bufferTotalizadores)
                FuncoesAuxiliares.gravaLog("EPSON_Obter_Tabela_Pagamentos", "[" & bufferTotalizadores.ToString & "]", retorno.ToString, "Lendo tabela de pagamentos;", gravaLogI, LogType.Information)

                If retorno = 0 Then
                    ' Each pass drops the first 44 characters. The buffer must hold whole
                    ' 44-character records, or Remove throws ArgumentOutOfRangeException on the
                    ' remainder.
                    Do While bufferTotalizadores.ToString() <> ""
                        If Trim(bufferTotalizadores.ToString.Substring(2, 15)) <> "" Then
                            linha = bufferTotalizadores.ToString.Substring(0, 2)
                        End If
                        bufferTotalizadores.Remove(0, 44)
                    Loop

                    ' If no record has a description, linha is still "" and Convert.ToInt32 throws
                    ' FormatException.
                    Dim number As String = (Convert.ToInt32(linha) + 1).ToString
                    number = FuncoesAuxiliares.strZero(number, 2)
                    retorno = EPSON_Config_Forma_Pagamento(True, number, FormaPagamento)
                    FuncoesAuxiliares.gravaLog("EPSON_Config_Forma_Pagamento", "[True], [" & number & "], [" & FormaPagamento.ToString & "]", retorno.ToString, "Adicionando um meio de pagamento;", gravaLogI, LogType.Information)
                End If
            End If
            Fendatra_CadastraFormaPagamento = Fendatra_TrataRetorno(retorno)
        End Function


        Friend Function ImprimeEspelhoMFD() As Integer

        End Function

        ''' <summary>
        ''' Holds one tax record from the last Z reduction: its kind, taken from the record's
        ''' prefix, its base, its rate and a computed tax value. The constructor sets every value
        ''' once.
        ''' </summary>
        Private Class ImpostoEpson
            Public ReadOnly Property Aliquota As Double
            Public ReadOnly Property BaseCalculo As Double
            Public ReadOnly Property Valor As Double
            Public ReadOnly Property IsIcms As Boolean
            Public ReadOnly Property IsIsencao As Boolean
            Public ReadOnly Property IsNaoIncidencia As Boolean
            Public ReadOnly Property IsSubstituicaoTributaria As Boolean
            ''' <summary>
            ''' A record is taxed unless it is exempt, non-incidence or substitution, so records
            ''' starting with "T" or "S" count as taxed.
            ''' </summary>
            Public ReadOnly Property IsTributado As Boolean
                Get
                    Return Not (IsIsencao OrElse IsNaoIncidencia OrElse IsSubstituicaoTributaria)
                End Get
            End Property

            Public Sub New(ByVal aliquota As String, ByVal base As String, ByVal arredonda As Boolean)
                ' Only "T", or "I", "F" or "N" followed by a space, counts as ICMS. "IS", "NS" and
                ' "FS" records are therefore not ICMS, and Fendatra_DadosUltimaReducao sums them
                ' on the ISS side.
                _IsIcms = (aliquota.StartsWith("T") OrElse aliquota.StartsWith("I ") OrElse _
                    aliquota.StartsWith("F ") OrElse aliquota.StartsWith("N "))
                _IsIsencao = (aliquota.StartsWith("I ") OrElse aliquota.StartsWith("IS"))
                _IsNaoIncidencia = (aliquota.StartsWith("N ") OrElse aliquota.StartsWith("NS"))
                _IsSubstituicaoTributaria = (aliquota.StartsWith("F ") OrElse aliquota.StartsWith("FS"))

                ' The base is a whole number of cents, so "00000000000012345" becomes 123.45.
                ' Double.TryParse reads it under the current culture.
                If Not Double.TryParse(base, _BaseCalculo) Then Throw New Exception("A base de cálculo obtida do ECF está em um formato inválido: """ & base & """ não pode ser convertido em double.")
                _BaseCalculo /= 100.0

                If IsTributado Then
                    ' The rate is the last four characters with two implied decimals, so "T1800"
                    ' gives 18.00. The tax is rounded to cents when arredonda is set and truncated
                    ' otherwise: a base of 0.99 at 17 gives 0.17 when rounded and 0.16 when
                    ' truncated.
                    If Not Double.TryParse(Right(aliquota, 4), _Aliquota) Then Throw New Exception("O valor da alíquota obtido da ECF está em um formato inválido: """ & base & """ não pode ser convertido em double.")
                    _Aliquota /= 100.0
                    If arredonda Then
                        _Valor = Math.Round(_BaseCalculo * _Aliquota / 100, 2)
                    Else
                        _Valor = Math.Floor(_BaseCalculo * _Aliquota) / 100
                    End If
                Else
                    ' Untaxed records carry rate 0, and their value equals the base.
                    _Aliquota = 0
                    _Valor = _BaseCalculo
                End If
            End Sub

            ''' <summary>
            ''' Taxed records give rate and base as digit strings with two implied decimals joined
            ''' by ":", as in "1800:12345". Untaxed records replace the rate with "I", "N" or "F".
            ''' Fendatra_DadosUltimaReducao joins these pieces with "|".
            ''' </summary>
            Public Function Format() As String
                If IsTributado Then
                    Return FormatNumber(Me.Aliquota, 2).Replace(".", "").Replace(",", "") & ":" & FormatNumber(Me.BaseCalculo, 2).Replace(".", "").Replace(",", "")
                Else
                    Dim outro As String = ""
                    If IsIsencao Then
                        outro = "I"
                    ElseIf IsNaoIncidencia Then
                        outro = "N"
                    ElseIf IsSubstituicaoTributaria Then
                        outro = "F"
                    End If
                    Return outro & ":" & FormatNumber(Me.BaseCalculo, 2).Replace(".", "").Replace(",", "")
                End If
            End Function
        End Class
    End Class
End Namespace

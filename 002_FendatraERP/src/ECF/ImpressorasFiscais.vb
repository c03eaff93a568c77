' Wraps a per-model fiscal printer object (IImpressora) behind the IImpressorasFiscais interface,
' and adds entry and exit logging and exception handling around each printer call. inicializa must
' run first. It sets the thread culture, builds the printer through Gerenciador, records the
' logging flag and stores the state-file path on the printer object. A printer call made before
' that throws inside ImpressoraFiscal, and the public wrappers turn the exception into a failure
' value. Most wrappers log their arguments, delegate to the matching printer method, log the
' result and return it; exceptions become FRACASSO, 2 or an empty string. Operations that start,
' cancel or emit documents then call ConfiguraCooParaCancelar, which saves the current coupon
' number in the state file so RecuperaCooParaCancelar can later choose which coupon to cancel.
Imports Fendatra.ERP.ECF

Namespace ECF
    ''' <summary>
    ''' Fachada para as funções da FendatraPostoClient
    ''' </summary>
    Public Class ImpressorasFiscais

        Implements IImpressorasFiscais

        ''' <summary>
        ''' Logging flag set by inicializa from its log argument. It is passed to the
        ''' FuncoesAuxiliares.gravaLog calls of this class, except the header lines in inicializa,
        ''' which pass True directly. It stays False until inicializa reaches its assignment, so an
        ''' exception thrown earlier is logged with False on first use.
        ''' </summary>
        Private gravaLog As Boolean

        ''' <summary>
        ''' Integer result codes shared with the printer object: 0 is success and 1 is failure.
        ''' DeterminaTipoLog treats only 0 as success, SubTotal compares CupomFiscalAberto against
        ''' SUCESSO, and most integer wrappers return FRACASSO from their Catch blocks.
        ''' </summary>
        Private Const SUCESSO = 0
        Private Const FRACASSO = 1

        ''' <summary>
        ''' Backing field for ImpressaoLinha. Only inicializa sets it, and only to True when it
        ''' receives the exact string "True". The value is handed to NovaImpressora when the printer
        ''' is built, so changing it afterwards has no effect on an already created printer.
        ''' </summary>
        Private _impressaoLinha As Boolean

#Region " Propriedades da Classe "

        ''' <summary>
        ''' Instância de ImpressoraECF que deve ser um objeto específico de cada ECF
        ''' </summary>
        Private Impressora As IImpressora

        ''' <summary>
        ''' Retorna um objeto do tipo IImpressora para ser utilizado na tratativa de uma impressora.
        ''' </summary>
        Private ReadOnly Property ImpressoraFiscal() As IImpressora
            Get
                ' Every printer call in this class goes through this property. If inicializa was
                ' never called, or it failed before Impressora was assigned, an exception is
                ' thrown here. The public callers catch it, log the message and return their
                ' failure value instead of letting it escape.
                If IsNothing(Impressora) Then
                    Throw New Exception("O modelo de impressora não está definido. Verifique se o método inicializa foi executado antes de acessar as funções da Impressora Fiscal.")
                End If

                Return Impressora
            End Get
        End Property


        ''' <summary>
        ''' Define se um cupom impresso deverá ser impresso linha-a-linha (true) ou de forma normal (false).
        ''' </summary>
        Private Property ImpressaoLinha As Boolean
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

#Region " Métodos Privados "

        ''' <summary>
        ''' Saves the printer's current coupon number (COO) in the state file as
        ''' "coo_para_cancelar=&lt;number&gt;" through atualizaArquivo with "=" as the delimiter.
        ''' Example: if NumeroCupomFiscal returns "000123", the line written is
        ''' "coo_para_cancelar=000123". If NumeroCupomFiscal failed and returned "", the entry has
        ''' an empty value, and RecuperaCooParaCancelar then falls back to asking the printer. There
        ''' is no Try here, so an exception from atualizaArquivo reaches the calling wrapper's
        ''' Catch. That wrapper then returns its failure value even though the printer command
        ''' already ran.
        ''' </summary>
        Private Sub ConfiguraCooParaCancelar()
            Dim linha As String = ""

            ' The path stored by inicializa decides whether the COO is kept. An empty path writes
            ' nothing and leaves only a log line, so RecuperaCooParaCancelar then relies on the
            ' printer's own number.
            If Me.ImpressoraFiscal.arquivoDeEstadoI <> "" Then
                linha = "coo_para_cancelar=" & NumeroCupomFiscal()
                FuncoesAuxiliares.atualizaArquivo(Me.ImpressoraFiscal.arquivoDeEstadoI, linha, "=")
                FuncoesAuxiliares.gravaLog("ConfiguraCooParaCancelar", "-", "-", "Linha: [" & linha & "]", gravaLog, LogType.Information)
            Else
                FuncoesAuxiliares.gravaLog("ConfiguraCooParaCancelar", "-", "-", "Arquivo de estado não configurado", gravaLog, LogType.Information)
            End If
        End Sub

        ''' <summary>
        ''' Builds the log text for every Catch in the class. It joins the message, the stack trace
        ''' and the source with "&lt;BR&gt;&lt;BR&gt;" separators, so the three parts show on
        ''' separate lines when the log is viewed as HTML.
        ''' </summary>
        Private Function MensagemExcecaoParaLog(ByVal ex As Exception) As String
            Return "Erro: " & ex.Message & "<BR><BR>" & ex.StackTrace & "<BR><BR>" & ex.Source
        End Function


        ''' <summary>
        ''' Chooses the log level for integer results. Only SUCESSO (0) is Information; FRACASSO, 2
        ''' or any other printer code is logged as Warning. Status queries such as
        ''' CupomFiscalAberto, FimDePapel or ReducaoZPendente skip this method and pass Information
        ''' directly, because their nonzero answers are ordinary states.
        ''' </summary>
        Private Function DeterminaTipoLog(ByVal iRetorno As Integer) As LogType
            If iRetorno = SUCESSO Then
                Return LogType.Information
            End If

            Return LogType.Warning
        End Function

        ''' <summary>
        ''' Chooses the log level for string results. Any non-empty text counts as success and is
        ''' logged as Information. An empty string, which is what most string wrappers return from
        ''' their Catch, is logged as Warning. VB string comparison treats Nothing as equal to "",
        ''' so a Nothing result is also logged as Warning.
        ''' </summary>
        Private Function DeterminaTipoLog(ByVal strRetorno As String) As LogType
            If strRetorno <> String.Empty Then
                Return LogType.Information
            End If

            Return LogType.Warning
        End Function


#End Region

#Region " Métodos Públicos "

        ''' <summary>
        ''' Este método DEVE ser chamado antes de qualquer outro 
        '''  da classe ImpressorasFiscais, pois ele cria o objeto de comunicação com a ECF
        ''' </summary>
        ''' <param name="arquivoEstado">
        '''   Caminho e nome do arquivo que contem os dados do estado das regras da impressora
        ''' </param>
        Public Sub inicializa(ByVal modeloEcf As String, ByVal log As String, ByVal arquivoEstado As String, ByVal impressaoPorLinha As String, _
                              Optional nomeAplicativo As String = "Fendatra POS") Implements IImpressorasFiscais.inicializa
            ' All setup steps share one Try. If any of them throws, the exception is only logged
            ' and the method returns normally. Impressora may then still be Nothing, so later
            ' calls fail through ImpressoraFiscal.
            Try
                'define o padrão de moeda e data do programa
                Dim CultureInfo As Globalization.CultureInfo = _
                                Globalization.CultureInfo.CreateSpecificCulture("pt-BR")

                CultureInfo.NumberFormat.CurrencyDecimalDigits = 2
                CultureInfo.NumberFormat.CurrencyDecimalSeparator = ","
                CultureInfo.NumberFormat.CurrencyGroupSeparator = "."
                CultureInfo.NumberFormat.NumberDecimalDigits = 2
                CultureInfo.NumberFormat.NumberDecimalSeparator = ","
                CultureInfo.NumberFormat.NumberGroupSeparator = "."
                CultureInfo.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
                CultureInfo.DateTimeFormat.ShortTimePattern = "HH:mm"
                CultureInfo.DateTimeFormat.LongDatePattern = "" 'para esconder a hora
                CultureInfo.DateTimeFormat.LongTimePattern = "HH:mm:ss"

                ' Both the formatting culture and the UI culture of the calling thread are
                ' replaced. Culture-dependent parsing and formatting done afterwards on this
                ' thread, including the "N2" text in RecuperarPercentualMemoriaFiscalDisponivel,
                ' follows these settings.
                System.Threading.Thread.CurrentThread.CurrentCulture = CultureInfo
                System.Threading.Thread.CurrentThread.CurrentUICulture = CultureInfo

                ' The comparison is exact and case-sensitive, so only "True" enables line-by-line
                ' printing; "true" or "1" do not. The field is never reset to False here, so a
                ' second inicializa call with "False" keeps an earlier True.
                If impressaoPorLinha = "True" Then
                    ImpressaoLinha = True
                End If

                ' The log switch is also an exact match on "True". Any other text, including
                ' "true", builds the printer with logging off and sets gravaLog to False.
                If log = "True" Then
                    'Se chegamos aqui, o sistema que utiliza a FendatraPostoClient.dll quer LOG.
                    FuncoesAuxiliares.gravaLog("NOME DA FUNÇÃO", "PARÂMETROS", "RETORNO", "OUTROS", True, LogType.Information)

                    'Gravando informações do equipamento 
                    FuncoesAuxiliares.gravaLog("-", "-", "-", "Modelo ECF: " & modeloEcf, True, LogType.Information)
                    ' The assembly version of this class and the application name are written as
                    ' header lines. These calls pass True directly because gravaLog has not been
                    ' updated yet at this point.
                    FuncoesAuxiliares.gravaLog("-", "-", "-", "Versão: " & Me.GetType.Assembly.GetName.Version.ToString, True, LogType.Information)
                    FuncoesAuxiliares.gravaLog("-", "-", "-", "Aplicativo: " & nomeAplicativo, True, LogType.Information)

                    'Preparando as funções
                    Impressora = New Gerenciador().NovaImpressora(modeloEcf, True, ImpressaoLinha, nomeAplicativo)
                    ' gravaLog is updated only after NovaImpressora returns. If building the
                    ' printer throws, the Catch below logs with the previous value of the flag.
                    gravaLog = True
                Else
                    ' Same construction as the logging branch, but with the printer's logging
                    ' argument set to False.
                    Impressora = New Gerenciador().NovaImpressora(modeloEcf, False, ImpressaoLinha, nomeAplicativo)
                    gravaLog = False
                End If

                'Se o arquivo não existir, cria!
                If arquivoEstado <> "" AndAlso Not System.IO.File.Exists(arquivoEstado) Then
                    ' The state file is created only when a path was given and no file exists yet.
                    ' An existing file keeps its contents, so a coo_para_cancelar saved by an
                    ' earlier run is still available to RecuperaCooParaCancelar.
                    FuncoesAuxiliares.gravaLinhasEmArquivo(arquivoEstado, "e", "")
                End If

                ' The path is kept on the printer object rather than in this class.
                ' ConfiguraCooParaCancelar and RecuperaCooParaCancelar read it back through
                ' ImpressoraFiscal, and an empty string is stored as well, which turns the state
                ' file off.
                Me.ImpressoraFiscal.arquivoDeEstadoI = arquivoEstado

            Catch ex As Exception
                ' The exception is swallowed, so inicializa gives its caller no error signal. A
                ' missing printer only shows up later, as failure values from the other methods.
                FuncoesAuxiliares.gravaLog("inicializa", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
            End Try
        End Sub

        ''' <summary>
        ''' Carrega as dependências nas pastas bin: KEYISS.dll
        '''   WIN32API.dll, Ler_R01.dll, bematech32.dll, bemafi32.dll, swkey.dll, tecwin.dll, eltrig.dll
        ''' </summary>
        Public Function CarregamentoDependencias() As Integer Implements IImpressorasFiscais.CarregamentoDependencias
            Try
                ' Delegates straight to the printer object without entry or exit log lines. Only
                ' an exception leaves a log entry, and in that case the method returns FRACASSO.
                Return Me.ImpressoraFiscal.Fendatra_CarregamentoDependencias()
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("CarregamentoDependencias", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Inicializa a comunicação com a impressora na porta passada como parâmetro
        ''' </summary>
        ''' <param name="porta">
        '''   Nome da porta a qual a impressora esta conectada ex. "COM1" ,"USB"
        ''' </param>
        Public Function IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressorasFiscais.IniciaComunicacao
            Try
                FuncoesAuxiliares.gravaLog("IniciaComunicacao", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' The port name is forwarded unchanged, for example "COM1" or "USB". The printer's
                ' code is returned as is: 0 is logged as Information and anything else as Warning.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_IniciaComunicacao(porta)

                FuncoesAuxiliares.gravaLog("IniciaComunicacao", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("IniciaComunicacao", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Finaliza a comunicação com a impressora ja inicializada
        ''' </summary>
        Public Function FinalizaComunicacao() As Integer Implements IImpressorasFiscais.FinalizaComunicacao
            Try
                FuncoesAuxiliares.gravaLog("FinalizaComunicacao", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Closes the link opened by IniciaComunicacao and returns the printer's code, or
                ' FRACASSO if an exception is thrown.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_FinalizaComunicacao

                FuncoesAuxiliares.gravaLog("FinalizaComunicacao", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("FinalizaComunicacao", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Informa o estado da impressora
        ''' </summary>
        Public Function VerificaImpressoraLigada() As Integer Implements IImpressorasFiscais.VerificaImpressoraLigada
            Try
                FuncoesAuxiliares.gravaLog("VerificaImpressoraLigada", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' The printer's integer answer is returned unchanged. Any value other than 0 is
                ' logged as Warning, and an exception yields FRACASSO, so 1 can come either from
                ' the printer or from the Catch.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_VerificaImpressoraLigada

                FuncoesAuxiliares.gravaLog("VerificaImpressoraLigada", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("VerificaImpressoraLigada", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Imprime o cabeçalho do contribuinte do arquivo XML
        ''' </summary>
        Public Function ImprimeCabecalho() As Integer
            Try
                FuncoesAuxiliares.gravaLog("ImprimeCabecalho", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' This method is not part of IImpressorasFiscais, so it can be reached only
                ' through the class type. It does not refresh the saved COO.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_ImprimeCabecalho

                FuncoesAuxiliares.gravaLog("ImprimeCabecalho", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("ImprimeCabecalho", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Inicializa um cupom fiscal.
        ''' </summary>
        Public Function IniciaCupom(ByVal Nome As String, ByVal Cpf As String, ByVal Endereco As String) As Integer Implements IImpressorasFiscais.IniciaCupom
            Try
                ' The customer's name, CPF and address are written in brackets to both the entry
                ' and the exit log lines.
                FuncoesAuxiliares.gravaLog("IniciaCupom", "[" & Nome & "], [" & Cpf & "], [" & Endereco & "]", "-", "Entrando na função", gravaLog, LogType.Information)

                ' The printer opens the coupon with these three values forwarded unchanged; no
                ' field is checked or converted here.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_IniciaCupom(Nome, Cpf, Endereco)

                FuncoesAuxiliares.gravaLog("IniciaCupom", "[" & Nome & "], [" & Cpf & "], [" & Endereco & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                ' The COO is saved whatever code the printer returned, because this call is
                ' unconditional. After an open, the state file holds the number the printer
                ' reports immediately afterwards.
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("IniciaCupom", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Vende um item no cupom corrente
        ''' </summary>
        Public Function VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, _
                                  ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, ByVal Aliquota As String, ByVal Percentual_desconto As String, _
                                  ByVal unidade_medida As String, ByVal tipo_desconto As String) As Integer Implements IImpressorasFiscais.VendeItem
            Try
                ' The entry log records the arguments exactly as received, before any accent
                ' conversion.
                FuncoesAuxiliares.gravaLog("VendeItem", "[" & Codigo & "], [" & descricao & "], [" & qtde & "], [" & qtde_tipo & "], [" & valor_unitario & "], [" & valor_unitario_decimais & "], [" & Aliquota & "], [" & Percentual_desconto & "], [" & unidade_medida & "], [" & tipo_desconto & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Only the description and the unit of measure go through Acentuacao. Code,
                ' quantities, prices, rate and discount reach the printer as the caller's strings,
                ' with no parsing or range check in this class.
                descricao = FuncoesAuxiliares.Acentuacao(descricao)
                unidade_medida = FuncoesAuxiliares.Acentuacao(unidade_medida)
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_VendeItem(Codigo, descricao, qtde, qtde_tipo, valor_unitario, valor_unitario_decimais, Aliquota, Percentual_desconto, unidade_medida, tipo_desconto)
                ' The exit log shows the description and unit after Acentuacao, so they can differ
                ' from the entry log line of the same call.
                FuncoesAuxiliares.gravaLog("VendeItem", "[" & Codigo & "], [" & descricao & "], [" & qtde & "], [" & qtde_tipo & "], [" & valor_unitario & "], [" & valor_unitario_decimais & "], [" & Aliquota & "], [" & Percentual_desconto & "], [" & unidade_medida & "], [" & tipo_desconto & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("VendeItem", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Vende um item no cupom corrente
        ''' </summary>
        Public Function VendeItem(Codigo As String, descricao As String, qtde As String, qtde_tipo As String, valor_unitario As String, valor_unitario_decimais As String, Aliquota As String, tipo_aliquota As TipoAliquota, Percentual_desconto As String, unidade_medida As String, tipo_desconto As String) As Integer Implements IImpressorasFiscais.VendeItem
            ' Same flow as the other VendeItem overload, plus a TipoAliquota value that is
            ' forwarded to the printer's matching overload. The entry log leaves tipo_aliquota
            ' out, while the exit log includes it.
            Try
                FuncoesAuxiliares.gravaLog("VendeItem", "[" & Codigo & "], [" & descricao & "], [" & qtde & "], [" & qtde_tipo & "], [" & valor_unitario & "], [" & valor_unitario_decimais & "], [" & Aliquota & "], [" & Percentual_desconto & "], [" & unidade_medida & "], [" & tipo_desconto & "]", "-", "Entrando na função", gravaLog, LogType.Information)

                descricao = FuncoesAuxiliares.Acentuacao(descricao)
                unidade_medida = FuncoesAuxiliares.Acentuacao(unidade_medida)

                ' The printer receives the converted description and unit together with the rate
                ' and its type, in the order of the printer method's parameters.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_VendeItem(Codigo, descricao, qtde, qtde_tipo, valor_unitario, valor_unitario_decimais, Aliquota, tipo_aliquota, Percentual_desconto, unidade_medida, tipo_desconto)

                FuncoesAuxiliares.gravaLog("VendeItem", "[" & Codigo & "], [" & descricao & "], [" & qtde & "], [" & qtde_tipo & "], [" & valor_unitario & "], [" & valor_unitario_decimais & "], [" & Aliquota & "], [" & tipo_aliquota & "], [" & Percentual_desconto & "], [" & unidade_medida & "], [" & tipo_desconto & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("VendeItem", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Fecha o cupom corrente
        ''' </summary>
        ''' <param name="formasPagamento">através de vírgulas "Dinheiro,cheque" </param>
        ''' <param name="valoresFormasPagamento">Através de vírgulas "5,00,2,00" </param>
        Public Function FechaCupom(ByVal formasPagamento As String, ByVal valoresFormasPagamento As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, ByVal textoComplementar As String, ByVal IndiceVinculado As String, ByVal Nome As String, ByVal Cpf As String) As String Implements IImpressorasFiscais.FechaCupom
            Try
                ' The entry log lists all eight arguments as received, including the customer's
                ' name and CPF.
                FuncoesAuxiliares.gravaLog("FechaCupom", "[" & formasPagamento & "], [" & valoresFormasPagamento & "], [" & TipoAcrescimoDesconto & "], [" & ValorAcrescimoDesconto & "], [" & textoComplementar & "], [" & IndiceVinculado & "], [" & Nome & "], [" & Cpf & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Only textoComplementar is converted with Acentuacao. Payment forms, values,
                ' surcharge or discount, linked index, name and CPF are forwarded unchanged.
                textoComplementar = FuncoesAuxiliares.Acentuacao(textoComplementar)
                ' The result is the printer's string; this method does not interpret it. The COO
                ' is not saved after closing, unlike after IniciaCupom or CancelaCupomFiscal.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_FechaCupom(formasPagamento, valoresFormasPagamento, TipoAcrescimoDesconto, ValorAcrescimoDesconto, textoComplementar, IndiceVinculado, Nome, Cpf)
                FuncoesAuxiliares.gravaLog("FechaCupom", "[" & formasPagamento & "], [" & valoresFormasPagamento & "], [" & TipoAcrescimoDesconto & "], [" & ValorAcrescimoDesconto & "], [" & textoComplementar & "], [" & IndiceVinculado & "], [" & Nome & "], [" & Cpf & "]", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("FechaCupom", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                ' An exception yields "", which callers have to treat as failure because no
                ' integer code is available for this method.
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Cancela o item corrente (último)
        ''' </summary>
        Public Function CancelaUltimoItem() As Integer Implements IImpressorasFiscais.CancelaUltimoItem
            Try
                FuncoesAuxiliares.gravaLog("CancelaUltimoItem", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Works on the printer's currently open coupon. The coupon stays open, and the
                ' state file is not touched.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_CancelaUltimoItem

                FuncoesAuxiliares.gravaLog("CancelaUltimoItem", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("CancelaUltimoItem", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Cancela um item do cupom corrente
        ''' </summary>
        ''' <param name="NumeroItem">inteiro que armazena a posição do item a ser cancelado</param>
        Public Function CancelaItem(ByVal NumeroItem As String) As Integer Implements IImpressorasFiscais.CancelaItem
            Try
                FuncoesAuxiliares.gravaLog("CancelaItem", "[" & NumeroItem & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' NumeroItem stays a string and is forwarded without parsing, so an empty or
                ' non-numeric value reaches the printer unchanged.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_CancelaItem(NumeroItem)
                FuncoesAuxiliares.gravaLog("CancelaItem", "[" & NumeroItem & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("CancelaItem", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Cancela o cupom corrente
        ''' </summary>
        Public Function CancelaCupomFiscal() As Integer Implements IImpressorasFiscais.CancelaCupomFiscal
            Try
                FuncoesAuxiliares.gravaLog("CancelaCupomFiscal", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Cancels through the printer and keeps its integer code for the return value and
                ' the log line.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_CancelaCupomFiscal

                FuncoesAuxiliares.gravaLog("CancelaCupomFiscal", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                ' The state file is refreshed after the cancel, so the saved COO is the number the
                ' printer reports once the cancellation is done. This happens whether or not the
                ' printer reported success.
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("CancelaCupomFiscal", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Executa um LeituraX de Cupom Fiscal
        ''' </summary>
        Public Function LeituraX() As Integer Implements IImpressorasFiscais.LeituraX
            Try
                FuncoesAuxiliares.gravaLog("LeituraX", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The X reading is delegated to the printer. The COO is saved afterwards, whatever
                ' the result code.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_LeituraX
                FuncoesAuxiliares.gravaLog("LeituraX", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                ConfiguraCooParaCancelar()
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("LeituraX", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Executa a LeituraXSerial
        ''' </summary>
        Public Function LeituraXSerial() As Integer Implements IImpressorasFiscais.LeituraXSerial
            Try
                FuncoesAuxiliares.gravaLog("LeituraXSerial", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Unlike LeituraX, this variant does not refresh the state file after the printer
                ' call.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_LeituraXSerial
                FuncoesAuxiliares.gravaLog("LeituraXSerial", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("LeituraXSerial", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Leitura Cronológica
        ''' </summary>
        Public Function InicioFimCOOsMFD() As String Implements IImpressorasFiscais.InicioFimCOOsMFD
            Try
                FuncoesAuxiliares.gravaLog("InicioFimCOOsMFD", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' The printer's string is returned as is. Calling retorno.ToString on a Nothing
                ' result throws, which the Catch turns into "".
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_InicioFimCOOsMFD

                FuncoesAuxiliares.gravaLog("InicioFimCOOsMFD", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("InicioFimCOOsMFD", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Executa uma redução Z
        ''' </summary>
        Public Function ReducaoZ() As Integer Implements IImpressorasFiscais.ReducaoZ
            Try
                FuncoesAuxiliares.gravaLog("ReducaoZ", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Z reduction without a daylight-saving argument; the COO is saved afterwards,
                ' whatever the result code.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_ReducaoZ

                FuncoesAuxiliares.gravaLog("ReducaoZ", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("ReducaoZ", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Executa uma redução Z
        '''   O parâmetro horário de verão deve ser o mesmo retornado pela função HorarioVeraoAtivo, para não haver risco de
        '''   redução não ZERAR e, por conseguinte, bloquear o ECF.
        ''' </summary>
        Public Function ReduzaoZ(ByVal ativarHorarioVerao As Boolean) As Integer Implements IImpressorasFiscais.ReduzaoZ
            Try
                ' Log lines use the name "ReducaoZ", so this overload differs from the
                ' parameterless one only by its bracketed flag, for example "[True]". VB writes a
                ' concatenated Boolean as "True" or "False".
                FuncoesAuxiliares.gravaLog("ReducaoZ", "[" & ativarHorarioVerao & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The flag goes straight to the printer's overload and is not compared here with
                ' HorarioVeraoAtivo; keeping the two in agreement is left to the caller.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_ReducaoZ(ativarHorarioVerao)
                FuncoesAuxiliares.gravaLog("ReducaoZ", "[" & ativarHorarioVerao & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("ReducaoZ", "[" & ativarHorarioVerao & "]", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Imprime um relatório gerencial por meio dos parâmetros do XML
        ''' </summary>
        Public Function RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, ByVal TipoRelatorio As String) As Integer Implements IImpressorasFiscais.RelatorioGerencial
            Try
                ' The entry log records Texto before accent conversion and leaves out
                ' TipoRelatorio.
                FuncoesAuxiliares.gravaLog("RelatorioGerencial", "[" & Texto & "], [" & Totalizador & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                Texto = FuncoesAuxiliares.Acentuacao(Texto)
                ' Allowed report kinds are the empty string and four named PAF kinds. The match is
                ' exact and case-sensitive, so "Identificacao_paf" or Nothing is rejected.
                ' Rejection throws ArgumentException, which the Catch logs and turns into FRACASSO
                ' before the printer or the state file is reached.
                Dim TiposLegais = New String() {"", "identificacao_paf", "parametro_configuracao", "impressao_dav", "comprovante_doacao"}
                If (Not Array.Exists(TiposLegais, Function(x) x.Equals(TipoRelatorio))) Then
                    Throw New ArgumentException(String.Format("O nome {0} não é válido como Relatório Gerencial do PAF/ECF.", TipoRelatorio))
                End If

                ' Texto has already been passed through Acentuacao. Totalizador and TipoRelatorio
                ' are forwarded unchanged.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_RelatorioGerencial(Texto, Totalizador, TipoRelatorio)
                FuncoesAuxiliares.gravaLog("RelatorioGerencial", "[" & Texto & "], [" & Totalizador & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                ' The COO is saved after the report, so a later RecuperaCooParaCancelar sees the
                ' number the printer reports after this report.
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("RelatorioGerencial", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Faz a leitura de memória fiscal passando como parâmetros as datas
        ''' </summary>
        Public Function LeituraMemoriaFiscalPorData(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressorasFiscais.LeituraMemoriaFiscalPorData
            Try
                FuncoesAuxiliares.gravaLog("LeituraMemoriaFiscalPorData", "[" & inicial & "], [" & final & "], [" & tipo_leitura & "], [" & impressao & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Dates, reading type and print mode are forwarded as strings, with no format
                ' check. The result is logged as Information whatever it contains, unlike the
                ' wrappers that use DeterminaTipoLog.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_LeituraMemoriaFiscalPorData(inicial, final, tipo_leitura, impressao)
                FuncoesAuxiliares.gravaLog("LeituraMemoriaFiscalPorData", "[" & inicial & "], [" & final & "], [" & tipo_leitura & "], [" & impressao & "]", retorno, "Saindo da função", gravaLog, LogType.Information)
                ' The COO is saved after the reading, like the other operations that print a
                ' document.
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("LeituraMemoriaFiscalPorData", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Faz a leitura de memória fiscal passando como parâmetros as reduções
        ''' </summary>
        Public Function LeituraMemoriaFiscalPorReducao(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressorasFiscais.LeituraMemoriaFiscalPorReducao
            Try
                FuncoesAuxiliares.gravaLog("LeituraMemoriaFiscalPorReducao", "[" & inicial & "], [" & final & "], [" & tipo_leitura & "], [" & impressao & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Same flow as LeituraMemoriaFiscalPorData, but the range is given by reduction
                ' numbers. These are still forwarded as unparsed strings.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_LeituraMemoriaFiscalPorReducao(inicial, final, tipo_leitura, impressao)
                FuncoesAuxiliares.gravaLog("LeituraMemoriaFiscalPorReducao", "[" & inicial & "], [" & final & "], [" & tipo_leitura & "], [" & impressao & "]", retorno, "Saindo da função", gravaLog, LogType.Information)
                ' The state file is refreshed after this reading too, whatever string the printer
                ' returned.
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("LeituraMemoriaFiscalPorReducao", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Função que retorna algumas informações da última redução (Z), útil aos programadores do aplicativo.
        ''' </summary>
        ''' <param name="StrCaminhoArquivo">Caminho e nome do arquivo texto onde será gravado o retorno.</param>
        Public Function DadosUltimaReducao(ByVal StrCaminhoArquivo As String) As String Implements IImpressorasFiscais.DadosUltimaReducao
            Try
                FuncoesAuxiliares.gravaLog("Fendatra_DadosUltimaReducao", "[" & StrCaminhoArquivo & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The output path is handed to the printer unchanged, and its string is returned.
                ' The state file is not refreshed afterwards.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_DadosUltimaReducao(StrCaminhoArquivo)
                FuncoesAuxiliares.gravaLog("Fendatra_DadosUltimaReducao", "[" & StrCaminhoArquivo & "]", retorno, "Saindo da função", gravaLog, LogType.Information)
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("Fendatra_DadosUltimaReducao", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)

                ' Unlike the other String methods, failure returns this "[ERRO]" text, not "", so
                ' callers must check for the prefix. All log entries of this method use the name
                ' "Fendatra_DadosUltimaReducao".
                Return "[ERRO] Ocorreu uma exceção ao ler dados da impressora. Mensagem de erro: " & ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Retorna os dados do Arquivo Espelho da Memória Fiscal
        ''' </summary>
        Public Function EspelhoMFD(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String) As String Implements IImpressorasFiscais.EspelhoMFD
            Try
                FuncoesAuxiliares.gravaLog("EspelhoMFD", "[" & inicial & "], [" & final & "], [" & tipo_filtros & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The range and filter strings are forwarded unchanged. An empty result is logged
                ' as Warning, and an exception also returns "".
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_EspelhoMFD(inicial, final, tipo_filtros)
                FuncoesAuxiliares.gravaLog("EspelhoMFD", "[" & inicial & "], [" & final & "], [" & tipo_filtros & "]", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("EspelhoMFD", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Retorna os dados do Ato Cotepe 1704 (formato texto) e grava em arquivo texto.
        ''' </summary>
        Public Function AtoCotepe1704(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String, ByVal tipo_geracao As Integer) As String Implements IImpressorasFiscais.AtoCotepe1704
            Try
                ' Only generation types 0, 1 and 2 pass. Example: 3 throws ArgumentException
                ' before the entry log line, so the exception line is the only log entry for that
                ' call, and the result is "".
                Dim arrTipos = New Integer() {0, 1, 2}
                If (Not Array.Exists(arrTipos, Function(x) x.Equals(tipo_geracao))) Then
                    Throw New ArgumentException("O tipo de geração informado não é válido.")
                End If

                FuncoesAuxiliares.gravaLog("AtoCotepe1704", "[" & inicial & "], [" & final & "], [" & tipo_filtros & "], [" & tipo_geracao & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Range and filter are forwarded as strings; only tipo_geracao has been checked.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_AtoCotepe1704(inicial, final, tipo_filtros, tipo_geracao)
                FuncoesAuxiliares.gravaLog("AtoCotepe1704", "[" & inicial & "], [" & final & "], [" & tipo_filtros & "], [" & tipo_geracao & "]", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("AtoCotepe1704", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Cria o arquivo de comunicação com o Programa Autorizado utilizado para deixar  o  Programa Aplicativo 
        ''' Fiscal na condição de assinado digitalmente, conforme previsto no Convênio 09/07, de 29 de março de 2007.
        ''' </summary>
        ''' <remarks>
        ''' Com a função DadosAuxiliares ( ) é gerado o arquivo de comunicação com o Programa Autorizado. Como 
        ''' resultado da configuração, o Programa Aplicativo Fiscal grava nos Arquivos Espelhos da Memória Fiscal 
        ''' ( .MFD) e da Memória de Fita-Detalhe Eletrônica (.MFDTTTT) , no mesmo formato vigente , as seguintes 
        ''' informações adicionais relativas ao PAF usuário.
        ''' 
        ''' !Observação: Para o arquivo de comunicação " PafECF.key" é obrigatória a gravação do identificador digital 
        ''' do PAF no Registro Digital P4 da mesma forma que ocorreu a arquitetura d o Convênio 09/07 de 29 de março 
        ''' de 2007.
        ''' </remarks>
        Public Function AtoCotepe1704Binario(ByVal filtroInicial As String, ByVal filtroFinal As String, ByVal tipoFiltro As TipoFiltroAtoCotepe1704, ByVal tipoArquivo As TipoArquivoAtoCotepe1704, destino_arquivos As String) As String Implements IImpressorasFiscais.AtoCotepe1704Binario
            Try
                ' The tipoArquivo enum is converted with CInt and must equal 0, 1 or 2. tipoFiltro
                ' is not checked, and destino_arquivos appears in neither log line.
                Dim arrTipos = New Integer() {0, 1, 2}
                If (Not Array.Exists(arrTipos, Function(x) x.Equals(CInt(tipoArquivo)))) Then
                    Throw New ArgumentException("O tipo de geração informado não é válido.")
                End If

                FuncoesAuxiliares.gravaLog("AtoCotepe1704Binario", "[" & filtroInicial & "], [" & filtroFinal & "], [" & tipoFiltro & "], [" & tipoArquivo & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The printer writes its files under destino_arquivos; this wrapper only returns
                ' the printer's string result.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_AtoCotepe1704Binario(filtroInicial, filtroFinal, tipoFiltro, tipoArquivo, destino_arquivos)
                FuncoesAuxiliares.gravaLog("AtoCotepe1704Binario", "[" & filtroInicial & "], [" & filtroFinal & "], [" & tipoFiltro & "], [" & tipoArquivo & "]", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("AtoCotepe1704Binario", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Função que retorna informações sobre a composição do Grande Total de um dia.
        ''' </summary>
        Public Function Cat52(ByVal data As String) As String Implements IImpressorasFiscais.Cat52
            Try
                FuncoesAuxiliares.gravaLog("Cat52", "[" & data & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The date string is forwarded without parsing, so the format expected by the
                ' printer must be supplied by the caller.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_Cat52(data)
                FuncoesAuxiliares.gravaLog("Cat52", "[" & data & "]", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("Cat52", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Retorna o número de série da ECF
        ''' </summary>
        Public Function NumeroECF() As String Implements IImpressorasFiscais.NumeroECF
            Try
                FuncoesAuxiliares.gravaLog("NumeroECF", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' Returns the printer's string. An empty result, whether from the printer or from
                ' the Catch, is logged as Warning.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_NumeroECF

                FuncoesAuxiliares.gravaLog("NumeroECF", "-", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("NumeroECF", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Retorna o número de série da Impressora 
        ''' </summary>
        Public Function NumeroSerieImpressora() As String Implements IImpressorasFiscais.NumeroSerieImpressora
            Try
                FuncoesAuxiliares.gravaLog("NumeroSerieImpressora", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' Same pattern as NumeroECF, but for the printer's serial number. "" means no
                ' value was obtained.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_NumeroSerieImpressora

                FuncoesAuxiliares.gravaLog("NumeroSerieImpressora", "-", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("NumeroSerieImpressora", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Utilizado para retornar o número de reinícios de operação do contribuinte.
        ''' </summary>
        Public Function Reinicio() As String Implements IImpressorasFiscais.Reinicio
            Try
                FuncoesAuxiliares.gravaLog("Reinicio", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' The restart count comes back as the printer's string and is not converted to a
                ' number here.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_Reinicio

                FuncoesAuxiliares.gravaLog("Reinicio", "-", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("Reinicio", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function


        ''' <summary>
        ''' Retorna o numero do ultimo cupom
        ''' </summary>
        Public Function NumeroCupomFiscal() As String Implements IImpressorasFiscais.NumeroCupomFiscal
            Try
                FuncoesAuxiliares.gravaLog("NumeroCupomFiscal", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' ConfiguraCooParaCancelar and RecuperaCooParaCancelar also call this method, so
                ' their log shows these entry and exit lines nested inside their own. An exception
                ' yields "", which those callers treat as "no number".
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_NumeroCupomFiscal

                FuncoesAuxiliares.gravaLog("NumeroCupomFiscal", "-", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("NumeroCupomFiscal", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gera e Retorna o subTotal do cupom corrente 
        ''' </summary>
        Public Function SubTotal() As String Implements IImpressorasFiscais.SubTotal
            Try
                FuncoesAuxiliares.gravaLog("SubTotal", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                Dim retorno As String
                ' Checks for an open coupon first and asks the printer for the subtotal only when
                ' CupomFiscalAberto returns SUCESSO. Any other answer, including 2 from a failed
                ' status query, produces the fixed text "0.00". That text uses a dot, not the
                ' comma set up in inicializa.
                If CupomFiscalAberto() = SUCESSO Then
                    retorno = Me.ImpressoraFiscal.Fendatra_SubTotal
                Else
                    'Se não tem cupom aberto, o valor não pode ser obtido (nota fiscal com obs.)
                    retorno = "0.00"
                End If

                ' "0.00" is non-empty, so a closed coupon is logged as Information, the same as a
                ' real subtotal.
                FuncoesAuxiliares.gravaLog("SubTotal", "-", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("SubTotal", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Retorna a data e a hora da ECF
        ''' </summary>
        Public Function DataHora() As String Implements IImpressorasFiscais.DataHora
            Try
                FuncoesAuxiliares.gravaLog("DataHora", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' The printer's date and time text is returned without parsing, so its format is
                ' whatever the printer object produces.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_DataHora

                FuncoesAuxiliares.gravaLog("DataHora", "-", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("DataHora", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Verifica a ocorrência de uma leitura X de meio de dia pendente
        ''' </summary>
        Public Function LeituraXPendente() As Integer Implements IImpressorasFiscais.LeituraXPendente
            Try
                FuncoesAuxiliares.gravaLog("LeituraXPendente", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Always logged as Information, since any value is a normal answer. An exception
                ' returns FRACASSO, which callers cannot tell apart from a printer answer of 1.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_LeituraXPendente
                FuncoesAuxiliares.gravaLog("LeituraXPendente", "-", retorno.ToString, "Saindo da função", gravaLog, LogType.Information)
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("LeituraXPendente", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Verifica a ocorrência de uma redução Z de meio de dia pendente
        ''' </summary>
        Public Function ReducaoZPendente() As Integer Implements IImpressorasFiscais.ReducaoZPendente
            Try
                FuncoesAuxiliares.gravaLog("ReducaoZPendente", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Same contract as LeituraXPendente: the printer's code is returned unchanged, and
                ' FRACASSO is returned on an exception.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_ReducaoZPendente
                FuncoesAuxiliares.gravaLog("ReducaoZPendente", "-", retorno.ToString, "Saindo da função", gravaLog, LogType.Information)

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("ReducaoZPendente", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Informa se a impressora esta bloqueada
        ''' </summary>
        Public Function ImpressoraBloqueada() As Integer Implements IImpressorasFiscais.ImpressoraBloqueada
            Try
                FuncoesAuxiliares.gravaLog("ImpressoraBloqueada", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' An exception returns 2, a value distinct from SUCESSO and FRACASSO, so callers
                ' can separate "could not ask" from the printer's own 0 or 1.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_ImpressoraBloqueada
                FuncoesAuxiliares.gravaLog("ImpressoraBloqueada", "-", retorno.ToString, "Saindo da função", gravaLog, LogType.Information)

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("ImpressoraBloqueada", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return 2
            End Try
        End Function

        ''' <summary>
        ''' Informa se existe um cupom Aberto
        ''' </summary>
        Public Function CupomFiscalAberto() As Integer Implements IImpressorasFiscais.CupomFiscalAberto
            Try
                FuncoesAuxiliares.gravaLog("CupomFiscalAberto", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Returns 2 on an exception, like ImpressoraBloqueada. SubTotal treats only 0 as
                ' an open coupon, so 2 counts as closed there.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_CupomFiscalAberto
                FuncoesAuxiliares.gravaLog("CupomFiscalAberto", "-", retorno.ToString, "Saindo da função", gravaLog, LogType.Information)

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("CupomFiscalAberto", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return 2
            End Try
        End Function

        ''' <summary>
        ''' Informa se a impressora esta seu ambiente está em fim de papel
        ''' </summary>
        Public Function FimDePapel() As Integer Implements IImpressorasFiscais.FimDePapel
            Try
                FuncoesAuxiliares.gravaLog("FimDePapel", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Returns 2 on an exception, so a failed query is not reported as a plain yes or
                ' no.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_FimDePapel
                FuncoesAuxiliares.gravaLog("FimDePapel", "-", retorno.ToString, "Saindo da função", gravaLog, LogType.Information)

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("FimDePapel", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return 2
            End Try
        End Function

        ''' <summary>
        ''' Informa se estiver com pouco papel
        ''' </summary>
        Public Function PoucoPapel() As Integer Implements IImpressorasFiscais.PoucoPapel
            Try
                FuncoesAuxiliares.gravaLog("PoucoPapel", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Unlike FimDePapel, an exception here returns FRACASSO (1), not 2.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_PoucoPapel
                FuncoesAuxiliares.gravaLog("PoucoPapel", "-", retorno.ToString, "Saindo da função", gravaLog, LogType.Information)

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("PoucoPapel", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Retorna o grande total da ECF
        ''' </summary>
        Public Function GrandeTotal() As String Implements IImpressorasFiscais.GrandeTotal
            Try
                FuncoesAuxiliares.gravaLog("GrandeTotal", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' Returns the printer's grand total string. An empty result is logged as Warning,
                ' and "" is also what an exception returns.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_GrandeTotal()

                FuncoesAuxiliares.gravaLog("GrandeTotal", "-", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("GrandeTotal", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Obtém informação a respeito de um contador
        ''' </summary>
        ''' <param name="contador">Nome do contador a ser recuperado</param>
        Public Function ObterContador(ByVal contador As String) As String Implements IImpressorasFiscais.ObterContador
            Try
                FuncoesAuxiliares.gravaLog("ObterContador", "[" & contador & "]", "-", "Entrando na função", gravaLog, LogType.Information)

                ' The counter name is forwarded unchanged, and the printer's text for it is
                ' returned.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_ObterContador(contador)

                FuncoesAuxiliares.gravaLog("ObterContador", "[" & contador & "]", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("ObterContador", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Retorna o valor da venda bruta
        ''' </summary>
        Public Function VendaBruta() As String Implements IImpressorasFiscais.VendaBruta
            Try
                FuncoesAuxiliares.gravaLog("VendaBruta", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The result is always logged as Information, even when it is empty.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_VendaBruta
                FuncoesAuxiliares.gravaLog("VendaBruta", "-", retorno, "Saindo da função", gravaLog, LogType.Information)

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("VendaBruta", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Verifica a ocorrência de truncamento sobre a base de cálculo do ICMS
        ''' </summary>
        Public Function VerificaTruncamento() As String Implements IImpressorasFiscais.VerificaTruncamento
            Try
                FuncoesAuxiliares.gravaLog("VerificaTruncamento", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The truncation flag is returned as the printer's string; its values are not
                ' interpreted here.
                Dim retorno As String = Me.ImpressoraFiscal.Fendatra_VerificaTruncamento
                FuncoesAuxiliares.gravaLog("VerificaTruncamento", "-", retorno, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("VerificaTruncamento", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Recupera o último Coo armazenado em arquivo (estado)
        ''' </summary>
        Public Function RecuperaCooParaCancelar() As String Implements IImpressorasFiscais.RecuperaCooParaCancelar
            Try
                FuncoesAuxiliares.gravaLog("RecuperaCooParaCancelar", "-", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Reads the saved COO from the state file with "=" as the delimiter and trims it,
                ' so surrounding spaces do not spoil the empty checks and parsing below.
                Dim coo_para_cancelar As String = FuncoesAuxiliares.retornaValorDoParametro(Me.ImpressoraFiscal.arquivoDeEstadoI, "coo_para_cancelar", "=").Trim
                ' Also asks the printer for its current COO, which adds the NumeroCupomFiscal log
                ' lines. A failure there gives "".
                Dim coo_comando As String = NumeroCupomFiscal().Trim
                Dim retorno As String

                'Informa o último armazenado em arquivo ou então o da impressora (na falta do primeiro)
                If coo_para_cancelar <> "" Then
                    ' The saved number is preferred. The printer's number is used only when the
                    ' file has no value.
                    retorno = coo_para_cancelar
                Else
                    retorno = coo_comando
                End If

                'Se leu os dois valores, o do arquivo e o da impressora fiscal, verifica se um já não acionou o cupom
                Dim cooArquivo, cooImpressora As Integer
                ' The printer's number wins only when both values are non-empty integers and the
                ' saved number plus one is still below the printer's. Example: saved 100 and
                ' printer 101 keeps 100, because 101 < 101 is false; printer 102 returns 102. A
                ' non-numeric saved value such as "abc" is kept. If the saved number is
                ' Integer.MaxValue, the "+ 1" overflows, VB's checked arithmetic throws, and the
                ' result is "".
                If coo_para_cancelar <> "" AndAlso coo_comando <> "" AndAlso Integer.TryParse(coo_para_cancelar, cooArquivo) AndAlso Integer.TryParse(coo_comando, cooImpressora) AndAlso cooArquivo + 1 < cooImpressora Then
                    retorno = coo_comando
                End If

                ' The log records only the chosen value, not the two candidates it was picked
                ' from.
                FuncoesAuxiliares.gravaLog("RecuperaCooParaCancelar", "-", retorno, "Saindo da função", gravaLog, LogType.Information)

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("RecuperaCooParaCancelar", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return ""
            End Try
        End Function

        Public Function ConfigurarHorarioVerao(ativar As Boolean) As Integer Implements IImpressorasFiscais.ConfigurarHorarioVerao
            Try
                FuncoesAuxiliares.gravaLog("ConfigurarHorarioVerao", "[" & ativar & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The printer answers with a Boolean here, not an integer code. That answer is
                ' then mapped to SUCESSO or FRACASSO.
                Dim retorno As Boolean = Me.ImpressoraFiscal.Fendatra_ConfigurarHorarioVerao(ativar)
                FuncoesAuxiliares.gravaLog("ConfigurarHorarioVerao", "[" & ativar & "]", retorno.ToString, "Saindo da função", gravaLog, LogType.Information)
                ' The COO is saved whether or not the change was accepted.
                ConfiguraCooParaCancelar()

                If retorno Then
                    Return SUCESSO
                End If
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("ConfigurarHorarioVerao", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
            End Try

            ' Reached when the printer answered False or an exception was caught; both cases
            ' return FRACASSO.
            Return FRACASSO
        End Function

        Public Function HorarioVeraoAtivo() As Boolean Implements IImpressorasFiscais.HorarioVeraoAtivo
            Try
                FuncoesAuxiliares.gravaLog("HorarioVeraoAtivo", "[]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' The printer's answer is returned directly. The ReduzaoZ summary asks callers to
                ' pass this same value to that method.
                Dim retorno As Boolean = Me.ImpressoraFiscal.Fendatra_HorarioVerao()
                FuncoesAuxiliares.gravaLog("HorarioVeraoAtivo", "[]", retorno.ToString, "Saindo da função", gravaLog, LogType.Information)

                Return retorno
            Catch ex As System.Exception
                ' The exception line of this method is logged under the name
                ' "ConfigurarHorarioVerao".
                FuncoesAuxiliares.gravaLog("ConfigurarHorarioVerao", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
            End Try

            ' False comes back both when daylight saving is off and when the query threw, so
            ' callers cannot tell the two apart.
            Return False
        End Function

        Public Function RecuperarPercentualMemoriaFiscalDisponivel() As Decimal Implements IImpressorasFiscais.RecuperarPercentualMemoriaFiscalDisponivel
            ' Starts at 100, and that value is returned unchanged if the printer call throws.
            Dim percentual As Decimal = 100


            Try
                FuncoesAuxiliares.gravaLog("RecuperarPercentualMemoriaFiscalDisponivel", "[]", "-", "Entrando na função", gravaLog, LogType.Information)
                percentual = Me.ImpressoraFiscal.FendatraRecuperarPercentualMemoriaFiscalDisponivel()
                ' "N2" follows the thread culture. Under the pt-BR settings of inicializa, 87.5 is
                ' logged as "87,50".
                FuncoesAuxiliares.gravaLog("RecuperarPercentualMemoriaFiscalDisponivel", "[]", percentual.ToString("N2"), "Saindo da função", gravaLog, LogType.Information)
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("RecuperarPercentualMemoriaFiscalDisponivel", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
            End Try

            Return percentual
        End Function

        ''' <summary>
        ''' Executa uma sangria
        ''' </summary>
        ''' <param name="valor">Valor a ser sangrado</param>
        Public Function Sangria(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressorasFiscais.Sangria
            Try
                FuncoesAuxiliares.gravaLog("Sangria", "[" & valor & "], [" & indice & "]", "-", "Entrando na função", gravaLog, LogType.Information)

                ' Amount and index are forwarded as strings, with no numeric check here.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_Sangria(valor, indice)

                FuncoesAuxiliares.gravaLog("Sangria", "[" & valor & "], [" & indice & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                ' The COO is saved after the withdrawal, whatever the printer code.
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("Sangria", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Executa um suprimento
        ''' </summary>
        ''' <param name="valor">Valor do suprimento</param>
        Public Function Suprimento(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressorasFiscais.Suprimento
            Try
                FuncoesAuxiliares.gravaLog("Suprimento", "[" & valor & "], [" & indice & "]", "-", "Entrando na função", gravaLog, LogType.Information)

                ' Same flow as Sangria, but for adding cash. Amount and index are again forwarded
                ' unchanged.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_Suprimento(valor, indice)

                FuncoesAuxiliares.gravaLog("Suprimento", "[" & valor & "], [" & indice & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                ' The state file is refreshed after the cash entry, whatever the result code.
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("Suprimento", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Imprime um cupom não fiscal no cupom já aberto e fechado
        ''' </summary>
        Public Function CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal Texto As String, ByVal NumeroCupom As String) As Integer Implements IImpressorasFiscais.CupomNaoFiscalVinculado
            Try
                FuncoesAuxiliares.gravaLog("CupomNaoFiscalVinculado", "[" & FormaPagamento & "], [" & ValorForma & "], [" & Texto & "], [" & NumeroCupom & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Only Texto goes through Acentuacao; the entry log keeps the original text. No
                ' COO is saved afterwards.
                Texto = FuncoesAuxiliares.Acentuacao(Texto)
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_CupomNaoFiscalVinculado(FormaPagamento, ValorForma, Texto, NumeroCupom)
                FuncoesAuxiliares.gravaLog("CupomNaoFiscalVinculado", "[" & FormaPagamento & "], [" & ValorForma & "], [" & Texto & "], [" & NumeroCupom & "]", CStr(retorno), "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("CupomNaoFiscalVinculado", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Imprime um cupom não fiscal com o cupom já aberto
        ''' </summary>
        Public Function CupomNaoFiscalNaoVinculado(ByVal totalizador As String, ByVal valor As String, ByVal FormaPagamento As String, ByVal IndiceVinculado As String, ByVal TextoLivre As String) As Integer Implements IImpressorasFiscais.CupomNaoFiscalNaoVinculado
            Try
                FuncoesAuxiliares.gravaLog("CupomNaoFiscalNaoVinculado", "[" & totalizador & "], [" & valor & "], [" & FormaPagamento & "], [" & IndiceVinculado & "], [" & TextoLivre & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' TextoLivre is forwarded without Acentuacao, unlike Texto in
                ' CupomNaoFiscalVinculado. The COO is saved after the call.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_CupomNaoFiscalNaoVinculado(totalizador, valor, FormaPagamento, IndiceVinculado, TextoLivre)
                FuncoesAuxiliares.gravaLog("CupomNaoFiscalNaoVinculado", "[" & totalizador & "], [" & valor & "], [" & FormaPagamento & "], [" & IndiceVinculado & "], [" & TextoLivre & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))
                ConfiguraCooParaCancelar()

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("CupomNaoFiscalNaoVinculado", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Aciona um comando na porta de gaveta da impressora
        ''' </summary>
        Public Function AbreGaveta() As Integer Implements IImpressorasFiscais.AbreGaveta
            Try
                FuncoesAuxiliares.gravaLog("AbreGaveta", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' The drawer command goes straight to the printer. The integer result is returned,
                ' and the state file is not touched.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_AbreGaveta

                FuncoesAuxiliares.gravaLog("AbreGaveta", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("AbreGaveta", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Autentica um documento não fiscal
        ''' </summary>
        Public Function Autenticacao() As Integer
            Try
                FuncoesAuxiliares.gravaLog("Autenticacao", "-", "-", "Entrando na função", gravaLog, LogType.Information)

                ' This method is not part of IImpressorasFiscais. It returns the printer's code,
                ' or FRACASSO on an exception.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_Autenticacao
                FuncoesAuxiliares.gravaLog("Autenticacao", "-", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("Autenticacao", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Cadastra uma forma de pagamento na impressora fiscal.
        ''' </summary>
        Public Function CadastraFormaPagamento(ByVal FormaPagamento As String) As Integer
            Try
                FuncoesAuxiliares.gravaLog("CadastraFormaPagamento", "[" & FormaPagamento & "]", "-", "Entrando na função", gravaLog, LogType.Information)
                ' Not on the interface either. The payment-form name is forwarded unchanged to the
                ' printer.
                Dim retorno As Integer = Me.ImpressoraFiscal.Fendatra_CadastraFormaPagamento(FormaPagamento)
                FuncoesAuxiliares.gravaLog("CadastraFormaPagamento", "[" & FormaPagamento & "]", retorno.ToString, "Saindo da função", gravaLog, DeterminaTipoLog(retorno))

                Return retorno
            Catch ex As System.Exception
                FuncoesAuxiliares.gravaLog("CadastraFormaPagamento", "-", "-", MensagemExcecaoParaLog(ex), gravaLog, LogType.Exception)
                Return FRACASSO
            End Try
        End Function

        ''' <summary>
        ''' Utiliza a funçãol gravaLinhasEmArquivo
        ''' </summary>
        ''' <param name="Caminho">Caminho a partir de um arquivo XML</param>
        ''' <param name="ModoAbertura">Informação usada para abrir o textStream</param>
        ''' <param name="StrConteudo">String de conteudo</param>
        Public Function gravaEmArquivo(ByVal Caminho As String, ByVal ModoAbertura As String, ByVal StrConteudo As String) As Integer
            ' No printer and no Try are involved, so this method works before inicializa. It
            ' always returns SUCESSO, and any exception from gravaLinhasEmArquivo reaches the
            ' caller.
            FuncoesAuxiliares.gravaLog("gravaEmArquivo", "[" & Caminho & "], [" & ModoAbertura & "], [" & StrConteudo & "]", "-", "-", gravaLog, LogType.Information)
            ' ModoAbertura is passed through unchanged; its meaning is defined by
            ' gravaLinhasEmArquivo.
            FuncoesAuxiliares.gravaLinhasEmArquivo(Caminho, ModoAbertura, StrConteudo)

            Return SUCESSO
        End Function

        ''' <summary>
        ''' Utiliza a função retornaValorDoParametro para buscar um valor direto da implementação
        '''   No arquivo de configuração não existirão ACENTOS
        ''' </summary>
        Public Function ValorDoParametro(Caminho As String, Parametro As String, delimitador As String) As String Implements IImpressorasFiscais.ValorDoParametro
            FuncoesAuxiliares.gravaLog("ValorDoParametro", "[" & Caminho & "], [" & Parametro & "], [" & delimitador & "]", "-", "Entrando na função", gravaLog, LogType.Information)
            ' No Try here, so a failure in retornaValorDoParametro propagates instead of being
            ' turned into "". This is the same lookup that RecuperaCooParaCancelar uses on the
            ' state file.
            Dim retorno As String = FuncoesAuxiliares.retornaValorDoParametro(Caminho, Parametro, delimitador)

            FuncoesAuxiliares.gravaLog("ValorDoParametro", "[" & Caminho & "], [" & Parametro & "], [" & delimitador & "]", retorno, "Saindo da função", gravaLog, LogType.Information)
            Return retorno
        End Function

        ''' <summary>
        ''' Utiliza a função apagaArquivo para apagar um arquivo vinculado à impressora
        ''' </summary>
        ''' <param name="Caminho">Caminho a partir de um arquivo XML</param>
        Public Function apagaArquivo(Caminho As String) As Integer
            FuncoesAuxiliares.gravaLog("apagaArquivo", "[" & Caminho & "]", "-", "-", gravaLog, LogType.Information)
            ' Returns SUCESSO whether or not a file was deleted; only an exception from
            ' apagaArquivo signals a problem.
            FuncoesAuxiliares.apagaArquivo(Caminho)

            Return SUCESSO
        End Function

        ''' <summary>
        ''' Utiliza a funçãol atualizaArquivo
        ''' </summary>
        ''' <param name="Caminho">Caminho a partir de um arquivo XML</param>
        ''' <param name="StrConteudo">String de conteudo</param>
        ''' <param name="delimitador">O delimitador que será atualizado no arquivo E seu novo valor</param>
        Public Function atualizaEmArquivo(Caminho As String, StrConteudo As String, delimitador As String) As Integer Implements IImpressorasFiscais.atualizaEmArquivo
            FuncoesAuxiliares.gravaLog("atualizaEmArquivo", "[" & Caminho & "], [" & StrConteudo & "], [" & delimitador & "]", "-", "-", gravaLog, LogType.Information)
            ' Same helper that ConfiguraCooParaCancelar uses. Calling it with the state-file path
            ' and a coo_para_cancelar line changes what RecuperaCooParaCancelar returns.
            FuncoesAuxiliares.atualizaArquivo(Caminho, StrConteudo, delimitador)

            Return SUCESSO
        End Function

        ''' <summary>
        ''' Utiliza a função System.IO.File.Exists para verificar se o arquivo passado por parametro existe
        ''' </summary>
        ''' <param name="Caminho">Caminho a partir de um arquivo XML</param>
        Public Function existeArquivo(Caminho As String) As Integer
            FuncoesAuxiliares.gravaLog("existeArquivo", "[" & Caminho & "]", "-", "Entrando na função", gravaLog, LogType.Information)
            Dim retorno As Integer
            ' Returns 0 when the file exists and 1 otherwise, following the SUCESSO and FRACASSO
            ' codes rather than True and False. File.Exists returns False for an empty or invalid
            ' path, so those cases give FRACASSO.
            If System.IO.File.Exists(Caminho) Then
                retorno = SUCESSO
            Else
                retorno = FRACASSO
            End If
            FuncoesAuxiliares.gravaLog("existeArquivo", "[" & Caminho & "]", CStr(retorno), "Saindo da função", gravaLog, LogType.Information)

            Return retorno
        End Function

        ''' <summary>
        ''' Este método não deve ser mais utilizado. Foi mantido aqui apenas para compatibilidade com versões antigas.
        ''' </summary>
        <Obsolete("Este método não deve ser mais utilizado. Foi mantido aqui apenas para compatibilidade com versões antigas.")> _
        Public Sub SinalizaSucesso()
        End Sub

        ''' <summary>
        ''' Este método não deve ser mais utilizado. Foi mantido aqui apenas para compatibilidade com versões antigas.
        ''' </summary>
        <Obsolete("Este método não deve ser mais utilizado. Foi mantido aqui apenas para compatibilidade com versões antigas.")> _
        Public Sub SinalizaFalha()
        End Sub


        ''' <summary>
        ''' Este método não deve ser mais utilizado. Foi mantido aqui apenas para compatibilidade com versões antigas.
        ''' </summary>
        <Obsolete("Este método não deve ser mais utilizado. Foi mantido aqui apenas para compatibilidade com versões antigas.")> _
        Public Sub bloqueiaTeclado()
        End Sub

        ''' <summary>
        ''' Este método não deve ser mais utilizado. Foi mantido aqui apenas para compatibilidade com versões antigas.
        ''' </summary>
        <Obsolete("Este método não deve ser mais utilizado. Foi mantido aqui apenas para compatibilidade com versões antigas.")> _
        Public Sub desbloqueiaTeclado()
        End Sub

        ''' <summary>
        ''' Grava uma linha no log com as informações passadas
        ''' </summary>
        Public Sub gravarLog(ByVal NomeFunc As String, ByVal Parametros As String, ByVal Retorno As String, ByVal Outros As String)
            ' Lets callers add their own lines using the same logging flag, always at Information
            ' level.
            FuncoesAuxiliares.gravaLog(NomeFunc, Parametros, Retorno, Outros, gravaLog, LogType.Information)
        End Sub

        ''' <summary>
        ''' Recupera os parâmetros do arquivo passado como parâmetros
        ''' </summary>
        ''' <param name="Caminho">Caminho a partir de um arquivo XML</param>
        ''' <param name="delimitador">A linha do delimitador separada por COLON(:)</param>
        Public Function recuperaParametros(ByVal Caminho As String, ByVal delimitador As String) As String
            FuncoesAuxiliares.gravaLog("recuperaParametros", "[" & Caminho & "],[" & delimitador & "]", "-", "-", gravaLog, LogType.Information)
            ' The result is assigned to the function name and then returned; the value comes from
            ' FuncoesAuxiliares.recuperaParametros unchanged.
            recuperaParametros = FuncoesAuxiliares.recuperaParametros(Caminho, delimitador)
            Return recuperaParametros
        End Function

        ''' <summary>
        ''' Método que apaga linhas de um arquivo
        ''' </summary>
        Public Sub apagaLinhasArquivo(Caminho As String, Parametro As String, delimitador As String)
            FuncoesAuxiliares.gravaLog("apagaLinhasArquivo", "[" & Caminho & "],[" & Parametro & "],[" & delimitador & "]", "-", "-", gravaLog, LogType.Information)
            ' Forwards to FuncoesAuxiliares.apagaLinhasArquivo with no Try, so its exceptions
            ' reach the caller.
            FuncoesAuxiliares.apagaLinhasArquivo(Caminho, Parametro, delimitador)
        End Sub

#End Region

    End Class

End Namespace

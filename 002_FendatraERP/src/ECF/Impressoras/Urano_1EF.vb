Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Security.Permissions

Namespace ECF.Impressoras

    Partial Friend Class Urano_1EF
        Implements IImpressora

        ''' <summary>
        ''' Backing field of gravaLogI, which is passed to every gravaLog call in this class.
        ''' </summary>
        Private _gravaLog As Boolean
        ''' <summary>
        ''' Path of a state file, set through arquivoDeEstadoI. When it is neither empty nor
        ''' Nothing, Fendatra_FechaCupom writes "estado=2" into it after each payment the printer
        ''' accepts and again when an exception escapes. Nothing compares equal to "" in Visual
        ''' Basic, so an unset path skips both writes.
        ''' </summary>
        Private _arquivoDeEstado As String
        ''' <summary>
        ''' Backing field of impressaoLinhaI. No other member of this class reads it.
        ''' </summary>
        Private _impressaoLinha As Boolean

        ''' <summary>
        ''' Free text is padded to a multiple of this many characters before it is sent, in
        ''' Fendatra_FechaCupom, Fendatra_RelatorioGerencial and Fendatra_CupomNaoFiscalVinculado.
        ''' The 192- and 480-character limits below are 4 and 10 of these blocks.
        ''' </summary>
        Private Const BUFFERMIN As Integer = 48
        Private Const BUFFERMAX As Integer = 300

        ''' <summary>
        ''' Maps a raw library code to a Portuguese message, used only for the log line written by
        ''' Fendatra_TrataRetorno. Codes 1–29 describe library and serial-port failures, 33 is
        ''' success, and higher codes report a rejected command or the printer's fiscal state. Codes
        ''' with no case, such as 30, 46 or 200, return an empty string, so the log shows the number
        ''' with a blank description.
        ''' </summary>
        Private Function VerificaRetornoImpressora(ByVal iRetorno As Integer) As String
            Select Case iRetorno
                Case 1 : Return "DLL já Inicializada"
                Case 2 : Return "DLL não Inicializada"
                Case 3 : Return "Falha no acessso a porta serial"
                Case 4 : Return "Falha na configuração da porta serial"
                Case 5 : Return "Porta serial não inicializada"
                Case 6 : Return "Falha na transmissão: outra transmissão em andamento"
                Case 7 : Return "Tamanho do comando muito grande para a DLL"
                Case 8 : Return "Impressora fora de linha, desligada ou desconectada"
                Case 9 : Return "Falha geral na transmissão do comando"
                Case 10 : Return "Timeout na recepção da resposta da impressora"
                Case 11 : Return "Falha geral na recepção da resposta"
                Case 12 : Return "Falha no acesso aos buffers internos da porta serial"
                Case 13 : Return "Erro de frame na comunicação"
                Case 14 : Return "Erro de overrun na comunicação"
                Case 15 : Return "Break detectado na comunicação"
                Case 16 : Return "Erro de acesso a porta serial durante a recepção"
                Case 17 : Return "Tamanho do buffer de recepção da porta serial insuficiente para recepção dos dados"
                Case 18 : Return "Erro de paridade na comunicação"
                Case 19 : Return "Tamanho do buffer de transmissão da porta serial insuficiente para comunicação"
                Case 20 : Return "Falha no acesso ao arquivo de configuração de cheques"
                Case 21 : Return "Banco inexistente"
                Case 22 : Return "Coordenada(s) do campo Valor inválida(s)"
                Case 23 : Return "Coordenada(s) do campo Extenso inválida(s)"
                Case 24 : Return "Coordenada(s) do campo Favorecido inválida(s)"
                Case 25 : Return "Coordenada(s) do campo Cidade inválida(s)"
                Case 26 : Return "Coordenada(s) do campo Mensagem inválida(s)"
                Case 27 : Return "Coordenada(s) do campo Data inválida(s)"
                Case 28 : Return "Valor do campo Espaçamento inválida"
                Case 29 : Return "Erro interno na comunicação com a impressora"
                Case 33 : Return "Comando OK!"
                Case 34 : Return "Cancelamento inválido"
                Case 35 : Return "Abertura do dia inválida"
                Case 36 : Return "Alíquota não carregada"
                Case 37 : Return "Erro de gravação na memória fiscal"
                Case 38 : Return "Número máximo de troca de estabelecimentos alcançado"
                Case 39 : Return "Erro no byte verificador da memória fiscal"
                Case 40 : Return "Impressora em intervenção técnica"
                Case 41 : Return "Memória fiscal desconectada"
                Case 42 : Return "Índice de Alíquota inválido"
                Case 43 : Return "Não houve desconto anterior"
                Case 44 : Return "Desconto inválido"
                Case 45 : Return "Não houve acréscimo no subtotal"
                Case 47 : Return "Violação da memória RAM"
                Case 48 : Return "Comando aceito apenas em intervenção técnica"
                Case 49 : Return "Memória fiscal já inicializada"
                Case 50 : Return "Fechamento não realizado"
                Case 51 : Return "Fechamento já realizado"
                Case 52 : Return "Comando fora de seqüência"
                Case 53 : Return "Não começou venda"
                Case 54 : Return "Não houve pagamento"
                Case 55 : Return "Cupom já totalizado"
                Case 56 : Return "Comando inexistente"
                Case 57 : Return "Timeout de RX"
                Case 59 : Return "Não houve desconto no subtotal"
                Case 61 : Return "Valor do desconto inválido"
                Case 62 : Return "Operação não permitida em documento não fiscal"
                Case 63 : Return "Cancelamento do cupom inválido"
                Case 65 : Return "Atualização do horário de verão não permitida neste horário"
                Case 66 : Return "Alíquota indisponível"
                Case 67 : Return "Troca dos dados do clichê apenas após o fechamento"
                Case 69 : Return "Memória fiscal cheia"
                Case 70 : Return "Troca de situação tributária apenas após fechamento"
                Case 71 : Return "Código da mercadoria inválido"
                Case 72 : Return "Limite do valor do item ultrapassado"
                Case 73 : Return "Clichê já impresso"
                Case 74 : Return "Acerto do horário de verão permitido apenas após fechamento"
                Case 75 : Return "Acerto do horário de verão permitido apenas uma vez ao dia"
                Case 76 : Return "Relógio inconsistente"
                Case 77 : Return "Data não pode ser menor que a última gravada na MF"
                Case 78 : Return "Registrador indisponível"
                Case 80 : Return "Registrador inválido"
                Case 81 : Return "Número máximo de troca de símbolo da moeda alcançado"
                Case 82 : Return "Falta papel para autenticar documento"
                Case 83 : Return "Não há item a descontar"
                Case 84 : Return "Transação inexistente"
                Case 85 : Return "Transação já cancelada"
                Case 86 : Return "Não documentado"
                Case 87 : Return "Falta papel"
                Case 88 : Return "Acréscimo no subtotal inválido"
                Case 89 : Return "Desconto no subtotal inválido"
                Case 90 : Return "Valor do relógio inválido"
                Case 91 : Return "Montante da operação igual a zero"
                Case 92 : Return "Redução não permitida em intervenção técnica"
                Case 93 : Return "Índice de forma de pagamento inválido"
                Case 94 : Return "Forma de pagamento indisponível"
                Case 95 : Return "Troca de forma de pagamento apenas após fechamento"
                Case 96 : Return "Limite de autenticação alcançado"
                Case 97 : Return "Finalizadora não habilitada"
                Case 98 : Return "Valor unitário inválido"
                Case 99 : Return "Quantidade inválida"
                Case 100 : Return "Taxa inválida"
                Case 102 : Return "Índice não vinculado inválido"
                Case 103 : Return "Documento não vinculado indisponível"
                Case 104 : Return "Troca de documento não vinculado apenas após fechamento"
                Case 105 : Return "Vinculado não encontrado"
                Case 106 : Return "Valor da alíquota inválido"
                Case 107 : Return "Inscrição Estadual ou CNPJ inválido"
                Case 108 : Return "Opração inválida"
                Case 109 : Return "Número de vinculados por cupom excedido"
                Case 110 : Return "Vinculado cheio"
                Case 111 : Return "Acréscimo financeiro não habilitado"
                Case 117 : Return "Intervenção técnica"
                Case 118 : Return "Em período de venda"
                Case 119 : Return "Em venda de item"
                Case 120 : Return "Em pagamento"
                Case 121 : Return "Em comercial"
                Case 124 : Return "Dia fechado"
                Case 125 : Return "Em documento não vinculado"
                Case 126 : Return "Em relatório gerencial"
                Case 127 : Return "Em documento vinculado"
                Case Else : Return ""
            End Select
        End Function

#Region " IMPaRTa DA dll1EFC4 "

        ''' <summary>
        ''' Bindings to the native library. Declare without a charset modifier marshals strings as
        ''' ANSI. Every parameter except LeRegistrador's output buffer is declared as String, so
        ''' callers turn amounts, indexes and counts into text first. Each function returns the raw
        ''' status code that the rest of the class compares with 33.
        ''' </summary>
        Private Declare Function Relatorio_XZ Lib "dll1efc4.dll" (ByVal tiporel As String) As Integer
        Private Declare Function InicializaDLL Lib "dll1efc4.dll" (ByVal porta As String) As Integer
        Private Declare Function FinalizaDLL Lib "dll1efc4.dll" () As Integer

        Private Declare Function FinalizaRelatorio Lib "dll1efc4.dll" (ByVal operador As String) As Integer
        Private Declare Function AvancaLinhas Lib "dll1efc4.dll" (ByVal linhas As String) As Integer
        Private Declare Function ImprimeCabecalho Lib "dll1efc4.dll" () As Integer
        Private Declare Function VendaItem Lib "dll1efc4.dll" (ByVal codigo As String, ByVal descricao As String, ByVal quant As String, ByVal valor As String, ByVal taxa As String, ByVal unidade As String, ByVal formato As String) As Integer
        Private Declare Function CancelaItem Lib "dll1efc4.dll" (ByVal descricao As String, ByVal transacao As String) As Integer
        Private Declare Function DescontoItem Lib "dll1efc4.dll" (ByVal cancela As String, ByVal descricao As String, ByVal valor As String) As Integer
        Private Declare Function Pagamento Lib "dll1efc4.dll" (ByVal Forma As String, ByVal descricao As String, ByVal valor As String, ByVal Acumular As String) As Integer
        Private Declare Function FechaCupom Lib "dll1efc4.dll" (ByVal operador As String) As Integer
        Private Declare Function LinhasLivres Lib "dll1efc4.dll" (ByVal linha As String) As Integer
        Private Declare Function CancelaVenda Lib "dll1efc4.dll" (ByVal operador As String) As Integer
        Private Declare Function CancelaCupom Lib "dll1efc4.dll" (ByVal Autorizacao As String, ByVal operador As String) As Integer
        Private Declare Function AcrescimoSubtotal Lib "dll1efc4.dll" (ByVal Operacao As String, ByVal descricao As String, ByVal valor As String) As Integer
        Private Declare Function DescontoSubtotal Lib "dll1efc4.dll" (ByVal Operacao As String, ByVal descricao As String, ByVal valor As String) As Integer
        Private Declare Function CargaAliquotaTipo Lib "dll1efc4.dll" (ByVal aliquota As String, ByVal valor As String, ByVal Tipo As String) As Integer
        Private Declare Function CargaCliche Lib "dll1efc4.dll" (ByVal Tipo As String, ByVal linha1 As String, ByVal linha2 As String, ByVal linha3 As String, ByVal loja As String, ByVal sequencia As String, ByVal cgc As String, ByVal ie As String, ByVal Destino As String) As Integer
        Private Declare Function Propaganda Lib "dll1efc4.dll" (ByVal Tipo As String, ByVal texto As String) As Integer
        Private Declare Function ProgramaRelogio Lib "dll1efc4.dll" (ByVal Tipo As String, ByVal data As String, ByVal hora As String) As Integer
        Private Declare Function AbreGaveta Lib "dll1efc4.dll" () As Integer
        Private Declare Function CargaNaoVinculado Lib "dll1efc4.dll" (ByVal codigo As String, ByVal descricao As String) As Integer
        Private Declare Function EmiteNaoVinculado Lib "dll1efc4.dll" (ByVal codigo As String, ByVal descricao As String, ByVal valor As String) As Integer
        Private Declare Function EstadoImpressora Lib "dll1efc4.dll" () As Integer
        ''' <summary>
        ''' Reads the register named by the code string into the StringBuilder, and the builder's
        ''' capacity sizes the buffer the library fills. Callers allocate 22 characters, or 31 in
        ''' Fendatra_CadastraFormaPagamento, and trim the result before using it.
        ''' </summary>
        Private Declare Function LeRegistrador Lib "dll1efc4.dll" (ByVal registrador As String, ByVal valor As StringBuilder) As Integer
        Private Declare Function Autentica Lib "dll1efc4.dll" () As Integer
        Private Declare Function LeSensor Lib "dll1efc4.dll" (ByVal sensor As String) As Integer
        Private Declare Function IdComprador Lib "dll1efc4.dll" (ByVal razao As String, ByVal Tipo As String, ByVal cgc As String, ByVal linha1 As String, ByVal linha2 As String) As Integer
        Private Declare Function CupomStub Lib "dll1efc4.dll" (ByVal operador As String) As Integer
        Private Declare Function VersaoDLL Lib "dll1efc4.dll" (ByVal Versao As String) As Integer
        Private Declare Function LeituraMF Lib "dll1efc4.dll" (ByVal Tipo As String, ByVal inicio As String, ByVal fim As String, ByVal arquivo As String) As Integer
        Private Declare Function FormaPagamento Lib "dll1efc4.dll" (ByVal Forma As String, ByVal descricao As String) As Integer
        Private Declare Function EmiteVinculado Lib "dll1efc4.dll" (ByVal coo As String, ByVal sequencia As String) As Integer
        Private Declare Function TransferFinanceira Lib "dll1efc4.dll" (ByVal valor As String, ByVal origem As String, ByVal Destino As String) As Integer
        Private Declare Function HabAcrescFinanceiro Lib "dll1efc4.dll" (ByVal flag As String) As Integer

#End Region

        '-----------------------------------------------------------------------
        'FUNÇÕES AUXILIARES
        '-----------------------------------------------------------------------
#Region " FUNÇÕES AUXILIARES "

        ''' <summary>
        ''' Feeds the given number of lines, sending the count as text (8 becomes "8"). The return
        ''' code is not looked at, and an exception from the native call is logged as an Exception
        ''' entry instead of propagating, so a failed feed cannot abort the receipt or report that
        ''' has just been printed. Callers use 8 lines after closing documents and reports.
        ''' </summary>
        Private Sub AvancarLinhas(ByVal numLinhas As Integer)
            Try
                AvancaLinhas(numLinhas.ToString)
            Catch ex As Exception
                gravaLog("AvancaLinhas", ("[" & numLinhas.ToString & "]"), "-", "Erro: " & ex.Message, Me.gravaLogI, LogType.Exception)
            End Try
        End Sub

        ''' <summary>
        ''' Produces the digits-only amount the library expects. Dots become commas, FormatNumber
        ''' rounds to CasasDecimais places under the current culture, and then every dot and comma
        ''' is removed. With a comma-decimal, dot-grouping culture and two places, "1234.5" becomes
        ''' "1.234,50" and then "123450". With zero places, "7" would give "7". A non-numeric Valor
        ''' makes FormatNumber throw.
        ''' </summary>
        Private Function FormataMonetario(ByVal Valor As String, ByVal CasasDecimais As Integer) As String
            Return FormatNumber(Valor.Replace(".", ","), CasasDecimais).Replace(".", "").Replace(",", "")
        End Function

        ''' <summary>
        ''' For TipoQtde "I", CInt turns the quantity into a whole number and rounds any fraction to
        ''' even, so "2.5" gives "2". Otherwise FormatNumber fixes CasasDecimais places and only the
        ''' grouping dots are stripped, so the decimal comma stays. With three places, "1.5" becomes
        ''' "1,500". The comparison is case-sensitive, so "i" takes the decimal path.
        ''' </summary>
        Private Function FormataQuantidade(ByVal Qtde As String, ByVal CasasDecimais As Integer, ByVal TipoQtde As String) As String
            Qtde = Qtde.Replace(".", ",")
            If "I".Equals(TipoQtde) = True Then
                Qtde = CInt(Qtde).ToString()
            Else
                Qtde = FormatNumber(CDbl(Qtde), CasasDecimais).Replace(".", "")
            End If
            Return Qtde
        End Function

        ''' <summary>
        ''' Percent discount for a whole line. Unit price times quantity is rounded to 2 places,
        ''' then multiplied by the percent over 100, rounded again and stripped of the dots and comma.
        ''' Example: "10.00" × "3" = 30,00; at "10" percent that is 3, so "3,00" becomes "300".
        ''' </summary>
        Private Function FormataDesconto(ByVal ValorUnitario As String, ByVal qtde As String, ByVal PercentualDesconto As String) As String
            Dim ValorDescontoCalculado As String
            ' The comma replacements let CDbl read dot-decimal input under a comma-decimal
            ' culture, the same convention FormataMonetario uses.
            ValorDescontoCalculado = FormatNumber((CDbl(ValorUnitario.Replace(".", ",")) * CDbl(qtde.Replace(".", ","))), 2)
            ValorDescontoCalculado = (CDbl(ValorDescontoCalculado) * CDbl(PercentualDesconto.Replace(".", ",")) / 100).ToString()
            ValorDescontoCalculado = FormatNumber(ValorDescontoCalculado, 2)
            Return ValorDescontoCalculado.Replace(".", "").Replace(",", "")
        End Function

#End Region

        '-----------------------------------------------------------------------
        'PROPRIEDADES
        '-----------------------------------------------------------------------
#Region " PROPRIEDADES "

        '--PROPRIEDADES DO OBJETO--
        Private Property gravaLogI() As Boolean Implements IImpressora.gravaLogI
            Get
                If IsNothing(_gravaLog) = True Then _gravaLog = False
                Return _gravaLog
            End Get
            Set(ByVal value As Boolean)
                _gravaLog = value
            End Set
        End Property

        '--CONFIGURAÇÕES DA IMPRESSORA--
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
                If IsNothing(_impressaoLinha) = True Then _impressaoLinha = False
                Return _impressaoLinha
            End Get
            Set(ByVal value As Boolean)
                _impressaoLinha = value
            End Set
        End Property

#End Region

        '-----------------------------------------------------------------------
        'MÉTODOS SOBRECARREGADOS
        '-----------------------------------------------------------------------
#Region " MÉTODOS SOBRECARREGADOS "

        ''' <summary>
        ''' Folds a raw code into the interface convention. 0 and 33 give 0, 999 gives -2, and
        ''' anything else gives 1 after an Information log entry that pairs the code with its
        ''' message. For example, 87 logs "[87 - Falta papel]" and returns 1, and 30 logs "[30 - ]"
        ''' and returns 1.
        ''' </summary>
        Private Function Fendatra_TrataRetorno(ByVal fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno
            If fRetorno = 0 Or fRetorno = 33 Then 'Resposta Nula para operações que não testam o status
                Return 0
            ElseIf fRetorno = 999 Then 'Retorno que indica modelo não suportado
                Return -2
            Else
                gravaLog("Fendatra_TrataRetorno", "-", "-", "Status da impressora: [" & fRetorno & " - " & VerificaRetornoImpressora(fRetorno) & "]", Me.gravaLogI, LogType.Information)
                Return 1
            End If
        End Function

#End Region

        '-----------------------------------------------------------------------
        'CONFIGURAÇÕES
        '-----------------------------------------------------------------------
#Region " CONFIGURAÇÕES "

        ''' <summary>
        ''' Returns 0 when the library file exists in the Windows system directory and 1 otherwise.
        ''' It only checks that the file exists and does not load it or call into it.
        ''' </summary>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias
            If System.IO.File.Exists(Environment.SystemDirectory & "\\dll1efc4.dll") = True Then
                Return 0
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' A blank or all-space port name falls back to "COM1". The result of InicializaDLL is
        ''' folded, so a library answer of 0 or 33 reports success.
        ''' </summary>
        Public Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressora.Fendatra_IniciaComunicacao
            If porta.Trim() = "" Then porta = "COM1"
            Return Fendatra_TrataRetorno(InicializaDLL(porta))
        End Function

        ''' <summary>
        ''' Closes the library's connection and folds its code.
        ''' </summary>
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao
            Return Fendatra_TrataRetorno(FinalizaDLL())
        End Function

#End Region

        '-----------------------------------------------------------------------
        'COMANDOS
        '-----------------------------------------------------------------------
#Region " COMANDOS "

        '-------------------------------------------
        '--COMANDOS DE VERIFICAÇÃO DA IMPRESSORA  --
        '-------------------------------------------

        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada
            ' Any state of 33 or more counts as on, since it means the printer answered with
            ' success or with a fiscal state such as 124 "Dia fechado". Codes 1–29, which are
            ' library or serial failures, and 0 count as off. The raw state is logged either way.
            Dim iStatus As Integer = EstadoImpressora()
            gravaLog("EstadoImpressora", "-", iStatus.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iStatus >= 33 Then
                Return 0 'Impressora ligada
            Else
                Return 1 'Impressora desligada
            End If
        End Function

        '-----------------------
        '--COMANDOS DE VENDAS--
        '-----------------------

        Public Function Fendatra_FechaCupom(ByVal formasPagamento As String, ByVal valoresFormasPagamento As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, ByVal textoComplementar As String, ByVal IndiceVinculado As String, ByVal Nome As String, ByVal Cpf As String) As String Implements IImpressora.Fendatra_FechaCupom
            ' Closes the sale receipt and returns its six-digit number, or "" when a check fails
            ' or the operator gives up. The steps run in a fixed order: validate the amounts
            ' against the current subtotal, apply the subtotal surcharge or discount, register
            ' each payment, confirm nothing is left to pay, print trailer text, close, and then
            ' feed paper and read the number. The order matters because the printer takes payments
            ' only after the subtotal adjustment and closes only once payments cover the total.
            ' FuncoesAuxiliares.ValorFormasPagamentoFechaCupom returning False stops the method
            ' before any command is sent.
            Dim sNumeroCupom As String
            Dim i As Integer
            Dim SubTotal As String
            ' -1 matches no payment position, so every payment is sent with the flag "0" unless
            ' IndiceVinculado is numeric.
            Dim iPosicaoFormaEspecial As Integer = -1
            Try

                'Checando o valor informado
                If FuncoesAuxiliares.ValorFormasPagamentoFechaCupom(valoresFormasPagamento, Fendatra_SubTotal(), TipoAcrescimoDesconto, ValorAcrescimoDesconto, Me.gravaLogI) = False Then Return ""

                'Aplicando acréscimo ou desconto no subtotal.
                Dim sValor As String
                ' The adjustment is sent only when it is positive. TipoAcrescimoDesconto "1" sends
                ' it as a subtotal surcharge, and any other value sends it as a subtotal discount.
                ' In both cases the amount goes as digits with two places, so "5.5" becomes "550".
                ' The return code is logged before moving on to payments.
                If CDbl(Replace(ValorAcrescimoDesconto, ".", ",")) > 0 Then
                    sValor = FormataMonetario(ValorAcrescimoDesconto, 2)
                    If "1".Equals(TipoAcrescimoDesconto) = True Then
                        Dim sOperacao As String : sOperacao = "2"
                        Dim sDescricao As String : sDescricao = ""
                        i = AcrescimoSubtotal(sOperacao, sDescricao, sValor)
                        gravaLog("AcrescimoSubtotal", "[2], [], [" & sValor & "]", i.ToString(), "Retorno da impressora; Acréscimo na finalização do cupom;", Me.gravaLogI, LogType.Information)
                    Else
                        Dim sOperacao As String : sOperacao = "0"
                        Dim sDescricao As String : sDescricao = ""
                        i = DescontoSubtotal(sOperacao, sDescricao, sValor)
                        gravaLog("DescontoSubtotal", "[0], [], [" & sValor & "]", i.ToString(), "Retorno da impressora; Desconto na finalização do cupom;", Me.gravaLogI, LogType.Information)
                    End If
                End If

                ' IndiceVinculado is a zero-based position in the payment list, and the payment at
                ' that position is sent with the last Pagamento argument "1" while all the others
                ' get "0". For example, "1" with payment codes "01###02" flags "02". A non-numeric
                ' value keeps -1.
                If IsNumeric(IndiceVinculado) = True Then iPosicaoFormaEspecial = CInt(IndiceVinculado)

                'Inserindo as formas de pagamento
                Dim sFormasPagamento() As String = Split(formasPagamento, "###")
                Dim sValoresFormasPagamento() As String = Split(valoresFormasPagamento, "###")
                For i = 0 To sFormasPagamento.Length - 1
                    ' Payments of zero or less are skipped without any call, so a code paired with
                    ' "0.00" never reaches the printer.
                    If CDbl(sValoresFormasPagamento(i).Replace(".", ",")) > 0 Then
                        sValor = FormataMonetario(sValoresFormasPagamento(i), 2)
                        Dim sFormaEspecial As String

                        ' Each payment is retried until the printer answers 33. On any other code
                        ' the operator is asked whether to try again, and answering No returns ""
                        ' at once, leaving the payments already accepted on the open receipt.
                        Do
                            If iPosicaoFormaEspecial = i Then sFormaEspecial = "1" Else sFormaEspecial = "0"

                            Dim sDescricao As String : sDescricao = ""
                            Dim iRetorno As Integer = Pagamento(sFormasPagamento(i), sDescricao, sValor, sFormaEspecial)
                            gravaLog("Pagamento", "[" & sFormasPagamento(i).Trim() & "], [], [" & sValor & "], [" & sFormaEspecial & "]", iRetorno.ToString(), "Retorno da impressora; Formas de pagamento;", Me.gravaLogI, LogType.Information)
                            If iRetorno <> 33 Then
                                If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return ""
                            Else
                                'Como o pagamento foi executado então, verifica-se se há existe arquivo de estado.
                                If arquivoDeEstadoI <> "" Then FuncoesAuxiliares.atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                                Exit Do
                            End If
                        Loop
                    End If
                Next

                'Verificando se os pagamentos fecharam o cupom.
                Do
                    ' After the payments the remaining subtotal must be zero. An empty reading
                    ' means a register or state read failed, so the operator is asked to retry. A
                    ' positive remainder is logged and ends the method with "", because the
                    ' amounts did not cover the receipt. Fendatra_SubTotal returns a dot-decimal
                    ' string, which is why the dot is swapped for a comma before CDbl.
                    SubTotal = Fendatra_SubTotal()
                    If SubTotal = "" Then
                        If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return ""
                    Else
                        If CDbl(Replace(SubTotal, ".", ",")) > 0 Then gravaLog("Fendatra_SubTotal", "-", SubTotal, "Os valores informados não foram suficientes para fechar o cupom.", Me.gravaLogI, LogType.Information) : Return ""
                        Exit Do
                    End If
                Loop

                'Imprimindo texto complementar
                textoComplementar = textoComplementar.Replace("<B>", "").Replace("</B>", "")
                ' Trailer text has its <B> tags removed and is split on <BR>. Each piece is then
                ' padded with spaces up to the next multiple of 48 characters. "Obrigado" (8
                ' characters) gets 40 spaces, and an exactly 48-character line gets 48 more
                ' because 48 Mod 48 is 0. Blank text skips the Propaganda call entirely.
                If textoComplementar <> "" Then
                    Dim aTemp2() As String = Split(textoComplementar, "<BR>")
                    textoComplementar = ""
                    For i = LBound(aTemp2) To UBound(aTemp2)
                        textoComplementar = textoComplementar & aTemp2(i) & (Space(BUFFERMIN - (aTemp2(i).Length Mod BUFFERMIN)))
                    Next

                    ' 192 characters is four 48-character blocks, so at most the first four padded
                    ' lines are sent. The result of Propaganda is logged but does not stop the
                    ' close.
                    If textoComplementar.Length > 192 Then textoComplementar = textoComplementar.Substring(0, 192)
                    Dim sTipoRelatorio As String : sTipoRelatorio = "0"
                    i = Propaganda(sTipoRelatorio, textoComplementar)
                    gravaLog("Propaganda", "[0], [" & textoComplementar & "]", i.ToString(), "Fechando o cupom;", Me.gravaLogI, LogType.Information)
                End If

                'Finalizando o cupom fiscal.
                Do
                    ' The close is retried with the same operator prompt as the payments and ends
                    ' only on 33 or when the operator answers No.
                    Dim sOperador As String : sOperador = ""
                    i = FechaCupom(sOperador)
                    gravaLog("FechaCupom", "[]", i.ToString(), "Retorno da impressora. Fechando o cupom;", Me.gravaLogI, LogType.Information)
                    If i <> 33 Then
                        If MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Return ""
                    Else
                        Exit Do
                    End If
                Loop

                'Verificando se o cupom ainda está aberto.
                i = Fendatra_CupomFiscalAberto()
                gravaLog("Fendatra_CupomFiscalAberto", "-", i.ToString(), "Verificando se o cupom ainda está aberto;", Me.gravaLogI, LogType.Information)
                ' Fendatra_CupomFiscalAberto returns 0 only while a document is open. Any other
                ' value is taken to mean the close went through, so the paper is fed and the
                ' number is read back.
                If i <> 0 Then

                    ' Eight blank lines are fed before the number is read.
                    AvancarLinhas(8)

                    ' The number comes from register 18, zero-padded to six characters. If that
                    ' read fails the method returns "" even though the printer already accepted
                    ' FechaCupom.
                    sNumeroCupom = Fendatra_NumeroCupomFiscal()
                    gravaLog("Fendatra_NumeroCupomFiscal", "-", sNumeroCupom, "Lendo o número de cupom;", Me.gravaLogI, LogType.Information)
                    Return sNumeroCupom
                End If
                ' Reached when the printer still reports an open document after FechaCupom
                ' answered 33.
                Return ""
            Catch ex As Exception
                'Em caso de erro, mudar estado para 2.
                If arquivoDeEstadoI <> "" Then FuncoesAuxiliares.atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                ' Any exception, such as CDbl on a non-numeric amount, first writes "estado=2" to
                ' the state file when a path is set. The bare Throw then rethrows the same
                ' exception with its original stack trace.
                Throw
            End Try
        End Function

        Public Function Fendatra_ImprimeCabecalho() As Integer Implements IImpressora.Fendatra_ImprimeCabecalho
            ' Prints the printer's header and folds the library's code.
            Return Fendatra_TrataRetorno(ImprimeCabecalho())
        End Function

        ''' <summary>
        ''' Sends nothing to the printer and always reports success. Nome, Cpf and Endereco are not
        ''' passed anywhere.
        ''' </summary>
        Public Function Fendatra_IniciaCupom(ByVal Nome As String, ByVal Cpf As String, ByVal Endereco As String) As Integer Implements IImpressora.Fendatra_IniciaCupom
            Return 0
        End Function

        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, ByVal Aliquota As String, ByVal Percentual_desconto As String, ByVal unidade_medida As String, ByVal tipo_desconto As String) As Integer Implements IImpressora.Fendatra_VendeItem
            ' Sells one item and applies its discount right after. The discount is computed first
            ' from the raw inputs, because FormataDesconto needs the unformatted quantity and
            ' price. Quantity and price are then formatted and the item is sent with the unit
            ' "Un". The discount follows only if the item was accepted. The code returned is the
            ' item's, or the discount's when one was sent.
            Dim iRetorno As Integer
            Dim sValorDescontoCalculado As String = ""
            Dim iPosicao As Integer
            Dim bExisteDesconto As Boolean = False
            Dim sTipoMedida As String = "Un"

            ' Percentual_desconto holds either a percentage or an amount, depending on
            ' tipo_desconto. With "%" it goes through FormataDesconto, so price "10.00", quantity
            ' "3" and "10" give "300". Any other tipo_desconto converts it with
            ' FuncoesAuxiliares.ConverteValorDecimal, formats it to two places and strips the
            ' separators. Zero or less means no discount call.
            If CDbl(Replace(Percentual_desconto, ".", ",")) > 0 Then
                bExisteDesconto = True
                If tipo_desconto = "%" Then
                    sValorDescontoCalculado = FormataDesconto(valor_unitario, qtde, Percentual_desconto)
                Else
                    sValorDescontoCalculado = FormatNumber(FuncoesAuxiliares.ConverteValorDecimal(Percentual_desconto), 2).Replace(".", "").Replace(",", "")
                End If
            End If

            ' The quantity is formatted with three decimals, so "2" becomes "2,000", unless
            ' qtde_tipo is "I", in which case it becomes a whole number.
            qtde = FormataQuantidade(qtde, 3, qtde_tipo)
            ' valor_unitario_decimais is a String compared with numbers, and every value other
            ' than 3 is forced to 2. Three decimals send the formato argument 2 and two decimals
            ' send 0. With three places, "1.234" goes as "1234", and with two places it goes as
            ' "123".
            If valor_unitario_decimais <> 3 Then valor_unitario_decimais = 2
            If valor_unitario_decimais = 3 Then
                iPosicao = 2
            Else
                iPosicao = 0
            End If
            valor_unitario = FormataMonetario(valor_unitario, valor_unitario_decimais)

            ' The description is cut to 65 characters before the <BR> markers are removed, so the
            ' text sent can end up shorter than 65.
            If descricao.Length > 65 Then descricao = descricao.Substring(0, 65)
            descricao = Replace(descricao, "<BR>", "")

            iRetorno = VendaItem(Codigo, descricao, qtde, valor_unitario, Aliquota, sTipoMedida, iPosicao)
            gravaLog("VendaItem", "[" & Codigo & "], [" & descricao & "], [" & qtde & "], [" & valor_unitario & "], [" & Aliquota & "], [" & sTipoMedida & "], [" & iPosicao & "]", iRetorno.ToString(), "Retorno da impressora; Vendendo item;", Me.gravaLogI, LogType.Information)


            '* Se o item for vendido com desconto,
            'envia o comando de desconto ao ECF.
            If iRetorno = 33 And bExisteDesconto = True Then
                ' The discount is sent with the first argument 0 and a single-space description.
                ' If the item was rejected the discount is never tried, and the item's code is
                ' what gets folded.
                iPosicao = 0
                iRetorno = DescontoItem(iPosicao, " ", sValorDescontoCalculado)
                gravaLog("DescontoItem", "[0], [], [" & sValorDescontoCalculado & "]", iRetorno.ToString(), "Retorno da impressora; Vendendo item;", Me.gravaLogI, LogType.Information)

            End If
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, ByVal qtde_tipo As String, ByVal valor_unitario As String, ByVal valor_unitario_decimais As String, ByVal Aliquota As String, ByVal tipo_aliquota As TipoAliquota, ByVal Percentual_desconto As String, ByVal unidade_medida As String, ByVal tipo_desconto As String) As Integer Implements IImpressora.Fendatra_VendeItem
            ' Passes every argument except tipo_aliquota to the ten-argument overload, so the tax
            ' goes to the printer only as the Aliquota string.
            Return Fendatra_VendeItem(Codigo, descricao, qtde, qtde_tipo, valor_unitario, valor_unitario_decimais, Aliquota, Percentual_desconto, unidade_medida, tipo_desconto)
        End Function

        Public Function Fendatra_CancelaCupomFiscal() As Integer Implements IImpressora.Fendatra_CancelaCupomFiscal
            ' If a document is open (Fendatra_CupomFiscalAberto returns 0), CancelaVenda is sent
            ' with an empty operator. Otherwise CancelaCupom is sent with "0" and an empty
            ' operator. Paper is fed eight lines whatever the outcome, and then the cancel's code
            ' is folded.
            Dim iRetorno As Integer
            Dim sTemp As String
            If Fendatra_CupomFiscalAberto() = 0 Then
                sTemp = ""
                iRetorno = CancelaVenda(sTemp)
                gravaLog("CancelaVenda", "[]", iRetorno.ToString(), "Retorno da impressora; Cancelando cupom no meio da venda;", Me.gravaLogI, LogType.Information)
            Else
                sTemp = "0"
                Dim sDescricao As String : sDescricao = ""
                iRetorno = CancelaCupom(sTemp, sDescricao)
                gravaLog("CancelaCupom", "[0], []", iRetorno.ToString(), "Retorno da impressora; Cancelando cupom;", Me.gravaLogI, LogType.Information)
            End If
            AvancarLinhas(8)
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        Public Function Fendatra_CancelaItem(ByVal NumeroItem As String) As Integer Implements IImpressora.Fendatra_CancelaItem
            Dim iRetorno As Integer
            ' The item number is zero-padded to three characters by FuncoesAuxiliares.strZero and
            ' goes in the second argument, with an empty description in the first.
            NumeroItem = FuncoesAuxiliares.strZero(NumeroItem.ToString(), 3)

            Dim sDescricao As String : sDescricao = ""
            iRetorno = CancelaItem(sDescricao, NumeroItem)
            gravaLog("CancelaItem", "[], [" & NumeroItem & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)

            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        Public Function Fendatra_CancelaUltimoItem() As Integer Implements IImpressora.Fendatra_CancelaUltimoItem
            ' Reads register 33, trims it and parses it as a whole number, then cancels that item.
            ' If the register read fails, 1 is returned and nothing is cancelled. Register text
            ' that is not numeric makes CInt throw. The result is assigned to the function name
            ' and then returned.
            Dim itemCancelamento As Integer
            Dim sNumeroItem As New System.Text.StringBuilder(22)
            Dim iRetorno As Integer
            Dim sTemp As String
            sTemp = "33"
            iRetorno = LeRegistrador(sTemp, sNumeroItem)
            gravaLog("LeRegistrador", "[33], [" & sNumeroItem.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 33 Then 'Deu certo
                sTemp = ""
                itemCancelamento = CInt(sNumeroItem.ToString.Trim)
                Fendatra_CancelaUltimoItem = Me.Fendatra_TrataRetorno(CancelaItem(sTemp, itemCancelamento))
            Else
                iRetorno = 1
                Fendatra_CancelaUltimoItem = iRetorno
            End If
            Return Fendatra_CancelaUltimoItem
        End Function

        Public Function Fendatra_LeituraMemoriaFiscalPorData(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorData
            Dim Data_Inicial As String
            Dim Data_Final As String
            ' Both dates are expected as day/month/four-digit-year. The slashes are dropped and
            ' only the last two year digits are kept, so dd/mm/yyyy becomes ddmmyy. A date without
            ' two slashes, or with a year shorter than two characters, makes the indexing or
            ' Substring throw.
            Dim strArray() As String = Split(inicial, "/")
            Data_Inicial = strArray(0) & strArray(1) & strArray(2).Substring(2)
            strArray = Split(final, "/")
            Data_Final = strArray(0) & strArray(1) & strArray(2).Substring(2)

            Dim iRetorno As Integer
            Dim sTemp As String = "0"
            Dim sTemp2 As String = ""
            ' This read is sent with the type argument "0", while the by-reduction read sends "1".
            ' The output-file argument is empty. The method returns "" whatever LeituraMF answers,
            ' and tipo_leitura and impressao are not sent.
            iRetorno = LeituraMF(sTemp, Data_Inicial, Data_Final, sTemp2)
            gravaLog("LeituraMF", "[0], [" & Data_Inicial & "], [" & Data_Final & "], []", "-", "-", Me.gravaLogI, LogType.Information)
            AvancarLinhas(8)
            Return ""

        End Function


        Public Function Fendatra_LeituraXSerial() As Integer Implements IImpressora.Fendatra_LeituraXSerial
            ' Reports 1 without contacting the printer.
            Return 1
        End Function

        Public Function Fendatra_InicioFimCOOsMFD() As String Implements IImpressora.Fendatra_InicioFimCOOsMFD
            ' The Integer 1 is returned through implicit conversion as the string "1".
            Return 1
        End Function

        Public Function Fendatra_LeituraMemoriaFiscalPorReducao(ByVal inicial As String, ByVal final As String, ByVal tipo_leitura As String, ByVal impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorReducao
            ' Both reduction counters are zero-padded to four characters and sent with the type
            ' argument "1". The return code is logged, and the method returns "" after feeding
            ' eight lines.
            inicial = FuncoesAuxiliares.strZero(inicial, 4)
            final = FuncoesAuxiliares.strZero(final, 4)
            Dim iRetorno As Integer
            Dim sTemp As String = "1"
            Dim sTemp2 As String = ""
            iRetorno = LeituraMF(sTemp, inicial, final, sTemp2)
            gravaLog("LeituraMF", "[1], [" & inicial & "], [" & final & "], []", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            AvancarLinhas(8)
            Return ""
        End Function

        Public Function Fendatra_EspelhoMFD(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String) As String Implements IImpressora.Fendatra_EspelhoMFD
            Throw New NotImplementedException("ESTE MÉTODO AINDA NÃO FOI IMPLEMENTADO !!!")
        End Function

        Public Function Fendatra_AtoCotepe1704(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As String, ByVal tipo_geracao As Integer) As String Implements IImpressora.Fendatra_AtoCotepe1704
            Throw New NotImplementedException("ESTE MÉTODO AINDA NÃO FOI IMPLEMENTADO !!!")
        End Function

        Public Function Fendatra_AtoCotepe1704Binario(ByVal inicial As String, ByVal final As String, ByVal tipo_filtros As TipoFiltroAtoCotepe1704, ByVal tipo_geracao As TipoArquivoAtoCotepe1704, ByVal destino_arquivos As String) As String Implements IImpressora.Fendatra_AtoCotepe1704Binario
            Throw New NotImplementedException("ESTE MÉTODO AINDA NÃO FOI IMPLEMENTADO !!!")
        End Function

        Public Function Fendatra_Cat52(ByVal data As String) As String Implements IImpressora.Fendatra_Cat52
            Throw New NotImplementedException("ESTE MÉTODO AINDA NÃO FOI IMPLEMENTADO !!!")
        End Function

        Public Function Fendatra_LeituraX() As Integer Implements IImpressora.Fendatra_LeituraX
            Dim iRetorno As Integer
            Dim sTipo As String : sTipo = "0"
            ' Relatorio_XZ takes the report kind as text: this method sends "0", the Z reduction
            ' sends "1", and the management report sends "2". The paper feed runs before the code
            ' is folded.
            iRetorno = Relatorio_XZ(sTipo)
            gravaLog("Relatorio_XZ", "[0]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            AvancarLinhas(8) 'Versao 2.3, era feito pelo driver.
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        Public Function Fendatra_ReducaoZ() As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim iRetorno As Integer
            Dim sTipo As String : sTipo = "1"
            ' Same call as the X reading with kind "1". Its folded code is what the
            ' daylight-saving overload builds on.
            iRetorno = Relatorio_XZ(sTipo)
            gravaLog("Relatorio_XZ", "[1]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            AvancarLinhas(8) 'Versao 2.3, era feito pelo driver.
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        Public Function Fendatra_ReducaoZ(ByVal ativarHorarioVerao As Boolean) As Integer Implements IImpressora.Fendatra_ReducaoZ
            ' Runs the Z reduction and, only if it returned 0, programs daylight-saving mode. The
            ' result combines both steps. 2 means the reduction and the clock change both
            ' succeeded, and 3 means the reduction succeeded but ProgramaRelogio did not. A failed
            ' reduction returns its own 1 or -2 unchanged, and no clock call is made.
            Dim retornoHorarioVerao As Integer = 0
            Dim iRetorno As Integer = Fendatra_ReducaoZ()
            If iRetorno = 0 Then
                retornoHorarioVerao += IIf(Me.Fendatra_ConfigurarHorarioVerao(ativarHorarioVerao), 0, 1) + 2

            End If
            Return iRetorno + retornoHorarioVerao
        End Function

        Public Function Fendatra_RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, ByVal TipoRelatorio As String) As Integer Implements IImpressora.Fendatra_RelatorioGerencial
            ' Opens a management report only when the printer is on. If it is off, the 1 from
            ' Fendatra_VerificaImpressoraLigada is returned without being folded. Totalizador and
            ' TipoRelatorio are not sent to the printer.
            Dim iRetorno As Integer = Fendatra_VerificaImpressoraLigada()
            gravaLog("Fendatra_VerificaImpressoraLigada", "-", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 0 Then
                Dim sTemp As String
                sTemp = "2"
                iRetorno = Relatorio_XZ(sTemp)
                gravaLog("Relatorio_XZ", "[2]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                If iRetorno = 33 Then
                    Dim linhas As Integer
                    Dim i As Integer
                    Dim linha As String = ""
                    ' CR characters are removed so that CRLF and LF text both split cleanly on LF.
                    ' Each line goes through FuncoesAuxiliares.EspacoDireita with width 48 before
                    ' it is appended to the batch.
                    Texto = Texto.Replace(vbCr, "") 'Removendo caracteres desnecessários (CR).
                    Dim arrayLinhas() As String = Texto.Split(vbLf)
                    For i = 0 To UBound(arrayLinhas)
                        If linhas = 10 Then 'Libera as 10 linhas.
                            'Obs.: O AvançaLinhas é um comando diferente do LinhasLivres, ok?
                            iRetorno = LinhasLivres(linha)
                            gravaLog("LinhasLivres", "[" & linha & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                            ' A batch the printer rejects ends the method right away with its
                            ' folded code, and FinalizaRelatorio and the paper feed are skipped.
                            If iRetorno <> 33 Then  'Aborta
                                Return Fendatra_TrataRetorno(iRetorno)
                            Else
                                linhas = 0
                                linha = ""
                            End If
                        End If
                        linhas += 1 'Acumula 1 linha
                        linha = linha & FuncoesAuxiliares.EspacoDireita(arrayLinhas(i), BUFFERMIN)
                    Next
                    If linha <> "" Then
                        ' The code from this last batch is replaced by FinalizaRelatorio's, so
                        ' only the finishing call's result reaches Fendatra_TrataRetorno.
                        iRetorno = LinhasLivres(linha) 'Imprime as linhas restantes
                        gravaLog("LinhasLivres", "[" & linha & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                    End If

                    sTemp = ""
                    iRetorno = FinalizaRelatorio(sTemp)
                    gravaLog("FinalizaRelatorio", "[]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                    AvancarLinhas(8) 'Versao 2.3 era feita pelo driver.
                End If
                Return Fendatra_TrataRetorno(iRetorno)
            Else
                Return iRetorno
            End If
        End Function

        Public Function Fendatra_DadosUltimaReducao(ByVal StrCaminhoArquivo As String) As String Implements IImpressora.Fendatra_DadosUltimaReducao
            ' No printer call is made. The returned text starts with "[ERRO]", and no file is
            ' written to StrCaminhoArquivo.
            Return "[ERRO] O cadastro automático de Redução Z não está disponível para esta impressora."
        End Function

        Public Function Fendatra_CupomFiscalAberto() As Integer Implements IImpressora.Fendatra_CupomFiscalAberto
            'Valores de Retorno:
            '   0     Cupom Fiscal Aberto
            '   1     Impressora não está funcionando.
            '   2     Cupom Fiscal Fechado ou o ECF está desligado.

            Dim iStatus As Integer = EstadoImpressora()
            ' States 119, 120, 121, 125, 126 and 127 (item sale, payment, "comercial", non-linked
            ' document, management report and linked document in the message table) count as open.
            ' Any other state above 29 returns 1, and 29 or below returns 2. For example, 124 "Dia
            ' fechado" gives 1, 8 gives 2, and 118 "Em período de venda" is not counted as open.
            gravaLog("EstadoImpressora", "[]", iStatus.ToString(), "-", Me.gravaLogI, LogType.Information)

            '* 0 = Cupom Aberto.
            If (iStatus = 119) Or (iStatus = 120) Or (iStatus = 121) Or (iStatus = 125) Or (iStatus = 126) Or (iStatus = 127) Then
                Return 0 'Cupom Aberto
            ElseIf iStatus > 29 Then
                Return 1 'Impressora não está funcionando.
            Else
                Return 2
            End If
        End Function

        Public Function Fendatra_DataHora() As String Implements IImpressora.Fendatra_DataHora
            ' Reads registers 27 and 28 in that order, which fill sIndice26 and sIndice27. It
            ' removes "/" from the first and ":" from the second, and joins the trimmed texts with
            ' "###". If either read fails the result is "". Fendatra_HorarioVerao searches this
            ' result for "V".
            Dim sIndice26 As New System.Text.StringBuilder(22)
            Dim sIndice27 As New System.Text.StringBuilder(22)
            Dim iRetorno As Integer
            Dim sTemp As String

            sTemp = "27"
            iRetorno = LeRegistrador(sTemp, sIndice26)
            gravaLog("LeRegistrador", "[27], [" & sIndice26.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 33 Then 'Deu certo.
                sTemp = "28"
                iRetorno = LeRegistrador(sTemp, sIndice27)
                gravaLog("LeRegistrador", "[28], [" & sIndice27.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                If iRetorno = 33 Then
                    sIndice26.Replace("/", "")
                    sIndice27.Replace(":", "")
                    Return sIndice26.ToString.Trim() & "###" & sIndice27.ToString.Trim()
                End If
            End If
            Return "" 'Deu errado.
        End Function

        Public Function Fendatra_FimDePapel() As Integer Implements IImpressora.Fendatra_FimDePapel
            Dim iRetorno As Integer
            Dim sTemp As String : sTemp = "0"
            ' Sensor "0" maps the code 49 to 0 and 48 to 1. Any other code, including a library
            ' error, gives 2.
            iRetorno = LeSensor(sTemp)
            gravaLog("LeSensor", "[0]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 49 Then
                Return 0

            ElseIf iRetorno = 48 Then
                Return 1

            End If
            Return 2
        End Function

        Public Function Fendatra_PoucoPapel() As Integer Implements IImpressora.Fendatra_PoucoPapel
            Dim iRetorno As Integer
            Dim sTemp As String : sTemp = "1"
            ' Sensor "1" returns 0 only for 49. Every other code, errors included, gives 1.
            iRetorno = LeSensor(sTemp)
            gravaLog("LeSensor", "[1]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 49 Then
                Return 0
            Else
                Return 1
            End If
        End Function

        Public Function Fendatra_ImpressoraBloqueada() As Integer Implements IImpressora.Fendatra_ImpressoraBloqueada
            Dim iRetorno As Integer
            ' Only states 124 ("Dia fechado") and 51 ("Fechamento já realizado") allow operation
            ' and return 0. States of 29 or below are communication errors and return 2.
            ' Everything else returns 1, including 50 "Fechamento não realizado" and the open-sale
            ' states.
            iRetorno = EstadoImpressora()
            gravaLog("EstadoImpressora", "-", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 124 Or iRetorno = 51 Then 'Dia Fechado
                Return 0 'Pode operar

            ElseIf iRetorno <= 29 Then 'Impressora desligada ou com erro.
                Return 2 'Problema

            End If
            Return 1 'Devemos bloquear.
        End Function

        Public Function Fendatra_LeituraXPendente() As Integer Implements IImpressora.Fendatra_LeituraXPendente
            ' Reports 1 without contacting the printer.
            Return 1
        End Function

        Public Function Fendatra_NumeroCupomFiscal() As String Implements IImpressora.Fendatra_NumeroCupomFiscal
            Dim iRetorno As Integer
            Dim sParam As New System.Text.StringBuilder(22)
            Dim sTemp As String

            sTemp = "18"
            ' Register 18, trimmed and zero-padded to six characters. Fendatra_FechaCupom and
            ' Fendatra_CupomNaoFiscalVinculado both take the receipt number from here, and an
            ' empty result tells them the read failed.
            iRetorno = LeRegistrador(sTemp, sParam)
            gravaLog("LeRegistrador", "[18], [" & sParam.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 33 Then 'Deu certo.
                Return FuncoesAuxiliares.strZero(sParam.ToString.Trim(), 6)
            End If
            Return "" 'Deu errado.
        End Function

        Public Function Fendatra_NumeroECF() As String Implements IImpressora.Fendatra_NumeroECF
            Dim iRetorno As Integer
            Dim sParam As New System.Text.StringBuilder(22)
            Dim sTemp As String

            sTemp = "26"
            ' Register 26, trimmed and zero-padded to four characters, or "" if the read fails.
            iRetorno = LeRegistrador(sTemp, sParam)
            gravaLog("LeRegistrador", "[26], [" & sParam.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 33 Then 'Deu certo.
                Return FuncoesAuxiliares.strZero(sParam.ToString.Trim(), 4)
            End If
            Return "" 'Deu errado.
        End Function

        Public Function Fendatra_NumeroSerieImpressora() As String Implements IImpressora.Fendatra_NumeroSerieImpressora
            Dim iRetorno As Integer
            Dim sParam As New System.Text.StringBuilder(22)
            Dim sTemp As String

            sTemp = "25"
            ' Register 25, trimmed but not padded, or "" if the read fails.
            iRetorno = LeRegistrador(sTemp, sParam)
            gravaLog("LeRegistrador", "[25], [" & sParam.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 33 Then 'Deu certo.
                Return sParam.ToString.Trim()
            End If
            Return "" 'Deu errado.
        End Function

        Public Function Fendatra_ReducaoZPendente() As Integer Implements IImpressora.Fendatra_ReducaoZPendente
            Dim iRetorno As Integer
            ' Only state 50 ("Fechamento não realizado") counts as a pending reduction and returns
            ' 0. Any other state returns 1, including library errors.
            iRetorno = EstadoImpressora()
            gravaLog("EstadoImpressora", "-", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 50 Then 'Fechamento não realizado: redução Z pendente.
                Return 0

            End If
            Return 1 'Sem redução Z pendente.
        End Function

        Public Function Fendatra_Reinicio() As String Implements IImpressora.Fendatra_Reinicio
            Dim iRetorno As Integer
            Dim sParam As New System.Text.StringBuilder(22)
            Dim sTemp As String

            sTemp = "23"
            ' Register 23, trimmed and zero-padded to four characters, or "" if the read fails.
            iRetorno = LeRegistrador(sTemp, sParam)
            gravaLog("LeRegistrador", "[23], [" & sParam.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 33 Then 'Deu certo.
                Return FuncoesAuxiliares.strZero(sParam.ToString.Trim(), 4)
            End If
            Return "" 'Deu errado.
        End Function

        Public Function Fendatra_SubTotal() As String Implements IImpressora.Fendatra_SubTotal
            ' Reads register 00 and registers 52 to 61 in sequence and returns "" at the first
            ' read that fails. It then checks the printer state. During states 119–121 the
            ' subtotal is register 00 minus the sum of the other ten, never below 0. Any other
            ' state of 33 or more gives 0, and lower states give "". The result has two places
            ' with the comma turned into a dot, so 12,5 becomes "12.50".
            Dim i As Integer
            Dim dGrandeTotal As Double
            Dim dTotalLiquido As Double
            Dim dSubtotalDescontosICMS As Double
            Dim dSubtotalDescontosISSQN As Double
            Dim dSubtotalAcrescimosICMS As Double
            Dim dSubtotalAcrescimosISSQN As Double
            Dim dSubtotalCancelamentosICMS As Double
            Dim dSubtotalCancelamentosISSQN As Double
            Dim dTotalAcrescimosFinanceiros As Double
            Dim dTotalDescontosFinanceiros As Double
            Dim dSubTotalComDescontos As Double

            Dim sIndice00 As New System.Text.StringBuilder(22)
            Dim sIndice51 As New System.Text.StringBuilder(22)
            Dim sIndice52 As New System.Text.StringBuilder(22)
            Dim sIndice53 As New System.Text.StringBuilder(22)
            Dim sIndice54 As New System.Text.StringBuilder(22)
            Dim sIndice55 As New System.Text.StringBuilder(22)
            Dim sIndice56 As New System.Text.StringBuilder(22)
            Dim sIndice57 As New System.Text.StringBuilder(22)
            Dim sIndice58 As New System.Text.StringBuilder(22)
            Dim sIndice59 As New System.Text.StringBuilder(22)
            Dim sIndice60 As New System.Text.StringBuilder(22)
            Dim iRetorno As Integer
            Dim sTemp As String

            ' Each read is logged before its code is tested, so the register that failed shows up
            ' as the last LeRegistrador entry.
            sTemp = "00" : iRetorno = LeRegistrador(sTemp, sIndice00)
            gravaLog("LeRegistrador", "[00], [" & sIndice00.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "52" : iRetorno = LeRegistrador(sTemp, sIndice51)
            gravaLog("LeRegistrador", "[52], [" & sIndice51.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "53" : iRetorno = LeRegistrador(sTemp, sIndice52)
            gravaLog("LeRegistrador", "[53], [" & sIndice52.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "54" : iRetorno = LeRegistrador(sTemp, sIndice53)
            gravaLog("LeRegistrador", "[54], [" & sIndice53.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "55" : iRetorno = LeRegistrador(sTemp, sIndice54)
            gravaLog("LeRegistrador", "[55], [" & sIndice54.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "56" : iRetorno = LeRegistrador(sTemp, sIndice55)
            gravaLog("LeRegistrador", "[56], [" & sIndice55.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "57" : iRetorno = LeRegistrador(sTemp, sIndice56)
            gravaLog("LeRegistrador", "[57], [" & sIndice56.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "58" : iRetorno = LeRegistrador(sTemp, sIndice57)
            gravaLog("LeRegistrador", "[58], [" & sIndice57.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "59" : iRetorno = LeRegistrador(sTemp, sIndice58)
            gravaLog("LeRegistrador", "[59], [" & sIndice58.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "60" : iRetorno = LeRegistrador(sTemp, sIndice59)
            gravaLog("LeRegistrador", "[60], [" & sIndice59.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            sTemp = "61" : iRetorno = LeRegistrador(sTemp, sIndice60)
            gravaLog("LeRegistrador", "[61], [" & sIndice60.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno <> 33 Then Return ""

            ' CDbl reads the register texts under the current culture. Text that is not numeric
            ' throws instead of returning "".
            dGrandeTotal = CDbl(sIndice00.ToString())
            dTotalLiquido = CDbl(sIndice51.ToString())
            dSubtotalDescontosICMS = CDbl(sIndice52.ToString())
            dSubtotalDescontosISSQN = CDbl(sIndice53.ToString())
            dSubtotalAcrescimosICMS = CDbl(sIndice54.ToString())
            dSubtotalAcrescimosISSQN = CDbl(sIndice55.ToString())
            dSubtotalCancelamentosICMS = CDbl(sIndice56.ToString())
            dSubtotalCancelamentosISSQN = CDbl(sIndice57.ToString())
            dTotalAcrescimosFinanceiros = CDbl(sIndice58.ToString())
            dTotalDescontosFinanceiros = CDbl(sIndice59.ToString())
            dSubTotalComDescontos = CDbl(sIndice60.ToString())

            ' The state is read after the registers, so the subtotal is computed only while a sale
            ' or its payment is in progress. In a closed or idle state the method reports "0.00".
            i = EstadoImpressora()
            gravaLog("EstadoImpressora", "-", i.ToString(), "-", Me.gravaLogI, LogType.Information)

            Dim dTotal As Double
            If i = 119 Or i = 120 Or i = 121 Then
                dTotal = dGrandeTotal - (dTotalLiquido + dSubtotalDescontosICMS + dSubtotalDescontosISSQN + dSubtotalAcrescimosICMS + dSubtotalAcrescimosISSQN + dSubtotalCancelamentosICMS + dSubtotalCancelamentosISSQN + dTotalAcrescimosFinanceiros + dTotalDescontosFinanceiros + dSubTotalComDescontos)
                If dTotal < 0 Then dTotal = 0
            Else
                If i >= 33 Then
                    dTotal = 0
                Else
                    Return ""
                End If
            End If
            Return Replace(FormatNumber(dTotal, 2), ",", ".")

        End Function

        Public Function Fendatra_GrandeTotal() As String Implements IImpressora.Fendatra_GrandeTotal
            Throw New NotImplementedException()
        End Function

        Public Function Fendatra_ObterContador(ByVal contador As String) As String Implements IImpressora.Fendatra_ObterContador
            Throw New NotImplementedException()
        End Function

        Public Function Fendatra_VendaBruta() As String Implements IImpressora.Fendatra_VendaBruta
            Throw New NotImplementedException()
        End Function

        Public Function Fendatra_VerificaTruncamento() As String Implements IImpressora.Fendatra_VerificaTruncamento
            'M = arredonda 5x0 0.005  0.01    0.02    0.02
            'C = cortar    5x5 0.005  0.01    0.02    0.01
            'A = ABNT      5x5 0.005+ 0.01    0.02    0.02
            Return "A"
        End Function

        Public Function Fendatra_ConfigurarHorarioVerao(ByVal ativar As Boolean) As Boolean Implements IImpressora.Fendatra_ConfigurarHorarioVerao
            ' ativar True sends clock type "1" and False sends "2". The Integer converts
            ' implicitly to that text, and date and time go as "000000". The method returns True
            ' only when the printer answers 33.
            Dim iCodigo As Integer
            If ativar = True Then iCodigo = 1 Else iCodigo = 2
            Dim iRetorno As Integer
            Dim stipo As String = iCodigo
            Dim sData As String = "000000"
            Dim sHora As String = "000000"

            iRetorno = ProgramaRelogio(stipo, sData, sHora)
            gravaLog("ProgramaRelogio", "[" & iCodigo & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)

            If iRetorno = 33 Then
                Return True
            End If
            Return False
        End Function


        Public Function Fendatra_HorarioVerao() As Boolean Implements IImpressora.Fendatra_HorarioVerao
            Dim retorno As String
            ' Fendatra_DataHora's joined register text is upper-cased and searched for "V". If
            ' that read failed the text is "", so the method returns False.
            retorno = Fendatra_DataHora()
            Return retorno.ToUpper.Contains("V")
        End Function

        Public Function FendatraRecuperarPercentualMemoriaFiscalDisponivel() As Decimal Implements IImpressora.FendatraRecuperarPercentualMemoriaFiscalDisponivel
            ' A constant 100 is returned without querying the printer.
            Dim retorno As New Decimal(100)
            Return retorno
        End Function

        Public Function Fendatra_CupomNaoFiscalNaoVinculado(ByVal totalizador As String, ByVal valor As String, ByVal FormaPagamento As String, ByVal IndiceVinculado As String, ByVal TextoLivre As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalNaoVinculado
            ' Emits a non-linked document: EmiteNaoVinculado with the totalizer and amount, a
            ' Pagamento of the whole amount, then FechaCupom and an eight-line feed. Each step
            ' runs only after the previous one answered 33, and the code of the last step reached
            ' is folded. TextoLivre is not sent.
            Dim iRetorno As Integer
            Dim sEspecial As String : sEspecial = "0"

            'Verificando o totalizador.
            If IsNumeric(totalizador) = False Or totalizador.Length > 2 Then Return 1
            totalizador = FuncoesAuxiliares.strZero(totalizador, 2)

            'Formatando os valores.
            If CDbl(valor.Replace(".", ",")) <= 0 Then Return 1
            valor = FormataMonetario(valor, 2)
            ' The nested single-line If makes the payment flag "1" only when IndiceVinculado is
            ' numeric and equal to 0. "0" gives "1", while "2" or "" gives "0".
            If IsNumeric(IndiceVinculado) = True Then If CInt(IndiceVinculado) = 0 Then sEspecial = "1"

            Dim sTemp As String
            sTemp = ""
            iRetorno = EmiteNaoVinculado(totalizador, sTemp, valor)
            gravaLog("EmiteNaoVinculado", "[" & totalizador & "], [], [" & valor & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 33 Then
                sTemp = ""
                iRetorno = Pagamento(FormaPagamento, sTemp, valor, sEspecial)
                gravaLog("Pagamento", "[" & FormaPagamento & "], [], [" & valor & "], [" & sEspecial & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                If iRetorno = 33 Then
                    sTemp = ""
                    iRetorno = FechaCupom(sTemp)
                    gravaLog("FechaCupom", "-", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                    AvancarLinhas(8)
                End If
            End If
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        Public Function Fendatra_CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal Texto As String, ByVal NumeroCupom As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalVinculado
            ' Prints a linked document against the current receipt number from register 18, so the
            ' NumeroCupom argument is replaced before use. FormaPagamento and ValorForma are not
            ' sent. The text is printed with LinhasLivres and the document is closed with
            ' FechaCupom.
            Dim iRetorno As Integer = Fendatra_VerificaImpressoraLigada()
            gravaLog("Fendatra_VerificaImpressoraLigada", "-", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 0 Then
                NumeroCupom = Fendatra_NumeroCupomFiscal()
                gravaLog("Fendatra_NumeroCupomFiscal", "-", NumeroCupom, "-", Me.gravaLogI, LogType.Information)

                If NumeroCupom <> "" Then
                    Dim cont As Integer = 1
                    Dim sTemp As String
                    ' EmiteVinculado is tried with sequence "1", "2" and "3", moving on only while
                    ' the printer answers 105 ("Vinculado não encontrado"). Any other code stops
                    ' the search. If 105 comes back three times the loop ends with that code,
                    ' nothing is printed, and the folded result is 1.
                    Do
                        sTemp = cont.ToString()
                        iRetorno = EmiteVinculado(NumeroCupom, sTemp)
                        gravaLog("EmiteVinculado", "[" & NumeroCupom & "], [" & cont.ToString() & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                        If iRetorno <> 105 Then Exit Do
                        cont += 1
                    Loop While cont <= 3

                    If iRetorno = 33 Then

                        Dim TextoImpresso As String
                        Dim arrayLinhas() As String
                        Dim i As Integer
                        ' As in the receipt trailer, each line is padded to the next multiple of
                        ' 48 characters, and a line of exactly 48 gets 48 more spaces.
                        Texto = Texto.Replace(vbCr, "")
                        arrayLinhas = Texto.Split(vbLf)
                        TextoImpresso = ""
                        For i = LBound(arrayLinhas) To UBound(arrayLinhas)

                            TextoImpresso = TextoImpresso & arrayLinhas(i) & (Space(BUFFERMIN - (arrayLinhas(i).Length Mod BUFFERMIN)))

                        Next

                        ' The padded text goes out in 480-character chunks (ten 48-character
                        ' blocks), each one only after the previous chunk answered 33. A
                        ' 1008-character text is sent as 480, 480 and 48. A rejected chunk skips
                        ' FechaCupom.
                        Do
                            If TextoImpresso.Length > 480 Then 'Existem mais linhas
                                sTemp = TextoImpresso.Substring(0, 480)
                                iRetorno = LinhasLivres(sTemp)
                                gravaLog("LinhasLivres", "[" & TextoImpresso.Substring(0, 480) & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                                TextoImpresso = TextoImpresso.Substring(480)
                            Else
                                iRetorno = LinhasLivres(TextoImpresso)
                                gravaLog("LinhasLivres", "[" & TextoImpresso & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                                Exit Do
                            End If
                        Loop While iRetorno = 33

                        If iRetorno = 33 Then
                            sTemp = ""
                            iRetorno = FechaCupom(sTemp)
                            gravaLog("FechaCupom", "-", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                            AvancarLinhas(8)
                        End If
                    End If
                    Return Fendatra_TrataRetorno(iRetorno)
                End If
            End If
            ' Reached when the printer check was not 0, or when the receipt number could not be
            ' read. The value returned is iRetorno as last set by
            ' Fendatra_VerificaImpressoraLigada.
            Return iRetorno
        End Function

        Public Function Fendatra_Sangria(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Sangria

            Dim iRetorno As Integer
            Dim sTemp As String

            ' The index is checked like a totalizer: numeric, at most two characters, then
            ' zero-padded to two. A bad index or a non-positive amount returns 1 with nothing
            ' sent.
            If IsNumeric(indice) = False Or indice.Length > 2 Then Return 1
            indice = FuncoesAuxiliares.strZero(indice, 2)

            If CDbl(valor.Replace(".", ",")) <= 0 Then Return 1
            valor = FormataMonetario(valor, 2)

            sTemp = "SANGRIA"
            iRetorno = EmiteNaoVinculado(indice, sTemp, valor)
            gravaLog("EmiteNaoVinculado", "[" & indice & "], [SANGRIA], [" & valor & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 33 Then
                sTemp = "00"
                iRetorno = Pagamento(sTemp, "", valor, "0")
                gravaLog("Pagamento", "[00], [], [" & valor & "], [0]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)

                If iRetorno = 33 Then
                    sTemp = ""
                    iRetorno = FechaCupom(sTemp)
                    gravaLog("FechaCupom", "-", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)

                    AvancarLinhas(8)
                End If
            End If
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        Public Function Fendatra_Suprimento(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Suprimento
            ' Records a cash supply with the same three-step sequence as Fendatra_Sangria,
            ' described as "SUPRIMENTO" and paid with code "00". The eight-line feed follows only
            ' when the close is reached.
            Dim iRetorno As Integer
            Dim sTemp As String

            ' Index and amount are validated and formatted exactly as in Fendatra_Sangria, and
            ' either check failing returns 1.
            If IsNumeric(indice) = False Or indice.Length > 2 Then Return 1
            indice = FuncoesAuxiliares.strZero(indice, 2)

            If CDbl(valor.Replace(".", ",")) <= 0 Then Return 1
            valor = FormataMonetario(valor, 2)

            sTemp = "SUPRIMENTO"
            iRetorno = EmiteNaoVinculado(indice, sTemp, valor)
            gravaLog("EmiteNaoVinculado", "[" & indice & "], [SUPRIMENTO], [" & valor & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
            If iRetorno = 33 Then
                sTemp = "00"
                iRetorno = Pagamento(sTemp, "", valor, "0")
                gravaLog("Pagamento", "[00], [], [" & valor & "], [0]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)

                If iRetorno = 33 Then
                    sTemp = ""
                    iRetorno = FechaCupom(sTemp)
                    gravaLog("FechaCupom", "-", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)

                    AvancarLinhas(8)
                End If
            End If
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        Public Function Fendatra_AbreGaveta() As Integer Implements IImpressora.Fendatra_AbreGaveta
            Dim qtdTentativas As Integer
            Dim iRetorno As Integer
            ' Tries to open the drawer up to ten times and stops at the first 33. It sleeps 500 ms
            ' after every failed try, the tenth included, so a drawer that never answers blocks
            ' the calling thread for about five seconds before the last code is folded.
            For qtdTentativas = 0 To 9
                iRetorno = AbreGaveta()
                gravaLog("AbreGaveta", "-", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                If iRetorno = 33 Then Exit For
                Thread.Sleep(500)
            Next
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        Public Function Fendatra_Autenticacao() As Integer Implements IImpressora.Fendatra_Autenticacao
            ' Authenticates a document and folds the library's code.
            Return Fendatra_TrataRetorno(Autentica())
        End Function

        Public Function Fendatra_CadastraFormaPagamento(ByVal DescricaoPagamento As String) As Integer Implements IImpressora.Fendatra_CadastraFormaPagamento
            ' Registers a payment description in the first free slot. The description is trimmed,
            ' a blank one returns 1, and a longer one is cut to ten characters. Registers 42 to 51
            ' are read in order until one comes back blank.
            Dim iRetorno As Integer
            Dim indice As Integer
            Dim cont As Integer
            Dim achou As Boolean = False

            DescricaoPagamento = Trim(DescricaoPagamento)
            If DescricaoPagamento = "" Then Return 1

            If DescricaoPagamento.Length > 10 Then DescricaoPagamento = DescricaoPagamento.Substring(0, 10)

            indice = -1
            Dim sIndice As StringBuilder
            ' indice counts slots from 0 while cont walks the registers, so register 42 is slot
            ' "00" and register 45 is slot "03". A register read that fails ends the scan with its
            ' folded code, and nothing is registered.
            For cont = 42 To 51
                indice = indice + 1
                sIndice = New StringBuilder(31)
                Dim sTemp As String : sTemp = cont.ToString
                iRetorno = LeRegistrador(sTemp, sIndice)
                gravaLog("LeRegistrador", "[" & cont.ToString & "], [" & sIndice.ToString & "]", iRetorno.ToString, "-", Me.gravaLogI, LogType.Information)
                If iRetorno = 33 Then
                    If Trim(sIndice.ToString) = "" Then
                        achou = True
                        Exit For
                    End If
                Else
                    Return Fendatra_TrataRetorno(iRetorno)
                End If
            Next

            'RETORNO
            'Deu certo.
            If achou = True Then
                ' The slot is zero-padded to two characters and sent to FormaPagamento with the
                ' description. The printer's answer is folded and returned.
                Dim sTemp As String : sTemp = FuncoesAuxiliares.strZero(indice, 2)
                iRetorno = FormaPagamento(sTemp, DescricaoPagamento)
                gravaLog("LeRegistrador", "[" & FuncoesAuxiliares.strZero(indice, 2) & "], [" & DescricaoPagamento & "]", iRetorno.ToString(), "-", Me.gravaLogI, LogType.Information)
                Return Fendatra_TrataRetorno(iRetorno)
            Else
                ' All ten registers held text, so no slot is free. The method logs this and
                ' returns 1 without calling FormaPagamento.
                gravaLog("Fendatra_CadastraFormaPagamento", "[" & DescricaoPagamento & "]", "1", "Todos os índices das formas de pagamento já estão ocupados.", Me.gravaLogI, LogType.Information)
                Return 1 'Erro! Não há indices livres.
            End If
        End Function

#End Region

    End Class

End Namespace

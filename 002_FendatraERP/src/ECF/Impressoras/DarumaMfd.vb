' Adapts the Daruma fiscal printer (ECF) to IImpressora. Each interface call becomes one or more
' calls on a lazily created DarumaProxy, and the proxy's Boolean answers become SUCESSO (0) or
' FRACASSO (1), or 2 where a status cannot be read at all. Money and quantity strings are rebuilt
' with FormatNumber before they reach the proxy, and text answers are read back from StringBuilder
' buffers, mostly through ObtemInformacaoEcf. A sale runs Fendatra_IniciaCupom, then
' Fendatra_VendeItem per item, then Fendatra_FechaCupom. Report methods first point the
' framework's registry at C:\Fendatra\ and then look for the file produced there. Instance fields
' carry the serial number captured by Fendatra_IniciaComunicacao and the opening COO captured by
' Fendatra_ReducaoZ, which later report methods read back.
Imports System.Text
Imports System.IO
Imports Fendatra.ERP.ECF.Impressoras.Proxy
Imports System.Threading

Namespace ECF.Impressoras
    Partial Class DarumaMfd
        Implements IImpressora

#Region " Atributos "

        ''' <summary>
        ''' Logging flag. It is handed to the DarumaProxy constructor when Proxy is first used, and
        ''' to every gravaLog call. Changing it after the proxy exists therefore affects only this
        ''' class's own log calls.
        ''' </summary>
        Private _gravaLog As Boolean
        ''' <summary>
        ''' Path of a state file. When it is non-empty, CfTotaliza and the exception path of
        ''' Fendatra_FechaCupom write "estado=2" into it through atualizaArquivo.
        ''' </summary>
        Private _arquivoDeEstado As String
        ''' <summary>
        ''' Cache for the rounding or truncation mode. It is filled on first use by Arredondamento.
        ''' </summary>
        Private _arredondamento As String
        ''' <summary>
        ''' Created on first access through Proxy and reused for every later printer call on this
        ''' instance.
        ''' </summary>
        Private _proxy As DarumaProxy
        ''' <summary>
        ''' Written by Fendatra_ReducaoZ and read by Fendatra_DadosUltimaReducao, so the second only
        ''' reports an opening COO after the first has run on the same instance.
        ''' </summary>
        Private _cooInicialMovimentacao As String
        Private _impressaoLinha As Boolean
        ''' <summary>
        ''' Serial number read once by Fendatra_IniciaComunicacao. Fendatra_AtoCotepe1704 falls back
        ''' to it when a fresh read keeps coming back empty.
        ''' </summary>
        Private _numero_serial_ecf As String

        Const BUFFERMIN As Integer = 48
        Const BUFFERMAX As Integer = 600
        ''' <summary>
        ''' Return codes used by the interface methods. Several status queries also return a literal
        ''' 2 when the printer could not be asked at all.
        ''' </summary>
        Const SUCESSO As Integer = 0
        Const FRACASSO As Integer = 1

#End Region

#Region " Propriedades "

        ''' <summary>
        ''' Logging switch exposed through the interface. Its value is read when the proxy is built
        ''' and on each gravaLog call.
        ''' </summary>
        Private Property gravaLogI() As Boolean Implements IImpressora.gravaLogI
            Get
                If IsNothing(_gravaLog) Then _gravaLog = False
                Return _gravaLog
            End Get
            Set(ByVal value As Boolean)
                _gravaLog = value
            End Set
        End Property

        Private Property arquivoDeEstadoI() As String Implements IImpressora.arquivoDeEstadoI
            Get
                Return _arquivoDeEstado
            End Get
            Set(ByVal value As String)
                _arquivoDeEstado = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the proxy on first use with the logging flag as it stands at that moment. Every
        ''' printer command in the class goes through this property.
        ''' </summary>
        Private ReadOnly Property Proxy As DarumaProxy
            Get
                If IsNothing(_proxy) Then
                    _proxy = New DarumaProxy(gravaLogI)
                End If
                Return _proxy
            End Get
        End Property

        ''' <summary>
        ''' Rounding mode passed to CalculaValorDesconto for percentage discounts. Because the cache
        ''' check is IsNullOrEmpty, an empty answer from Fendatra_VerificaTruncamento is asked for
        ''' again on the next access, while "T" or any other non-empty value is kept.
        ''' </summary>
        Private ReadOnly Property Arredondamento() As String
            Get
                If String.IsNullOrEmpty(_arredondamento) Then
                    _arredondamento = Fendatra_VerificaTruncamento()
                End If
                Return _arredondamento
            End Get
        End Property

        Private Property impressaoLinhaI As Boolean Implements IImpressora.impressaoLinhaI
            Get
                If IsNothing(_impressaoLinha) Then _impressaoLinha = False
                Return _impressaoLinha
            End Get
            Set(ByVal value As Boolean)
                _impressaoLinha = value
            End Set
        End Property

#End Region

#Region " Métodos privados "

        ''' <summary>
        ''' Parameterless delegate taken by ExecutaTentativas. Inside this class the name Func
        ''' resolves to this delegate, and lambdas that wrap a proxy call convert to it.
        ''' </summary>
        Private Delegate Function Func(Of Out TResult)() As TResult

        ''' <summary>
        ''' Runs the printer command and, while it returns False, asks the operator in a modal
        ''' Yes/No box whether to try again. Each Yes re-sends the whole command. There is no retry
        ''' limit, so the call blocks until it succeeds or the operator answers No, which yields
        ''' False.
        ''' </summary>
        Private Function ExecutaTentativas(funcao As Func(Of Boolean)) As Boolean

            Dim resultado As Boolean

            While True
                If Not funcao() Then
                    Dim resp As MsgBoxResult
                    resp = MsgBox("A impressora não responde. Deseja tentar novamente?", MsgBoxStyle.YesNo)
                    If resp = vbNo Then
                        resultado = False
                        Exit While
                    End If
                Else
                    resultado = True
                    Exit While
                End If
            End While

            Return resultado

        End Function

        ''' <summary>
        ''' Asks the framework for one information item into a 3000-character buffer. A failed call
        ''' returns "", so callers cannot tell a failure from an empty answer.
        ''' Fendatra_NumeroSerieImpressora and the counter getters inherit this behaviour.
        ''' </summary>
        Private Function ObtemInformacaoEcf(info As DarumaInfoItem) As String
            Dim buffer As New StringBuilder(3000)
            If Proxy.rRetornarInformacao_ECF_Daruma(info, buffer) Then
                Return buffer.ToString()
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Normalises a digit string and pads it to at least three digits. For example "0000012"
        ''' becomes "12" and then "012", and "0" becomes "000". Invalid input throws, as in
        ''' FormataNumeroInteiro.
        ''' </summary>
        Private Function FormataNumeroDecimal(number As String) As String
            Dim result As String
            result = FormataNumeroInteiro(number)
            result = result.PadLeft(3, "0")
            Return result
        End Function

        ''' <summary>
        ''' Strips leading zeros by round-tripping through ULong, so "000045" becomes "45". Nothing,
        ''' empty strings, non-numeric text and values beyond the ULong range all throw
        ''' ArgumentException.
        ''' </summary>
        Private Function FormataNumeroInteiro(number As String) As String
            If String.IsNullOrEmpty(number) Then
                Throw New ArgumentException("O número não está em um formato válido")
            Else
                Dim intNumber As ULong
                If Not ULong.TryParse(number, intNumber) Then
                    Throw New ArgumentException("O número não está em um formato válido")
                Else
                    Return intNumber.ToString()
                End If
            End If
        End Function

#End Region

#Region " Métodos públicos "

        ''' <summary>
        ''' Ignores the code it is given and always reports SUCESSO.
        ''' </summary>
        Private Function Fendatra_TrataRetorno(fRetorno As Integer) As Integer Implements IImpressora.Fendatra_TrataRetorno
            Return SUCESSO
        End Function

        ''' <summary>
        ''' Treats the printer library as present only when DarumaFrameWork.dll sits in the Windows
        ''' system directory. No other path is checked.
        ''' </summary>
        Public Function Fendatra_CarregamentoDependencias() As Integer Implements IImpressora.Fendatra_CarregamentoDependencias
            If File.Exists(Environment.SystemDirectory & "\DarumaFrameWork.dll") Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        ''' <summary>
        ''' Nothing is closed on the printer side, so this always succeeds.
        ''' </summary>
        Public Function Fendatra_FinalizaComunicacao() As Integer Implements IImpressora.Fendatra_FinalizaComunicacao
            'Não tem paramtero do método IniciaComunicação no DarumaFramework
            Return SUCESSO
        End Function

        ''' <summary>
        ''' The = "" test is also true for a field that is still Nothing, so the first call reads
        ''' the serial. If that read returns "", the next call tries again. The method returns
        ''' SUCESSO whether or not the read worked.
        ''' </summary>
        Public Function Fendatra_IniciaComunicacao(ByVal porta As String) As Integer Implements IImpressora.Fendatra_IniciaComunicacao
            ''Não tem paramtero do método IniciaComunicação no DarumaFramework
            If _numero_serial_ecf = "" Then
                _numero_serial_ecf = Fendatra_NumeroSerieImpressora()
                gravaLog("Fendatra_NumeroSerieImpressora", String.Format("Gravado Número de séria do ECF: {0}", _numero_serial_ecf.ToString), FRACASSO, "-", gravaLogI, LogType.Information)
            End If
            Return SUCESSO
        End Function

        ''' <summary>
        ''' Only the "could not read status" answer (2) from Fendatra_CupomFiscalAberto counts as
        ''' switched off. Both the open-coupon and closed-coupon answers count as on.
        ''' </summary>
        Public Function Fendatra_VerificaImpressoraLigada() As Integer Implements IImpressora.Fendatra_VerificaImpressoraLigada
            If Fendatra_CupomFiscalAberto() = "2" Then
                Return FRACASSO
            Else
                Return SUCESSO
            End If
        End Function

#Region " CF "

        ''' <summary>
        ''' Converts the amount to comma-decimal form with two places, keeping any thousands
        ''' separator. For example "1.5" becomes "1,5" and then "1,50". A type of exactly "1"
        ''' selects "A$"; any other value, including Nothing, selects "D$". The printer call goes
        ''' through the operator retry prompt, and only after it succeeds is the state file marked
        ''' estado=2.
        ''' </summary>
        Private Function CfTotaliza(ByVal tipoAcrescimoDesconto As String, ByVal valorAcrescimoDesconto As String) As Boolean
            Dim valor As String
            Dim tAD As String

            valor = FormatNumber(valorAcrescimoDesconto.Replace(".", ","), 2)

            If "1".Equals(tipoAcrescimoDesconto) Then
                tAD = "A$"
            Else
                tAD = "D$"
            End If

            If Not ExecutaTentativas(Function() Proxy.iCFTotalizarCupom_ECF_Daruma(tAD, valor)) Then
                Return False
            End If
            If arquivoDeEstadoI <> "" Then
                atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
            End If

            Return True
        End Function

        ''' <summary>
        ''' Example: "1234.5" becomes "1234,5", then "1.234,50", then "1234,50". The dot is treated
        ''' as a decimal point and the result has no grouping. This relies on a culture that uses
        ''' "," for decimals and "." for thousands. The payment command is retried through the
        ''' operator prompt.
        ''' </summary>
        Private Function CfEfetuaPagamento(ByVal forma As String, ByVal valor As String) As Boolean
            valor = FormatNumber(valor.Replace(".", ","), 2).Replace(".", "")
            If Not ExecutaTentativas(Function() Proxy.iCFEfetuarPagamentoFormatado_ECF_Daruma(forma, valor)) Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Closes a sale in a fixed order: validate the amounts, totalise with the surcharge or
        ''' discount, register each payment, read the COO, then end with the footer text. Any step
        ''' that fails returns "" at once, which leaves the later steps unsent. An exception writes
        ''' estado=2 to the state file, when one is set, and is then rethrown.
        ''' </summary>
        Public Function Fendatra_FechaCupom(ByVal formasPagamento As String, ByVal valoresFormasPagamento As String, ByVal TipoAcrescimoDesconto As String, ByVal ValorAcrescimoDesconto As String, _
                                            ByVal textoComplementar As String, ByVal IndiceVinculado As String, ByVal Nome As String, ByVal Cpf As String _
                                            ) As String Implements IImpressora.Fendatra_FechaCupom

            Try
                ' The subtotal comes from the printer in "1234.56" form. When the validation
                ' answers False, nothing has been sent to the printer yet.
                If Not ValorFormasPagamentoFechaCupom(valoresFormasPagamento, Fendatra_SubTotal(), TipoAcrescimoDesconto, ValorAcrescimoDesconto, gravaLogI) Then
                    Return ""
                End If

                Dim aFormas() As String
                Dim aValores() As String

                ' Lists arrive joined by "###", so "Dinheiro###Cartão" yields two entries. "###"
                ' is first replaced by ESC, which lets the split work on a single character. The
                ' values list needs at least as many entries as the forms list; otherwise indexing
                ' throws and the catch block runs.
                aFormas = formasPagamento.Replace("###", ChrW(27)).Split(ChrW(27))
                aValores = valoresFormasPagamento.Replace("###", ChrW(27)).Split(ChrW(27))

                If Not CfTotaliza(TipoAcrescimoDesconto, ValorAcrescimoDesconto) Then
                    Return ""
                End If

                For i As Integer = 0 To aFormas.Length - 1
                    If Not CfEfetuaPagamento(aFormas(i), aValores(i)) Then
                        Return ""
                    End If
                Next

                ' "<BR>" becomes a line break and upper-case bold tags are lowered before the text
                ' is cut to 384 characters.
                textoComplementar = textoComplementar.Replace("<BR>", vbCrLf)
                textoComplementar = textoComplementar.Replace("<B>", "<b>").Replace("</B>", "</b>")

                If textoComplementar.Length > 384 Then
                    textoComplementar = textoComplementar.Substring(0, 384)
                End If

                ' The coupon number is read before the closing command, and that value is what the
                ' caller receives on success.
                Dim coo As String = Fendatra_NumeroCupomFiscal()

                If Not ExecutaTentativas(Function() Proxy.iCFEncerrarConfigMsg_ECF_Daruma(textoComplementar)) Then
                    Return ""
                End If

                Return coo
            Catch ex As Exception
                If arquivoDeEstadoI <> "" Then
                    atualizaArquivo(arquivoDeEstadoI, "estado=2", "=")
                End If

                Throw
            End Try
        End Function


        Public Function Fendatra_ImprimeCabecalho() As Integer Implements IImpressora.Fendatra_ImprimeCabecalho
            Return SUCESSO
        End Function


        ''' <summary>
        ''' The proxy takes the customer fields in the order CPF, name, address, which differs from
        ''' this method's parameter order.
        ''' </summary>
        Public Function Fendatra_IniciaCupom(ByVal Nome As String, ByVal Cpf As String, ByVal Endereco As String) As Integer Implements IImpressora.Fendatra_IniciaCupom

            If Proxy.iCFAbrir_ECF_Daruma(Cpf, Nome, Endereco) Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function


        ''' <summary>
        ''' The first two characters of tipoAcrescDesc are read, so it must be at least two
        ''' characters long or Substring throws. A "%" in the second position computes the discount
        ''' amount from the unit price, quantity and percentage using the rounding mode. Any other
        ''' character takes valorAcresDesc as an amount with two decimals. The full tipoAcrescDesc
        ''' string is still passed to the printer.
        ''' </summary>
        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, _
                                           ByVal qtde_tipo As String, ByVal valor_unitario As String, _
                                           ByVal valor_unitario_decimais As String, ByVal Aliquota As String, _
                                           ByVal valorAcresDesc As String, ByVal unidade_medida As String, ByVal tipoAcrescDesc As String _
                                           ) As Integer Implements IImpressora.Fendatra_VendeItem
            Dim valor As Decimal
            Dim aAD As String = tipoAcrescDesc.Substring(0, 1)
            Dim pAD As String = tipoAcrescDesc.Substring(1, 1)

            If pAD = "%" Then
                valor = CDec(CalculaValorDesconto(valor_unitario, qtde, valorAcresDesc, Arredondamento).Replace(".", ""))
            Else
                valor = CDec(FormatNumber(ConverteValorDecimal(valorAcresDesc), 2).Replace(".", ""))
            End If

            ' The quantity gets three decimals without grouping, so "1.5" becomes "1,500". The
            ' unit price gets the number of decimals given by valor_unitario_decimais, for example
            ' "2.5" with "2" becomes "2,50".
            qtde = FormatNumber(CDbl(qtde.Replace(".", ",")), 3).Replace(".", "")
            valor_unitario = FormatNumber(valor_unitario.Replace(".", ","), CInt(valor_unitario_decimais)).Replace(".", "")

            descricao = Replace(descricao, "<BR>", vbCrLf)

            ' The description, after "<BR>" is expanded, is cut to 233 characters and the unit of
            ' measure to 3.
            If descricao.Length > 233 Then
                descricao = descricao.Substring(0, 233)
            End If

            If unidade_medida.Length > 3 Then
                unidade_medida = unidade_medida.Substring(0, 3)
            End If

            If Proxy.iCFVender_ECF_Daruma(Aliquota, qtde, valor_unitario, tipoAcrescDesc, valor, Codigo, unidade_medida, descricao) Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        ''' <summary>
        ''' Translates the tax rate into the printer's slot index with IndiceAliquota, then
        ''' delegates to the other overload. The percentage is passed through as the
        ''' surcharge/discount value.
        ''' </summary>
        Public Function Fendatra_VendeItem(ByVal Codigo As String, ByVal descricao As String, ByVal qtde As String, _
                                   ByVal qtde_tipo As String, ByVal valor_unitario As String, _
                                   ByVal valor_unitario_decimais As String, ByVal Aliquota As String, _
                                   ByVal tipo_aliquota As TipoAliquota, ByVal Percentual_desconto As String, _
                                   ByVal unidade_medida As String, ByVal tipo_desconto As String) As Integer Implements IImpressora.Fendatra_VendeItem

            Dim resultado As Integer
            Dim indice As String = IndiceAliquota(Aliquota, tipo_aliquota)

            resultado = Fendatra_VendeItem(Codigo, descricao, qtde, qtde_tipo, valor_unitario,
                                            valor_unitario_decimais, indice, Percentual_desconto, unidade_medida, tipo_desconto)

            Return resultado
        End Function

        ''' <summary>
        ''' Reads the rate table and splits it into 5-character slots. The first character marks
        ''' ICMS when it is "0" and ISSQN otherwise; the other four are the rate. Empty slots and
        ''' slots equal to "ÿÿÿÿÿ" are skipped. Each rate maps to its 1-based slot number, and the
        ''' first slot wins for duplicates.
        ''' </summary>
        Private Function IndiceAliquota(valor_aliquota As String, tipo_aliquota As TipoAliquota) As String
            Dim indice As String = ""
            Dim aliquotasFormatadasICMS As New Dictionary(Of String, String)
            Dim aliquotasFormatadasISSQN As New Dictionary(Of String, String)
            Dim aliquotas As New Dictionary(Of String, String)
            Dim retorno As String

            retorno = Proxy.rRetornarInformacao_ECF_Daruma(DarumaInfo.Aliquotas, DarumaInfo.Aliquotas.Length)
            ' Example: a table starting with "01800" and "00700" gives the ICMS keys "1800" → "1"
            ' and "0700" → "2". "0700" first parses as 700 and is padded back to four digits.
            Dim aliquotasIndex() As String = FuncoesAuxiliares.SplitByLength(retorno, 5)

            For i As Integer = 0 To aliquotasIndex.Length - 1
                Dim item As String = aliquotasIndex(i).Trim()
                If Not String.IsNullOrEmpty(item) And Not item.Equals("ÿÿÿÿÿ") Then
                    Dim aliquotaDecimal As Decimal
                    Dim ehNumerico As Boolean = Decimal.TryParse(item.Substring(1), aliquotaDecimal)
                    If ehNumerico Then 'cheka se a alíquota é válida e realiza a conversão para um valor decimal
                        If item.StartsWith("0") Then
                            If Not aliquotasFormatadasICMS.ContainsKey(aliquotaDecimal.ToString().PadLeft(4, "0")) Then
                                aliquotasFormatadasICMS.Add(aliquotaDecimal.ToString().PadLeft(4, "0"), i + 1)
                            End If
                        Else
                            If Not aliquotasFormatadasISSQN.ContainsKey(aliquotaDecimal.ToString().PadLeft(4, "0")) Then
                                aliquotasFormatadasISSQN.Add(aliquotaDecimal.ToString().PadLeft(4, "0"), i + 1)
                            End If
                        End If
                    End If
                End If
            Next

            ' A rate matching no key, such as "F1" or a rate that is not registered, is passed
            ' through unchanged as the index. The result is padded to two characters, so "2"
            ' becomes "02".
            aliquotas = If(tipo_aliquota = TipoAliquota.ICMS, aliquotasFormatadasICMS, aliquotasFormatadasISSQN)
            If Not aliquotas.TryGetValue(valor_aliquota, indice) Then
                indice = valor_aliquota
            End If

            Return indice.PadLeft(2, "0")

        End Function

        ''' <summary>
        ''' Asks which document can be cancelled. A linked non-fiscal receipt is first reversed and
        ''' then cancelled. Only the cancel call decides the result, because the reversal's answer
        ''' is not checked. Any other document code, including "" from a failed read, returns
        ''' FRACASSO.
        ''' </summary>
        Public Function Fendatra_CancelaCupomFiscal() As Integer Implements IImpressora.Fendatra_CancelaCupomFiscal
            Dim documento = ObtemInformacaoEcf(DarumaInfo.TipoDocumentoCancelavel)
            Select Case documento
                Case "1" 'Cupom Fiscal Vendas
                    If Proxy.iCFCancelar_ECF_Daruma() Then
                        Return SUCESSO
                    End If
                Case "2" 'Cupom não fiscal vinculado
                    Proxy.iCCDEstornarPadrao_ECF_Daruma()
                    If Proxy.iCNFCancelar_ECF_Daruma() Then
                        Return SUCESSO
                    End If
            End Select
            Return FRACASSO
        End Function

        Public Function Fendatra_CancelaItem(ByVal NumeroItem As String) As Integer Implements IImpressora.Fendatra_CancelaItem
            If Proxy.iCFCancelarItem_ECF_Daruma(NumeroItem) Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function


        Public Function Fendatra_CancelaUltimoItem() As Integer Implements IImpressora.Fendatra_CancelaUltimoItem
            If Proxy.iCFCancelarUltimoItem_ECF_Daruma() Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

#End Region

#Region " MF "

        ''' <summary>
        ''' inicial and final reach the printer as given, so callers format them first: dates as
        ''' ddMMyy in Fendatra_LeituraMemoriaFiscalPorData, or unchanged in
        ''' Fendatra_LeituraMemoriaFiscalPorReducao. A tipoLeitura of "C" selects the complete
        ''' reading; any other value selects the other one.
        ''' </summary>
        Private Function LeituraMemoriaFiscal(inicial As String, final As String, tipoLeitura As String, impressao As String) As String
            Dim pasta = "C:\Fendatra\"
            Dim arquivo = pasta & "retorno.txt"
            If tipoLeitura = "C" Then
                Proxy.regAlterarValor_Daruma("ECF\LMFCompleta", "1")
            Else
                Proxy.regAlterarValor_Daruma("ECF\LMFCompleta", "0")
            End If

            ' With "S" the report is printed and "" is returned whatever the printer answered.
            ' Otherwise the path is returned only if C:\Fendatra\retorno.txt exists afterwards.
            ' LMFCompleta is set before either path, so it applies to both.
            If impressao = "S" Then
                Proxy.iMFLer_ECF_Daruma(inicial, final)
                Return ""
            End If

            ' Points the framework at C:\Fendatra\, trailing backslash included, before the serial
            ' read. The retorno.txt checked below is expected in that folder.
            Proxy.regAlterarValor_Daruma("START\LocalArquivos", pasta)

            '==================================================================================
            ' ID.: 14200 - Melhoria: Leitura da Memória Fiscal por redução
            ' Alterado em: 06/08/2010
            '==================================================================================
            If Proxy.iMFLerSerial_ECF_Daruma(inicial, final) Then
                If File.Exists(arquivo) Then
                    Return arquivo
                End If
            End If
            Return ""
        End Function


        ''' <summary>
        ''' This reading is not offered for this printer and always reports FRACASSO.
        ''' </summary>
        Public Function Fendatra_LeituraXSerial() As Integer Implements IImpressora.Fendatra_LeituraXSerial
            Return FRACASSO
        End Function

        ''' <summary>
        ''' Not offered for this printer. The FRACASSO constant is converted to the string "1".
        ''' </summary>
        Public Function Fendatra_InicioFimCOOsMFD() As String Implements IImpressora.Fendatra_InicioFimCOOsMFD
            Return FRACASSO
        End Function

        ''' <summary>
        ''' Both dates are parsed in the current culture and reformatted as ddMMyy. An unparsable
        ''' date throws ArgumentException before anything is sent to the printer.
        ''' </summary>
        Public Function Fendatra_LeituraMemoriaFiscalPorData(inicial As String, final As String, tipo_leitura As String, impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorData
            Dim data As DateTime
            If Not DateTime.TryParse(inicial, data) Then
                Throw New ArgumentException("A data inicial não é válida.")
            Else
                Dim data2 As DateTime
                If Not DateTime.TryParse(final, data2) Then
                    Throw New ArgumentException("A data final não é válida.")
                End If
                inicial = data.ToString("ddMMyy")
                final = data2.ToString("ddMMyy")
            End If
            Return LeituraMemoriaFiscal(inicial, final, tipo_leitura, impressao)
        End Function

        ''' <summary>
        ''' Reduction numbers are forwarded exactly as the caller wrote them.
        ''' </summary>
        Public Function Fendatra_LeituraMemoriaFiscalPorReducao(inicial As String, final As String, tipo_leitura As String, impressao As String) As String Implements IImpressora.Fendatra_LeituraMemoriaFiscalPorReducao
            Return LeituraMemoriaFiscal(inicial, final, tipo_leitura, impressao)
        End Function

#End Region

#Region " MFD "

        ''' <summary>
        ''' Filter "C" becomes printer filter "2", and the bounds are passed unchanged. Any other
        ''' filter becomes "1", and both bounds must parse as dates; they are sent as ddMMyy. The
        ''' result is the path of C:\Fendatra\Espelho_MFD.txt when the command succeeds and the file
        ''' exists, otherwise "".
        ''' </summary>
        Public Function Fendatra_EspelhoMFD(inicial As String, final As String, tipo_filtros As String) As String Implements IImpressora.Fendatra_EspelhoMFD
            Dim pasta = "C:\Fendatra\"
            Dim arquivo = pasta & "Espelho_MFD.txt"

            If tipo_filtros = "C" Then
                tipo_filtros = "2"
            Else
                tipo_filtros = "1"
                Dim data, data2 As DateTime

                If Not DateTime.TryParse(inicial, data) Then
                    Throw New ArgumentException("A data inicial não é válida.")
                End If

                If Not DateTime.TryParse(final, data2) Then
                    Throw New ArgumentException("A data final não é válida.")
                End If

                inicial = data.ToString("ddMMyy")
                final = data2.ToString("ddMMyy")
            End If
            Proxy.regAlterarValor_Daruma("START\LocalArquivosRelatorios", pasta)
            If Proxy.rGerarEspelhoMFD_ECF_Daruma(tipo_filtros, inicial, final) Then
                If File.Exists(arquivo) Then
                    Return arquivo
                End If
            End If
            Return ""
        End Function


        Public Function Fendatra_AtoCotepe1704(inicial As String, final As String, tipo_filtros As String, tipo_geracao As Integer) As String Implements IImpressora.Fendatra_AtoCotepe1704

            Dim documento, nomeArquivoFinal, nomeArquivo, retorno As String
            Dim pasta = "C:\Fendatra\"
            Dim data1, data2 As DateTime

            Dim count As Integer = 0

            ' Retries an empty serial number read every 10 seconds. count grows by 10000 per pass
            ' and stops at 300000, so there are at most 30 retries and the call can block for
            ' about five minutes.
            retorno = Fendatra_NumeroSerieImpressora()
            'Tenta buscar o número de série novamente, Bug do Framework 
            Do While String.IsNullOrEmpty(retorno) And count < 300000
                gravaLog("Fendatra_AtoCotepe1704", "[Erro ao buscar número de séria de ECF. Nova tentativa em 10 segundos]", FRACASSO, "-", gravaLogI, LogType.Information)
                Thread.Sleep(10000)
                retorno = Fendatra_NumeroSerieImpressora()
                count += 10000
            Loop

            'numero_serial_ecf recebe o resultado de Fendatra_NumeroSerieImpressora()
            'uma primeira vez quando a classe é iniciada
            'Tentando demonstrar que foi perdido contato com a impressora, o _numero_serial_ecf não é nulo, talvez.
            If String.IsNullOrEmpty(retorno) And Not String.IsNullOrEmpty(_numero_serial_ecf) Then
                gravaLog("Fendatra_AtoCotepe1704", "Recuperado numero de serie do ECF pelo _numero_serial_ecf", FRACASSO, "-", gravaLogI, LogType.Information)
                retorno = _numero_serial_ecf
            End If

            gravaLog("Fendatra_AtoCotepe1704", "[Serie Impressora: " & retorno.ToString() & "]", FRACASSO, "-", gravaLogI, LogType.Information)

            ' Generation type 0, 1 or 2 selects the MF, MFD or TDM report. Any other value throws
            ' before any report is requested.
            Select Case tipo_geracao
                Case 0 : documento = "MF"
                Case 1 : documento = "MFD"
                Case 2 : documento = "TDM"
                Case Else
                    Throw New ArgumentException("O tipo de geração especificado não é válido.")
            End Select

            'Dependendo do tipo de geração, será criado um arquivo de nome diferente na pasta.
            If tipo_filtros = "C" Then
                ' With filter "C", MF uses CRZ and MFD/TDM use COO, and the printer writes for
                ' example C:\Fendatra\ATO_MFD_COO.txt. Any other filter uses DATAM with ddMMyyyy
                ' dates and a file such as ATO_MF_DATA.txt.
                If documento = "MF" Then
                    tipo_filtros = "CRZ"
                Else
                    tipo_filtros = "COO"
                End If
                nomeArquivo = "ATO_" & documento & "_" & tipo_filtros & ".txt"
            Else
                tipo_filtros = "DATAM"
                nomeArquivo = "ATO_" & documento & "_DATA.txt"

                ' Date bounds are validated only in the DATAM branch. The CRZ and COO bounds are
                ' sent exactly as received.
                If Not DateTime.TryParse(inicial, data1) Then
                    Throw New ArgumentException("A data inicial não é válida.")
                End If

                If Not DateTime.TryParse(final, data2) Then
                    Throw New ArgumentException("A data final não é válida.")
                End If

                inicial = data1.ToString("ddMMyyyy")
                final = data2.ToString("ddMMyyyy")
            End If

            nomeArquivo = pasta & nomeArquivo
            ' The final name is built from the document type and the serial number that was just
            ' obtained, so an empty serial affects the name.
            nomeArquivoFinal = GeraNomeArquivoAtoCotepe1704(documento, retorno, pasta)

            Proxy.regAlterarValor_Daruma("START\LocalArquivosRelatorios", pasta)

            '==================================================================================
            ' ID.: 14200 - Melhoria: Leitura da Memória Fiscal por redução
            ' Alterado em: 06/08/2010
            '==================================================================================
            If Proxy.rGerarRelatorio_ECF_Daruma(documento, tipo_filtros, inicial, final) Then
                ' The printer's file is cleaned with RemoveLinhaEad and then renamed to the final
                ' name. File.Move throws if a file with the final name already exists, and that
                ' exception reaches the caller.
                If File.Exists(nomeArquivo) Then
                    RemoveLinhaEad(nomeArquivo)
                    File.Move(nomeArquivo, nomeArquivoFinal)
                    If File.Exists(nomeArquivoFinal) Then
                        Return nomeArquivoFinal
                    End If
                End If
            End If
            Return ""
        End Function

        Public Function Fendatra_AtoCotepe1704Binario(inicial As String, final As String, tipo_filtros As TipoFiltroAtoCotepe1704, tipo_geracao As TipoArquivoAtoCotepe1704, destino_arquivos As String) As String Implements IImpressora.Fendatra_AtoCotepe1704Binario
            Dim caminhoOrigem As String = String.Empty
            Dim nomeArquivoFinal, retorno, tipoFiltro As String

            'Tenta achar o número de série
            retorno = Fendatra_NumeroSerieImpressora()
            gravaLog("rEfetuarDownloadMF_ECF_Daruma", "[Serie Impressora: " & retorno.ToString() & "]", FRACASSO, "-", gravaLogI, LogType.Information)

            'O padrão de nome para arquivos de MF e MFD nesse ECF é o mesmo e não possui um tipo de filtro
            tipoFiltro = "DATAM"
            ' Date filtering with both bounds present reformats them as ddMMyyyy. Any other filter
            ' with both bounds present turns them into COO numbers padded to six digits, so "45"
            ' becomes "000045". When either bound is empty, DATAM is kept and the bounds stay as
            ' given.
            If tipo_filtros = TipoFiltroAtoCotepe1704.Data And Not String.IsNullOrEmpty(inicial) And Not String.IsNullOrEmpty(final) Then
                inicial = DateTime.Parse(inicial).ToString("ddMMyyyy")
                final = DateTime.Parse(final).ToString("ddMMyyyy")
                tipoFiltro = "DATAM"
            ElseIf Not String.IsNullOrEmpty(inicial) And Not String.IsNullOrEmpty(final) Then
                inicial = Int32.Parse(inicial).ToString().PadLeft(6, "0")
                final = Int32.Parse(final).ToString().PadLeft(6, "0")
                tipoFiltro = "COO"
            End If

            nomeArquivoFinal = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704(tipo_geracao.ToString(), retorno, "C:\Fendatra")

            Dim result As Boolean
            ' Keeps only the last path segment of the generated name. The last four characters,
            ' taken as the extension, are then replaced: for example "NAME.txt" becomes "NAME.mf"
            ' for MF or "NAME.mfd" for MFD.
            Dim nomeArquivoDownload As String = nomeArquivoFinal.Split("\")(nomeArquivoFinal.Split("\").Length - 1)

            If tipo_geracao = TipoArquivoAtoCotepe1704.MF Then
                nomeArquivoDownload = nomeArquivoDownload.Substring(0, nomeArquivoDownload.Length - 4) + ".mf"
                If File.Exists(caminhoOrigem) Then
                    File.Delete(caminhoOrigem)
                End If
                ' The MF download takes only the file name. The date or COO bounds computed above
                ' are used only by the MFD download.
                result = Proxy.rEfetuarDownloadMF_ECF_Daruma(nomeArquivoDownload)
                gravaLog("rEfetuarDownloadMF_ECF_Daruma", "[" & caminhoOrigem & "]", result.ToString(), "-", gravaLogI, LogType.Information)
            ElseIf tipo_geracao = TipoArquivoAtoCotepe1704.MFD Then
                nomeArquivoDownload = nomeArquivoDownload.Substring(0, nomeArquivoDownload.Length - 4) + ".mfd"
                If File.Exists(caminhoOrigem) Then
                    File.Delete(caminhoOrigem)
                End If
                result = Proxy.rEfetuarDownloadMFD_ECF_Daruma(tipoFiltro, inicial, final, nomeArquivoDownload)
                gravaLog("rEfetuarDownloadMFD_ECF_Daruma", "[" & tipoFiltro & "], [" & inicial & "], [" & final & "], [" & caminhoOrigem & "]", result.ToString(), "-", gravaLogI, LogType.Information)
            End If

            ' result stays False for any tipo_geracao other than MF or MFD, so "" is returned. The
            ' download is looked for under C:/Fendatra/ and moved by plain concatenation, so
            ' destino_arquivos must end with a path separator.
            If Not result OrElse Not File.Exists("C:/Fendatra/" & nomeArquivoDownload) Then
                Return ""
            End If

            File.Move("C:/Fendatra/" & nomeArquivoDownload, destino_arquivos & nomeArquivoDownload)
            Return destino_arquivos & nomeArquivoDownload
        End Function

#End Region

        Public Function Fendatra_Cat52(data As String) As String Implements IImpressora.Fendatra_Cat52
            Dim pasta = "C:\Fendatra\"
            Dim dataFormatada As Date
            Dim nomeArquivo As String = ""

            If Not Date.TryParse(data, dataFormatada) Then
                Throw New ArgumentException("A data não é válida.")
            End If

            ' The search extension is built from the day, the month and the last two digits of the
            ' year, each passed through NumeroFormatoCat52.
            nomeArquivo = nomeArquivo & NumeroFormatoCat52(dataFormatada.Day)
            nomeArquivo = nomeArquivo & NumeroFormatoCat52(dataFormatada.Month)
            nomeArquivo = nomeArquivo & NumeroFormatoCat52(CInt(dataFormatada.Year.ToString().Substring(2, 2)))
            Proxy.regAlterarValor_Daruma("START\LocalArquivosRelatorios", pasta)
            ' Requests the NFP report for a single day, with the same date, in ddMMyyyy form, as
            ' both bounds. The report is written to C:\Fendatra\.
            If Proxy.rGerarRelatorio_ECF_Daruma("NFP", "DATAM", dataFormatada.ToString("ddMMyyyy"), dataFormatada.ToString("ddMMyyyy")) Then
                ' Every file in the folder whose extension matches is a candidate. Only the first
                ' one in the order Directory.GetFiles returns is cleaned with RemoveLinhaEad and
                ' returned.
                Dim arquivos() As String = Directory.GetFiles(pasta, "*." & nomeArquivo)
                If Not IsNothing(arquivos) AndAlso arquivos.Length > 0 Then
                    RemoveLinhaEad(arquivos(0).ToString())
                    Return arquivos(0)
                End If
            End If
            Return ""
        End Function

        Public Function Fendatra_LeituraX() As Integer Implements IImpressora.Fendatra_LeituraX
            If Proxy.iLeituraX_ECF_Daruma() Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        Public Function Fendatra_ReducaoZ() As Integer Implements IImpressora.Fendatra_ReducaoZ
            ' Before the Z report runs, the COO read here plus one (for example "000120" gives
            ' "121") is kept in _cooInicialMovimentacao. Fendatra_DadosUltimaReducao reports that
            ' field as the opening COO. On an instance that never ran a Z report the field is
            ' still Nothing, so the opening COO comes out empty. A failed read or parse keeps the
            ' previous value.
            Dim Coo As StringBuilder = New StringBuilder(6)
            If Proxy.rRetornarInformacao_ECF_Daruma(DarumaInfo.CooInicial, Coo) Then
                Dim iCoo As Integer
                If Integer.TryParse(Coo.ToString(), iCoo) Then
                    _cooInicialMovimentacao = (iCoo + 1).ToString()
                End If
            End If
            Dim DataHora As String
            Dim ArrData As String()

            ' Date and time come from this computer's clock, not the printer's, and are sent as
            ' the two arguments "ddMMyy" and "HHmmss", split at the space.
            DataHora = DateTime.Now.ToString("ddMMyy HHmmss")
            ArrData = Split(DataHora, " ")
            If Proxy.iReducaoZ_ECF_Daruma(ArrData(0), ArrData(1)) Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        ''' <summary>
        ''' The return value combines both steps. A failed Z report gives 1, and daylight saving
        ''' time is then not touched. A successful report gives 2 when the daylight saving change
        ''' also succeeds and 3 when it fails, so this overload never returns 0.
        ''' </summary>
        Public Function Fendatra_ReducaoZ(ByVal ativarHorarioVerao As Boolean) As Integer Implements IImpressora.Fendatra_ReducaoZ
            Dim retornoHorarioVerao, retornoReducao As Integer
            retornoHorarioVerao = 0
            retornoReducao = Fendatra_ReducaoZ()
            If retornoReducao = SUCESSO Then
                retornoHorarioVerao += IIf(Fendatra_ConfigurarHorarioVerao(ativarHorarioVerao), 0, 1) + 2
            End If
            Return retornoReducao + retornoHorarioVerao
        End Function

        ''' <summary>
        ''' Builds one ";"-separated line from the last Z report. The line holds the print time,
        ''' movement date, ECF number, serial, CRO, CRZ, opening and closing COO, GT, gross daily
        ''' sales, cancellations, discounts, totals and surcharges. It ends with the ICMS and ISS
        ''' groups, whose parts use "|" and ":". Failures return a text starting with "[ERRO]"
        ''' instead of throwing, except where a field fails to parse.
        ''' </summary>
        Public Function Fendatra_DadosUltimaReducao(ByVal StrCaminhoArquivo As String) As String Implements IImpressora.Fendatra_DadosUltimaReducao

            'Variáveis para buscar os dados retornados pela impressora
            Dim buffer As StringBuilder

            'Variáveis para tratar as informações retornadas e deixar no padrão da Fendatra
            Dim retornoEcf() As String
            Dim dataMovimento,                ' DataMovimento
                gt,                           ' GT
                gtInicial,                    ' G.T. Inicial
                vendaBrutaDiaria,             ' VendaBrutaDiaria
                cancelamentoIcms,             ' CancelamentoICMS
                descontoIcms,                 ' DescontoICMS
                baseIcmsF1,                   ' Base de substituição tributária de ICMS
                baseIcmsI1,                   ' Base de isenção de ICMS
                baseIcmsN1,                   ' Base de não incidência de ICMS
                cancelamentoIss,              ' CancelamentoISS
                descontoIss,                  ' DescontoISS
                baseIssF1,                    ' Base de substituição tributária de ISS
                baseIssI1,                    ' Base de isenção de ISS
                baseIssN1,                    ' Base de não incidência de ISS
                acrescimoIcms,                ' AcrescimoICMS
                acrescimoIss,                 ' AcrescimoISS
                numeroEcf, NumeroSerieEcf,      ' Número de Fabricação e Número do equipamento
                cro, crz, cooFinal, cooInicial As String          ' Contadores

            Dim dataImpressao As String = String.Empty
            Dim totalIssqn As String = String.Empty
            Dim totalIcms As String = String.Empty
            Dim icms As String = String.Empty
            Dim iss As String = String.Empty
            Dim aliquotasICMS() As String
            Dim aliquotasISS() As String
            Dim vlicms As String
            Dim vlaliquotaICMS As String
            Dim vliss As Decimal
            Dim valorTotalIcms As Decimal
            Dim valorTotalIss As Decimal

            valorTotalIcms = Nothing
            valorTotalIss = Nothing

            ' The report data arrives as one string in a 1300-character buffer. Fields are read by
            ' position, so at least 46 ";"-separated parts are required.
            buffer = New StringBuilder(1300)

            'Captura as informações retornadas usando o SDK do DarumaFramework, caso falhar é passado in texto informando o erro
            If Not Proxy.rRetornarDadosReducaoZ_ECF_Daruma(buffer) Then
                Return "[ERRO] Não foi possível obter as informações da última Redução Z do ECF."
            End If
            retornoEcf = buffer.ToString().Split(CChar(";"))

            If retornoEcf.Length < 46 Then
                Return "[ERRO] As informações obtidas do ECF não estão no formato esperado."
            End If

            dataImpressao = ObtemInformacaoEcf(DarumaInfo.DataHoraImpressaoUltimaRz)

            gravaLog("dataImpressao", "[" & dataImpressao & "]", "-", "Data e hora de impressão da última Redução Z", gravaLogI, LogType.Information)

            ' The print date and time must be exactly 14 characters. A colon is placed after the
            ' eighth, so "12345678901234" becomes "12345678:901234".
            If String.IsNullOrEmpty(dataImpressao) OrElse dataImpressao.Length <> 14 Then
                Return "[ERRO] Não foi possível ler a data de impressão da Redução Z."
            End If
            dataImpressao = dataImpressao.Substring(0, 8) & ":" & dataImpressao.Substring(8, 6)

            dataMovimento = retornoEcf(0)
            gravaLog("dataMovimento:", "[" & dataMovimento & "]", "-", "Data de movimento retornado pelo ECF", gravaLogI, LogType.Information)

            gt = FormataNumeroDecimal(retornoEcf(1))
            gravaLog("gt:", "[" & gt & "]", "-", "GT retornado pelo ECF", gravaLogI, LogType.Information)

            gtInicial = FormataNumeroDecimal(retornoEcf(2))
            gravaLog("gtInicial:", "[" & gtInicial & "]", "-", "GT inicial retornado pelo ECF", gravaLogI, LogType.Information)

            'Caso o GT e PGT sejam os mesmos apresentavam problemas, para isso foi alterado o formato de retorno do GT e adicionado o PGT
            Dim intGt As Decimal = Decimal.Parse(gt)
            Dim intPgtInicial As Decimal = Decimal.Parse(gtInicial)
            ' Both values are already digit strings in cents. For example, GT "150000" and initial
            ' GT "100000" give 50000, then 500.00, then "500,00", and finally "50000" once the
            ' separators are removed.
            Dim gtMenosGtInicial As Decimal = intGt - intPgtInicial
            'vendaBrutaDaria recebe o valor do GT - GT PARCIAL(Não é buscado pela impressora em reduções antigas, apresentando o erro "I"),
            'que é armazenado para se calcular o valor do GT da próxima Z
            vendaBrutaDiaria = FormatNumber(gtMenosGtInicial / 100, 2).Replace(".", "").Replace(",", "")
            gravaLog("vendaBrutaDiaria:", "[" & vendaBrutaDiaria & "]", "-", "Venda bruta diária calculada a partir do GT e GT inicial", gravaLogI, LogType.Information)

            ' Every money field follows this pattern: cents divided by 100, formatted with two
            ' decimals, separators removed. "0001234" gives "1234" and "0" gives "000", which
            ' match what FormataNumeroDecimal produces for the surcharge fields.
            cancelamentoIcms = FormatNumber(Decimal.Parse(retornoEcf(5)) / 100, 2).Replace(".", "").Replace(",", "")
            gravaLog("cancelamentoIcms:", "[" & cancelamentoIcms & "]", "-", "Cancelamento de ICMS retornado pelo ECF", gravaLogI, LogType.Information)

            descontoIcms = FormatNumber(Decimal.Parse(retornoEcf(3)) / 100, 2).Replace(".", "").Replace(",", "")
            gravaLog("descontoIcms:", "[" & descontoIcms & "]", "-", "Desconto de ICMS retornado pelo ECF", gravaLogI, LogType.Information)

            cancelamentoIss = FormatNumber(Decimal.Parse(retornoEcf(6)) / 100, 2).Replace(".", "").Replace(",", "")
            gravaLog("cancelamentoIss:", "[" & cancelamentoIss & "]", "-", "Cancelamento de ISS retornado pelo ECF", gravaLogI, LogType.Information)

            descontoIss = FormatNumber(Decimal.Parse(retornoEcf(4)) / 100, 2).Replace(".", "").Replace(",", "")
            gravaLog("descontoIss:", "[" & descontoIss & "]", "-", "Desconto de ISS retornado pelo ECF", gravaLogI, LogType.Information)

            acrescimoIcms = FormataNumeroDecimal(retornoEcf(7))
            gravaLog("acrescimoIcms:", "[" & acrescimoIcms & "]", "-", "Acréscimo de ICMS retornado pelo ECF", gravaLogI, LogType.Information)

            acrescimoIss = FormataNumeroDecimal(retornoEcf(8))
            gravaLog("acrescimoIss:", "[" & acrescimoIss & "]", "-", "Acréscimo de ISS retornado pelo ECF", gravaLogI, LogType.Information)

            'Totalizadores parciais no formato	
            'I1 IND. DA SUBST. TRIBUT.ICMS (LETRA “I” DA PRIMEIRA ALÍQUOTA)
            '	... ...
            'F1 IND. DA SUBST. TRIBUT.ICMS (LETRA “F” DA PRIMEIRA ALÍQUOTA)
            '	... ...
            'N1 IND. DA SUBST. TRIBUT.ICMS (LETRA “N” DA PRIMEIRA ALÍQUOTA)

            Dim valorBaseIcmsF1 As Decimal = Decimal.Parse(retornoEcf(10)) / 100
            baseIcmsF1 = FormatNumber(valorBaseIcmsF1, 2).Replace(".", "").Replace(",", "")
            gravaLog("baseIcmsF1:", "[" & baseIcmsF1 & "]", "-", "Valor da base de substituição tributária de ICMS retornado pelo ECF", gravaLogI, LogType.Information)

            Dim valorBaseIcmsI1 As Decimal = Decimal.Parse(retornoEcf(12)) / 100
            baseIcmsI1 = FormatNumber(valorBaseIcmsI1, 2).Replace(".", "").Replace(",", "")
            gravaLog("baseIcmsI1:", "[" & baseIcmsI1 & "]", "-", "Valor da base de isenção de ICMS retornado pelo ECF", gravaLogI, LogType.Information)

            Dim valorBaseIcmsN1 As Decimal = Decimal.Parse(retornoEcf(14)) / 100
            baseIcmsN1 = FormatNumber(valorBaseIcmsN1, 2).Replace(".", "").Replace(",", "")
            gravaLog("baseIcmsN1:", "[" & baseIcmsN1 & "]", "-", "Valor da base de não incidência de ICMS retornado pelo ECF", gravaLogI, LogType.Information)

            Dim valorBaseIssF1 As Decimal = Decimal.Parse(retornoEcf(16)) / 100
            baseIssF1 = FormatNumber(valorBaseIssF1, 2).Replace(".", "").Replace(",", "")
            gravaLog("baseIssF1:", "[" & baseIssF1 & "]", "-", "Valor da base de substituição tributária de ISS retornado pelo ECF", gravaLogI, LogType.Information)

            Dim valorBaseIssI1 As Decimal = Decimal.Parse(retornoEcf(18)) / 100
            baseIssI1 = FormatNumber(valorBaseIssI1, 2).Replace(".", "").Replace(",", "")
            gravaLog("baseIssI1:", "[" & baseIssI1 & "]", "-", "Valor da base de isenção de ISS retornado pelo ECF", gravaLogI, LogType.Information)

            Dim valorBaseIssN1 As Decimal = Decimal.Parse(retornoEcf(20)) / 100
            baseIssN1 = FormatNumber(valorBaseIssN1, 2).Replace(".", "").Replace(",", "")
            gravaLog("baseIssN1:", "[" & baseIssN1 & "]", "-", "Valor da base de não incidência de ISS retornado pelo ECF", gravaLogI, LogType.Information)

            cro = FormataNumeroInteiro(retornoEcf(27))
            gravaLog("cro:", "[" & cro & "]", "-", "CRO retornado pelo ECF", gravaLogI, LogType.Information)

            crz = FormataNumeroInteiro(retornoEcf(28))
            gravaLog("crz:", "[" & crz & "]", "-", "CRZ retornado pelo ECF", gravaLogI, LogType.Information)

            cooFinal = FormataNumeroInteiro(retornoEcf(30))
            gravaLog("cooFinal:", "[" & cooFinal & "]", "-", "COO final retornado pelo ECF", gravaLogI, LogType.Information)

            ' This value comes from the last Fendatra_ReducaoZ run on this instance, not from the
            ' Z data.
            cooInicial = _cooInicialMovimentacao
            gravaLog("cooInicial:", "[" & cooInicial & "]", "-", "COO inicial da movimentação", gravaLogI, LogType.Information)

            numeroEcf = Fendatra_NumeroECF()
            If String.IsNullOrEmpty(numeroEcf) Then
                Return "[ERRO] Não foi possível obter o número do ECF."
            End If

            NumeroSerieEcf = Fendatra_NumeroSerieImpressora()
            If String.IsNullOrEmpty(NumeroSerieEcf) Then
                Return "[ERRO] Não foi possível obter o número de série do ECF."
            End If

            ' Field 9 holds 14-character totals and field 26 holds 5-character rate entries: a
            ' type digit followed by four rate digits. Both must yield the same number of slots,
            ' because they are paired by position.
            aliquotasICMS = FuncoesAuxiliares.SplitByLength(retornoEcf(9), 14)
            aliquotasISS = FuncoesAuxiliares.SplitByLength(retornoEcf(26), 5)

            If aliquotasICMS.Length <> aliquotasISS.Length Then
                Return "[ERRO] Não foi possível obter o valor dos impostos na Redução Z."
            End If

            For indexAliquota = 0 To aliquotasISS.Length - 1
                'Verifica se o formato da alíquota é o esperado
                If aliquotasISS(indexAliquota).Length <> 5 Then
                    Return "[ERRO] A impressora retornou a alíquota em um formato inválido."
                End If
                ' For example, entry "11800" paired with total "00000000012345" adds "1800:12345|"
                ' to the ICMS group and 123.45 to its total. Type "1" feeds ICMS, type "2" feeds
                ' ISS, and any other type is left out of both.
                vlaliquotaICMS = aliquotasISS(indexAliquota).Substring(1, 4)
                vliss = Decimal.Parse(aliquotasICMS(indexAliquota)) / 100
                vlicms = FormatNumber(vliss, 2).Replace(".", "").Replace(",", "")
                If aliquotasISS(indexAliquota).Substring(0, 1).Equals("1") Then
                    valorTotalIcms += vliss
                    icms += String.Format("{0}:{1}|", vlaliquotaICMS, vlicms)
                ElseIf aliquotasISS(indexAliquota).Substring(0, 1).Equals("2") Then
                    valorTotalIss += vliss
                    iss += String.Format("{0}:{1}|", vlaliquotaICMS, vlicms)
                End If
            Next

            icms += "I:" & baseIcmsI1 & "|" & "F:" & baseIcmsF1 & "|" & "N:" & baseIcmsN1
            iss += "I:" & baseIssI1 & "|" & "F:" & baseIssF1 & "|" & "N:" & baseIssN1

            valorTotalIcms += valorBaseIcmsF1 + valorBaseIcmsI1 + valorBaseIcmsN1
            valorTotalIss += valorBaseIssF1 + valorBaseIssI1 + valorBaseIssN1

            totalIcms = FormatNumber(valorTotalIcms, 2).Replace(".", "").Replace(",", "")
            totalIssqn = FormatNumber(valorTotalIss, 2).Replace(".", "").Replace(",", "")

            Return dataImpressao & ";" & dataMovimento & ";" & numeroEcf & ";" & NumeroSerieEcf & ";" & cro & ";" & crz & ";" & cooInicial & ";" & cooFinal & ";" & gt & ";" & vendaBrutaDiaria & _
                   ";" & cancelamentoIcms & ";" & descontoIcms & ";" & totalIssqn & ";" & cancelamentoIss & ";" & descontoIss & ";" & totalIcms & ";" & acrescimoIcms & ";" & acrescimoIss & ";" & icms & ";" & iss

        End Function

        Public Function Fendatra_CupomFiscalAberto() As Integer Implements IImpressora.Fendatra_CupomFiscalAberto
            Dim ok As Boolean
            Dim flags As StringBuilder
            Dim count As Integer
            Dim arg As Integer

            flags = New StringBuilder(2)

            count = 0
            ' Tries the status read up to five times and waits 100 ms after each failure. A
            ' positive count returns SUCESSO, zero returns FRACASSO, and five failed reads return
            ' 2, which Fendatra_VerificaImpressoraLigada treats as printer off.
            Do
                count = count + 1
                ok = Proxy.rCFVerificarStatus_ECF_Daruma(flags, arg)

                If Not ok Then
                    Thread.Sleep(100)
                End If

            Loop While count < 5 And Not ok

            If ok Then
                If arg > 0 Then
                    Return SUCESSO
                Else
                    Return FRACASSO
                End If
            Else
                Return 2
            End If
        End Function

        Public Function Fendatra_DataHora() As String Implements IImpressora.Fendatra_DataHora
            Dim buffer1 As StringBuilder
            Dim buffer2 As StringBuilder
            Dim sData, sHora As String

            buffer1 = New StringBuilder(8)
            buffer2 = New StringBuilder(6)
            If Proxy.rDataHoraImpressora_ECF_Daruma(buffer1, buffer2) Then
                sData = buffer1.ToString()
                sHora = buffer2.ToString()

                ' Keeps the first four and the last two of the eight date characters, then adds
                ' "###" and the six-character time. For example "12345678" and "901234" give
                ' "123478###901234". A date shorter than eight characters throws.
                Return sData.Substring(0, 4) & sData.Substring(6, 2) & "###" & sHora
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' SUCESSO here means the printer reports that it is out of paper. Fendatra_PoucoPapel uses
        ''' the same convention for low paper.
        ''' </summary>
        Public Function Fendatra_FimDePapel() As Integer Implements IImpressora.Fendatra_FimDePapel
            If Proxy.SemPapel Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        Public Function Fendatra_PoucoPapel() As Integer Implements IImpressora.Fendatra_PoucoPapel
            If Proxy.PoucoPapel Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        ''' <summary>
        ''' Status item 5: a value of 1 gives SUCESSO, any other value gives FRACASSO, and a failed
        ''' query gives 2.
        ''' </summary>
        Public Function Fendatra_ImpressoraBloqueada() As Integer Implements IImpressora.Fendatra_ImpressoraBloqueada
            Dim status As Integer
            If Proxy.rConsultaStatusImpressoraInt_ECF_Daruma(5, status) Then
                If status = 1 Then
                    Return SUCESSO
                Else
                    Return FRACASSO
                End If
            Else
                Return 2
            End If
        End Function

        Public Function Fendatra_LeituraXPendente() As Integer Implements IImpressora.Fendatra_LeituraXPendente
            Return FRACASSO
        End Function

        Public Function Fendatra_NumeroCupomFiscal() As String Implements IImpressora.Fendatra_NumeroCupomFiscal
            Return ObtemInformacaoEcf(DarumaInfo.Coo)
        End Function

        Public Function Fendatra_NumeroECF() As String Implements IImpressora.Fendatra_NumeroECF
            Return ObtemInformacaoEcf(DarumaInfo.Ecf)
        End Function

        ''' <summary>
        ''' Returns "" when the read fails. Fendatra_AtoCotepe1704 retries on that, and
        ''' Fendatra_DadosUltimaReducao stops with an error.
        ''' </summary>
        Public Function Fendatra_NumeroSerieImpressora() As String Implements IImpressora.Fendatra_NumeroSerieImpressora
            Return ObtemInformacaoEcf(DarumaInfo.NumeroFabricacaoEcf)
        End Function

        ''' <summary>
        ''' Status item 6: a value of 1 gives SUCESSO. A failed query also gives FRACASSO here,
        ''' unlike Fendatra_ImpressoraBloqueada.
        ''' </summary>
        Public Function Fendatra_ReducaoZPendente() As Integer Implements IImpressora.Fendatra_ReducaoZPendente
            Dim status As Integer
            If Proxy.rConsultaStatusImpressoraInt_ECF_Daruma(6, status) Then
                If status = 1 Then
                    Return SUCESSO
                End If
            End If
            Return FRACASSO
        End Function

        ''' <summary>
        ''' Returns the CRO counter as a raw string. Fendatra_ObterContador reuses it for "CRO".
        ''' </summary>
        Public Function Fendatra_Reinicio() As String Implements IImpressora.Fendatra_Reinicio
            Return ObtemInformacaoEcf(DarumaInfo.Cro)
        End Function

        Public Function Fendatra_SubTotal() As String Implements IImpressora.Fendatra_SubTotal
            Dim subtotal As String
            Dim subtotalDouble As Double

            subtotal = ObtemInformacaoEcf(DarumaInfo.Subtotal)

            If Not String.IsNullOrEmpty(subtotal) Then
                If Double.TryParse(subtotal, subtotalDouble) Then
                    ' An empty or non-numeric answer falls through and returns "".
                    subtotalDouble = subtotalDouble / 100
                    ' The printer gives cents. Example: "123456" → 1234.56 → "1.234,56" → returned
                    ' as "1234.56", with a dot decimal and no grouping. Fendatra_VendaBruta keeps
                    ' the comma instead. Both assume a culture that groups with "." and separates
                    ' decimals with ",".
                    Return FormatNumber(subtotalDouble, 2).Replace(".", "").Replace(",", ".")
                End If
            End If
            Return ""
        End Function

        ''' <summary>
        ''' The grand total is returned exactly as the printer gives it, without the scaling applied
        ''' by Fendatra_SubTotal and Fendatra_VendaBruta.
        ''' </summary>
        Public Function Fendatra_GrandeTotal() As String Implements IImpressora.Fendatra_GrandeTotal
            Dim gt = ObtemInformacaoEcf(DarumaInfo.Gt)
            Return gt
        End Function

        ''' <summary>
        ''' Counter names must match exactly and in upper case. Any other name throws
        ''' ArgumentException.
        ''' </summary>
        Public Function Fendatra_ObterContador(contador As String) As String Implements IImpressora.Fendatra_ObterContador
            Select Case contador
                Case "COO"
                    Return Fendatra_NumeroCupomFiscal()
                Case "CRZ"
                    Return ObtemInformacaoEcf(DarumaInfo.Crz)
                Case "CRO"
                    Return Fendatra_Reinicio()
                Case "GNF"
                    Return ObtemInformacaoEcf(DarumaInfo.Gnf)
                Case "CDC"
                    Return ObtemInformacaoEcf(DarumaInfo.Cdc)
                Case "NFC"
                    Return ObtemInformacaoEcf(DarumaInfo.Nfc)
                Case "GRG"
                    Return ObtemInformacaoEcf(DarumaInfo.Grg)
                Case "CCF"
                    Return ObtemInformacaoEcf(DarumaInfo.Ccf)
                Case Else
                    Throw New ArgumentException("O contador especificado não é válido.")
            End Select
        End Function

        ''' <summary>
        ''' Example: "123456" becomes 1234.56, then "1.234,56", then "1234,56". An unreadable or
        ''' non-numeric answer returns "".
        ''' </summary>
        Public Function Fendatra_VendaBruta() As String Implements IImpressora.Fendatra_VendaBruta
            Dim vendaBruta As StringBuilder
            Dim vendaBrutaDecimal As Double
            Dim vendaBrutaString As String

            vendaBruta = New StringBuilder(18)

            If Proxy.rRetornarVendaBruta_ECF_Daruma(vendaBruta) Then

                vendaBrutaString = vendaBruta.ToString

                If Double.TryParse(vendaBrutaString, vendaBrutaDecimal) Then
                    vendaBrutaDecimal = vendaBrutaDecimal / 100
                    Return FormatNumber(vendaBrutaDecimal, 2).Replace(".", "")
                End If
            End If

            Return ""
        End Function

        ''' <summary>
        ''' Reads ArredondarTruncar from the framework's ECF settings and falls back to "T" when the
        ''' key cannot be read.
        ''' </summary>
        Public Function Fendatra_VerificaTruncamento() As String Implements IImpressora.Fendatra_VerificaTruncamento
            Dim arredondarTruncar As New StringBuilder(100)
            If Proxy.regRetornaValorChave_DarumaFramework("ECF", "ArredondarTruncar", arredondarTruncar) Then
                Return arredondarTruncar.ToString()
            End If
            Return "T"
        End Function

        Public Function Fendatra_ConfigurarHorarioVerao(ativar As Boolean) As Boolean Implements IImpressora.Fendatra_ConfigurarHorarioVerao
            If ativar Then
                Return Proxy.confHabilitarHorarioVerao_ECF_Daruma()
            Else
                Return Proxy.confDesabilitarHorarioVerao_ECF_Daruma()
            End If
        End Function

        ''' <summary>
        ''' The read's own result is not checked. A failed read leaves the buffer empty, which
        ''' compares unequal to "1" and gives False.
        ''' </summary>
        Public Function Fendatra_HorarioVerao() As Boolean Implements IImpressora.Fendatra_HorarioVerao
            Dim horarioVerao = New StringBuilder(1)
            Proxy.rRetornarInformacao_ECF_Daruma(DarumaInfo.HorarioVerao, horarioVerao)
            Return horarioVerao.ToString().Trim() = "1"
        End Function

        Public Function FendatraRecuperarPercentualMemoriaFiscalDisponivel() As Decimal Implements IImpressora.FendatraRecuperarPercentualMemoriaFiscalDisponivel
            Dim percentualMemoriaDisponivel As Decimal = 100
            Dim bufferMemoriaFiscal = New StringBuilder(5)
            Proxy.rRetornarInformacao_ECF_Daruma(DarumaInfo.MemoriaFiscalRestante, bufferMemoriaFiscal)
            ' The printer gives five digits. A comma is inserted after the third, so "10000"
            ' becomes "100,00", which is 100 in a comma-decimal culture. TryParse sets the result
            ' to 0 when parsing fails, replacing the starting value of 100, and Insert throws when
            ' fewer than three characters came back.
            Decimal.TryParse(bufferMemoriaFiscal.ToString().Insert(3, ","), percentualMemoriaDisponivel)
            Return percentualMemoriaDisponivel
        End Function

#Region "CNF"

        ''' <summary>
        ''' Opens the non-fiscal receipt and registers the whole amount under the given totalizer in
        ''' one step. The receipt is only opened if the first call succeeds.
        ''' </summary>
        Private Function CnfAbre(ByVal totalizadorNaoFiscal As String, ByVal valorRecebimento As String) As Boolean
            If Not Proxy.iCNFAbrirPadrao_ECF_Daruma() Then
                Return False
            End If
            Return Proxy.iCNFReceberSemDesc_ECF_Daruma(totalizadorNaoFiscal, valorRecebimento)
        End Function

        ''' <summary>
        ''' Totalises the receipt with a zero "D$" amount, so the total equals the registered
        ''' amount.
        ''' </summary>
        Private Function CnfTotaliza() As Boolean
            Return Proxy.iCNFTotalizarComprovante_ECF_Daruma("D$", "0")
        End Function

        ''' <summary>
        ''' The amount is formatted like CfEfetuaPagamento, so "10.5" becomes "10,50". Unlike the
        ''' fiscal coupon path, there is no operator retry prompt.
        ''' </summary>
        Private Function CnfEfetuaPagamento(ByVal formaPagamento As String, ByVal valor As String) As Boolean
            valor = FormatNumber(valor.Replace(".", ","), 2).Replace(".", "")
            Return Proxy.iCNFEfetuarPagamentoFormatado_ECF_Daruma(formaPagamento, valor)
        End Function

        ''' <summary>
        ''' Both "&lt;BR&gt;" and "&lt;br&gt;" become line breaks, and the text is then cut to 619
        ''' characters.
        ''' </summary>
        Private Function CnfFecha(ByVal TextoLivre As String) As Boolean
            TextoLivre = TextoLivre.Replace("<BR>", vbCrLf).Replace("<br>", vbCrLf)

            If TextoLivre.Length > 619 Then
                TextoLivre = TextoLivre.Substring(0, 619)
            End If
            Return Proxy.iCNFEncerrar_ECF_Daruma(TextoLivre)
        End Function

        Public Function Fendatra_CupomNaoFiscalNaoVinculado(ByVal totalizador As String, ByVal valor As String, ByVal FormaPagamento As String, _
                                                            ByVal IndiceVinculado As String, ByVal TextoLivre As String) As Integer _
                                                            Implements IImpressora.Fendatra_CupomNaoFiscalNaoVinculado
            Dim valorFormas As Double
            Dim aFormas(), aValores(), strValorFormas As String

            valorFormas = 0
            ' The amount registered is the sum of the "###" parts. For example "10.50###5" gives
            ' 15.5, which is sent as "15,50". The forms list needs at least as many parts as the
            ' values list.
            aFormas = Split(FormaPagamento, "###")
            aValores = Split(valor, "###")

            For i As Integer = 0 To aValores.Length - 1
                valorFormas += CDbl(aValores(i).Replace(".", ","))
            Next

            ' Steps run in the order open, totalise, pay each form, close. The first one that
            ' fails returns FRACASSO and the rest are not sent.
            strValorFormas = FormatNumber(valorFormas, 2).Replace(".", "")

            If Not CnfAbre(totalizador, strValorFormas) Then
                Return FRACASSO
            End If
            If Not CnfTotaliza() Then
                Return FRACASSO
            End If

            For i As Integer = 0 To aValores.Length - 1
                If Not CnfEfetuaPagamento(aFormas(i), aValores(i)) Then
                    Return FRACASSO
                End If
            Next

            If Not CnfFecha(TextoLivre) Then
                Return FRACASSO
            End If

            Return SUCESSO
        End Function

#End Region

#Region " CCD "

        Private Function CcdAbre(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal NumeroCupom As String) As Boolean
            ' The value is formatted like the other payment amounts and sent with the payment form
            ' and the number of the coupon being linked.
            ValorForma = FormatNumber(ValorForma.Replace(".", ","), 2).Replace(".", "")
            Return Proxy.iCCDAbrirSimplificado_ECF_Daruma(FormaPagamento, "1", NumeroCupom, ValorForma)
        End Function


        Private Function CcdFecha() As Boolean
            Return Proxy.iCCDFechar_ECF_Daruma()
        End Function


        Public Function Fendatra_CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal Texto As String, ByVal NumeroCupom As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalVinculado
            If Not CcdAbre(FormaPagamento, ValorForma, NumeroCupom) Then
                Return FRACASSO
            End If

            ' The text step's outcome does not affect the result; only opening and closing decide
            ' it.
            CcdImprimeTexto(Texto)

            If Not CcdFecha() Then
                Return FRACASSO
            End If

            Return SUCESSO
        End Function

        Public Function Fendatra_Sangria(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Sangria
            ' "12.5" becomes "12,50" before the withdrawal is sent. Fendatra_Suprimento formats
            ' its amount the same way.
            valor = FormatNumber(valor.Replace(".", ","), 2).Replace(".", "")
            If Proxy.iSangria_ECF_Daruma(valor, "") Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        Public Function Fendatra_Suprimento(ByVal valor As String, ByVal indice As String) As Integer Implements IImpressora.Fendatra_Suprimento
            valor = FormatNumber(valor.Replace(".", ","), 2).Replace(".", "")
            If Proxy.iSuprimento_ECF_Daruma(valor, "") Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

#End Region

        Public Function Fendatra_AbreGaveta() As Integer Implements IImpressora.Fendatra_AbreGaveta
            If Proxy.eAbrirGaveta_ECF_Daruma Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

        ''' <summary>
        ''' Authentication is not offered through this framework. The call only writes a log entry
        ''' and reports FRACASSO.
        ''' </summary>
        Public Function Fendatra_Autenticacao() As Integer Implements IImpressora.Fendatra_Autenticacao
            gravaLog("Fendatra_Autenticacao", "-", "-", "Este método não é suportado no DarumaFramework", gravaLogI, LogType.Information)
            Return FRACASSO
        End Function

        ''' <summary>
        ''' Registers the name as a payment method ("MP") on the printer.
        ''' </summary>
        Public Function Fendatra_CadastraFormaPagamento(FormaPagamento As String) As Integer Implements IImpressora.Fendatra_CadastraFormaPagamento
            If (Proxy.confCadastrar_ECF_Daruma("MP", FormaPagamento, "|")) Then
                Return SUCESSO
            Else
                Return FRACASSO
            End If
        End Function

#End Region

    End Class
End Namespace

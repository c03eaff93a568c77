Namespace ECF.Impressoras
    Partial Friend Class Urano_Logger_II

        ''' <summary>
        ''' Copies the three arguments into fields. No command is sent to the printer here.
        ''' </summary>
        Public Sub New(ByVal blnGravaLog As Boolean, ByVal impressaoPorLinha As Boolean, ByVal nomeAplicativo As String)
            _gravaLog = blnGravaLog
            _impressaoLinha = impressaoPorLinha
            _nomeAplicativo = nomeAplicativo
        End Sub

        ''' <summary>
        ''' Envia o texto ao documento aberto (ImprimeTexto), em linhas de 48 colunas e blocos de
        ''' até BUFFERMAX caracteres.
        ''' </summary>
        Private Function ImprimeTextoDocumento(ByVal Texto As String) As Boolean
            ' A null Texto prints as empty text. The formatted text is cut into chunks of at most
            ' BUFFERMAX characters, and each chunk is sent as one ImprimeTexto command. The first
            ' failed command returns False, and later chunks are not sent.
            For Each bloco As String In FuncoesAuxiliares.SplitByLength(FormataTextoImpressora(If(Texto, String.Empty)), BUFFERMAX)
                If False = Me.ExecutaComando("ImprimeTexto", New Parametro("TextoLivre", bloco, TipoDados.Texto)) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Relatório gerencial: o do PAF-ECF nomeado em TipoRelatorio (código lido por
        ''' DefineRelatorioGerencialPafEcf), senão o de código Totalizador ("0" quando vazio).
        ''' </summary>
        Public Function Fendatra_RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, ByVal TipoRelatorio As String) As Integer Implements IImpressora.Fendatra_RelatorioGerencial
            Dim codigo As String = Totalizador
            Dim nome As String = ImpressoraFiscal.NomeRelatorioGerencial(TipoRelatorio)
            ' Only the identification report and the DAV report look up a code through
            ' DefineRelatorioGerencialPafEcf. The other two PAF-ECF names from
            ' NomeRelatorioGerencial keep Totalizador as the code.
            If nome = "IDENT PAF-ECF" OrElse nome = "IMPRESSAO DAV" Then codigo = DefineRelatorioGerencialPafEcf(nome)
            ' The default here is "0", not "01", because the code goes out as an integer
            ' parameter.
            If String.IsNullOrEmpty(codigo) Then codigo = "0"

            ' The steps run in order: open, print, close. Each step must succeed before the next,
            ' and a failure returns FRACASSO at once, so a failed print leaves the gerencial open.
            If False = Me.ExecutaComando("AbreGerencial", New Parametro("CodGerencial", codigo, TipoDados.Inteiro)) Then Return FRACASSO
            If Not ImprimeTextoDocumento(Texto) Then Return FRACASSO
            If False = Me.ExecutaComando("EncerraDocumento") Then Return FRACASSO
            ' The paper is cut only after the document has closed. SUCESSO is returned whatever
            ' CortaPapel does.
            CortaPapel()
            Return SUCESSO
        End Function

        ''' <summary>
        ''' Comprovante de crédito ou débito (TEF) do cupom NumeroCupom, pago com o meio de
        ''' pagamento FormaPagamento no valor ValorForma (ponto decimal).
        ''' </summary>
        Public Function Fendatra_CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal Texto As String, ByVal NumeroCupom As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalVinculado
            ' ValorForma is given to FormataMonetario as is, with two decimals, without the comma
            ' rewrite the other drivers apply. NumeroCupom goes as the COO in a long parameter,
            ' and FormaPagamento as an indicator code.
            If False = Me.ExecutaComando(
                                    "AbreCreditoDebito",
                                    New Parametro("COO", NumeroCupom, TipoDados.Longo),
                                    New Parametro("CodMeioPagamento", FormaPagamento, TipoDados.Indicador),
                                    New Parametro("Valor", FormataMonetario(ValorForma, 2), TipoDados.Monetario)
                                ) Then
                Return FRACASSO
            End If
            ' Same order as in the gerencial: text, close, cut. Each failure returns FRACASSO.
            If Not ImprimeTextoDocumento(Texto) Then Return FRACASSO
            If False = Me.ExecutaComando("EncerraDocumento") Then Return FRACASSO
            CortaPapel()
            Return SUCESSO
        End Function

        ''' <summary>
        ''' Comprovante não fiscal do totalizador (código) com a soma dos valores "###", pago com
        ''' as formas "###" pareadas aos valores. Sangria e Suprimento chegam aqui.
        ''' </summary>
        Public Function Fendatra_CupomNaoFiscalNaoVinculado(ByVal totalizador As String, ByVal valor As String, ByVal FormaPagamento As String, ByVal IndiceVinculado As String, ByVal TextoLivre As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalNaoVinculado
            ' Forms and values are parallel "###" lists. The total is the sum of all values, each
            ' read with its dot turned into a comma, so under pt-BR "10.00###5.00" sums to 15.
            Dim formas() As String = Split(FormaPagamento, "###")
            Dim valores() As String = Split(valor, "###")
            Dim total As Double = 0
            For Each v As String In valores
                total += CDbl(v.Replace(".", ","))
            Next

            ' A single non-fiscal item is registered for the whole total before any payment is
            ' made.
            If False = Me.ExecutaComando(
                                    "EmiteItemNaoFiscal",
                                    New Parametro("CodNaoFiscal", totalizador, TipoDados.Inteiro),
                                    New Parametro("Valor", FormataMonetario(CStr(total), 2), TipoDados.Monetario)
                                ) Then
                Return FRACASSO
            End If
            ' One payment is made per form: form i pays value i, and forms beyond the end of the
            ' value list reuse the last value. For example, forms "1###2###3" with values "10###5"
            ' pay 10, 5 and 5.
            For i As Integer = 0 To formas.Length - 1
                If False = Me.ExecutaComando(
                                        "PagaCupom",
                                        New Parametro("CodMeioPagamento", formas(i), TipoDados.Indicador),
                                        New Parametro("Valor", FormataMonetario(valores(Math.Min(i, valores.Length - 1)), 2), TipoDados.Monetario)
                                    ) Then
                    Return FRACASSO
                End If
            Next
            ' A null TextoLivre becomes empty. Each "<BR>" in it turns into a CRLF in the
            ' promotional text that closes the coupon.
            If False = Me.ExecutaComando("EncerraDocumento", New Parametro("TextoPromocional", If(TextoLivre, "").Replace("<BR>", vbCrLf), TipoDados.Texto)) Then Return FRACASSO
            CortaPapel()
            Return SUCESSO
        End Function

    End Class
End Namespace

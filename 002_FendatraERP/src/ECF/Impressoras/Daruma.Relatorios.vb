Namespace ECF.Impressoras
    Partial Friend Class Daruma

        ''' <summary>
        ''' Copies the logging flag and the line-printing flag into fields. No printer call is made
        ''' here.
        ''' </summary>
        Public Sub New(ByVal blnGravaLog As Boolean, ByVal impressaoPorLinha As Boolean, ByVal nomeAplicativo As String)
            _gravaLog = blnGravaLog
            _impressaoLinha = impressaoPorLinha
        End Sub

        ''' <summary>
        ''' Imprime o texto num relatório gerencial: o do PAF-ECF nomeado em TipoRelatorio (MFD)
        ''' ou o relatório padrão.
        ''' </summary>
        Public Function Fendatra_RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, ByVal TipoRelatorio As String) As Integer Implements IImpressora.Fendatra_RelatorioGerencial
            Dim iRetorno As Integer
            ' Only TipoRelatorio decides which report opens. Totalizador is not read by this
            ' method, because the open calls below take either a name or nothing.
            Dim nome As String = ImpressoraFiscal.NomeRelatorioGerencial(TipoRelatorio)

            ' The named MFD call is used only when a PAF-ECF name exists and the model is thermal.
            ' A named request on another model, or an unknown TipoRelatorio, opens the default
            ' report instead.
            If nome <> String.Empty AndAlso ImpressoraTermica() Then
                iRetorno = Daruma_FIMFD_AbreRelatorioGerencial(nome)
                gravaLog("Daruma_FIMFD_AbreRelatorioGerencial", "[" & nome & "]", iRetorno.ToString, "Abrindo relatório gerencial;", gravaLogI, LogType.Information)
            Else
                iRetorno = Daruma_FI_AbreRelatorioGerencial()
                gravaLog("Daruma_FI_AbreRelatorioGerencial", "-", iRetorno.ToString, "Abrindo relatório gerencial;", gravaLogI, LogType.Information)
            End If
            ' Success here is 0 from Fendatra_TrataRetorno. Any other value is returned to the
            ' caller unchanged, and nothing is printed.
            iRetorno = Fendatra_TrataRetorno(iRetorno)
            If iRetorno <> 0 Then Return iRetorno

            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                ' Each line is passed with its CRLF to the base-class splitter. The code checked
                ' is the one from the line's last printed segment, and a failure returns with the
                ' report left open.
                iRetorno = ImprimirNoRelatorioGerencial(linha & vbCrLf)
                gravaLog("Daruma_FI_RelatorioGerencial", "[" & linha & "]", iRetorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                iRetorno = Fendatra_TrataRetorno(iRetorno)
                If iRetorno <> 0 Then Return iRetorno
            Next

            ' Closing happens only once all lines have printed. The close result becomes the
            ' method's result.
            iRetorno = Daruma_FI_FechaRelatorioGerencial()
            gravaLog("Daruma_FI_FechaRelatorioGerencial", "-", iRetorno.ToString, "Fechando relatório gerencial;", gravaLogI, LogType.Information)
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        ''' <summary>
        ''' Comprovante de crédito ou débito (TEF) vinculado ao cupom NumeroCupom e pago com
        ''' FormaPagamento no valor ValorForma ("10.5" é enviado "10,50").
        ''' </summary>
        Public Function Fendatra_CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal Texto As String, ByVal NumeroCupom As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalVinculado
            Dim iRetorno As Integer

            ' Under pt-BR a value with no decimals, such as "7", is sent as "7,00", and "1234.5"
            ' as "1234,50".
            ValorForma = FormatNumber(ValorForma.Replace(".", ","), 2).Replace(".", "")
            iRetorno = Daruma_FI_AbreComprovanteNaoFiscalVinculado(FormaPagamento, ValorForma, NumeroCupom)
            gravaLog("Daruma_FI_AbreComprovanteNaoFiscalVinculado", "[" & FormaPagamento & "], [" & ValorForma & "], [" & NumeroCupom & "]", iRetorno.ToString, "Abrindo comprovante vinculado;", gravaLogI, LogType.Information)
            iRetorno = Fendatra_TrataRetorno(iRetorno)
            If iRetorno <> 0 Then Return iRetorno

            ' Lines are sent one per call with CRLF appended. The first nonzero result stops the
            ' loop before the comprovante is closed.
            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                iRetorno = Daruma_FI_UsaComprovanteNaoFiscalVinculado(linha & vbCrLf)
                gravaLog("Daruma_FI_UsaComprovanteNaoFiscalVinculado", "[" & linha & "]", iRetorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                iRetorno = Fendatra_TrataRetorno(iRetorno)
                If iRetorno <> 0 Then Return iRetorno
            Next

            iRetorno = Daruma_FI_FechaComprovanteNaoFiscalVinculado()
            gravaLog("Daruma_FI_FechaComprovanteNaoFiscalVinculado", "-", iRetorno.ToString, "Fechando comprovante vinculado;", gravaLogI, LogType.Information)
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

    End Class
End Namespace

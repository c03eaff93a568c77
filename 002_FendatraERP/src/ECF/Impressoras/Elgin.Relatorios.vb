Namespace ECF.Impressoras
    Partial Friend Class Elgin

        ''' <summary>
        ''' Keeps the logging flag and the line-printing flag. This model's constructor takes no
        ''' application name.
        ''' </summary>
        Public Sub New(ByVal blnGravaLog As Boolean, ByVal impressaoPorLinha As Boolean)
            _gravaLog = blnGravaLog
            _impressaoLinha = impressaoPorLinha
        End Sub

        ''' <summary>
        ''' Imprime o texto no relatório gerencial de índice Totalizador ("01" quando vazio).
        ''' </summary>
        Public Function Fendatra_RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, ByVal TipoRelatorio As String) As Integer Implements IImpressora.Fendatra_RelatorioGerencial
            Dim iRetorno As Integer
            Dim indice As String = Totalizador
            ' Only Totalizador picks the report here; TipoRelatorio is not consulted. strZero pads
            ' to two digits, so "2" opens report "02".
            If String.IsNullOrEmpty(indice) Then indice = "01"
            indice = strZero(indice, 2)

            iRetorno = Elgin_AbreRelatorioGerencialMFD(indice)
            gravaLog("Elgin_AbreRelatorioGerencialMFD", "[" & indice & "]", iRetorno.ToString, "Abrindo relatório gerencial;", gravaLogI, LogType.Information)
            ' A 0 from Fendatra_TrataRetorno means the report opened. Any other value returns at
            ' once, before any line is printed.
            iRetorno = Fendatra_TrataRetorno(iRetorno)
            If iRetorno <> 0 Then Return iRetorno

            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                ' Each line goes with its CRLF to the base-class splitter, which handles the <cb>
                ' barcode markers. A failing line returns with the report still open, so the close
                ' below runs only after every line has succeeded.
                iRetorno = ImprimirNoRelatorioGerencial(linha & vbCrLf)
                gravaLog("Elgin_RelatorioGerencial", "[" & linha & "]", iRetorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                iRetorno = Fendatra_TrataRetorno(iRetorno)
                If iRetorno <> 0 Then Return iRetorno
            Next

            iRetorno = Elgin_FechaRelatorioGerencial()
            gravaLog("Elgin_FechaRelatorioGerencial", "-", iRetorno.ToString, "Fechando relatório gerencial;", gravaLogI, LogType.Information)
            ' The close result, passed through Fendatra_TrataRetorno, is what the caller receives.
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        ''' <summary>
        ''' Comprovante de crédito ou débito (TEF) vinculado ao cupom NumeroCupom e pago com
        ''' FormaPagamento no valor ValorForma ("10.5" é enviado "10,50").
        ''' </summary>
        Public Function Fendatra_CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal Texto As String, ByVal NumeroCupom As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalVinculado
            Dim iRetorno As Integer

            ' Under pt-BR, "1234.5" becomes "1234,50": FormatNumber adds a thousands dot, and the
            ' last Replace strips it.
            ValorForma = FormatNumber(ValorForma.Replace(".", ","), 2).Replace(".", "")
            iRetorno = Elgin_AbreComprovanteNaoFiscalVinculado(FormaPagamento, ValorForma, NumeroCupom)
            gravaLog("Elgin_AbreComprovanteNaoFiscalVinculado", "[" & FormaPagamento & "], [" & ValorForma & "], [" & NumeroCupom & "]", iRetorno.ToString, "Abrindo comprovante vinculado;", gravaLogI, LogType.Information)
            iRetorno = Fendatra_TrataRetorno(iRetorno)
            If iRetorno <> 0 Then Return iRetorno

            ' One DLL call is made per line, with CRLF appended. The first nonzero result ends the
            ' method before the close call.
            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                iRetorno = Elgin_UsaComprovanteNaoFiscalVinculado(linha & vbCrLf)
                gravaLog("Elgin_UsaComprovanteNaoFiscalVinculado", "[" & linha & "]", iRetorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                iRetorno = Fendatra_TrataRetorno(iRetorno)
                If iRetorno <> 0 Then Return iRetorno
            Next

            iRetorno = Elgin_FechaComprovanteNaoFiscalVinculado()
            gravaLog("Elgin_FechaComprovanteNaoFiscalVinculado", "-", iRetorno.ToString, "Fechando comprovante vinculado;", gravaLogI, LogType.Information)
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

    End Class
End Namespace

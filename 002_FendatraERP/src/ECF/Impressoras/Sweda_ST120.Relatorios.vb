Imports System.Text

Namespace ECF.Impressoras
    Partial Friend Class Sweda_ST120

        ''' <summary>
        ''' Copies the logging flag, the line-printing flag and the application name. Nothing is
        ''' sent to the printer here.
        ''' </summary>
        Public Sub New(ByVal blnGravaLog As Boolean, ByVal impressaoPorLinha As Boolean, ByVal nomeAplicativo As String)
            _gravaLog = blnGravaLog
            _impressaoLinha = impressaoPorLinha
            _nomeAplicativo = nomeAplicativo
        End Sub

        ''' <summary>
        ''' Imprime o texto num relatório gerencial: o do PAF-ECF nomeado em TipoRelatorio
        ''' (programado por CadastraRelatoriosGerenciaisPaf; o índice é a posição do nome na lista
        ''' da impressora), senão o de índice Totalizador ("01" quando vazio).
        ''' </summary>
        Public Function Fendatra_RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, ByVal TipoRelatorio As String) As Integer Implements IImpressora.Fendatra_RelatorioGerencial
            Dim iRetorno As Integer
            Dim indice As String = Totalizador
            Dim nome As String = ImpressoraFiscal.NomeRelatorioGerencial(TipoRelatorio)

            If nome <> String.Empty Then
                ' The programmed report list is read only when a PAF-ECF name is requested. The
                ' buffer holds up to BUFFERMAX characters. Any reply other than 1 leaves
                ' Totalizador as the index.
                Dim buf As New StringBuilder(BUFFERMAX)
                If ECF_VerificaRelatorioGerencialProgMFD(buf) = 1 Then
                    ' The reply is split on commas, and each entry is searched for the name as a
                    ' substring. The index is the entry's 1-based position. Because the loop never
                    ' breaks, the last matching entry wins. For example, "A,IDENT PAF-ECF,B" gives
                    ' "2", which is padded below to "02".
                    Dim relatorios() As String = buf.ToString().Split(","c)
                    For i As Integer = 0 To relatorios.Length - 1
                        If relatorios(i).IndexOf(nome) >= 0 Then indice = CStr(i + 1)
                    Next
                End If
            End If
            ' When Totalizador is empty and no name was matched, the index falls back to "01".
            If String.IsNullOrEmpty(indice) Then indice = "01"
            indice = strZero(indice, 2)

            iRetorno = ECF_AbreRelatorioGerencialMFD(indice)
            gravaLog("ECF_AbreRelatorioGerencialMFD", "[" & indice & "]", iRetorno.ToString, "Abrindo relatório gerencial;", gravaLogI, LogType.Information)
            ' A 0 means success. Any other value is returned before anything is printed.
            iRetorno = Fendatra_TrataRetorno(iRetorno)
            If iRetorno <> 0 Then Return iRetorno

            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                ' Each line, with CRLF, goes through the base-class splitter. A failure returns
                ' with the report still open.
                iRetorno = ImprimirNoRelatorioGerencial(linha & vbCrLf)
                gravaLog("ECF_RelatorioGerencial", "[" & linha & "]", iRetorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                iRetorno = Fendatra_TrataRetorno(iRetorno)
                If iRetorno <> 0 Then Return iRetorno
            Next

            iRetorno = ECF_FechaRelatorioGerencial()
            gravaLog("ECF_FechaRelatorioGerencial", "-", iRetorno.ToString, "Fechando relatório gerencial;", gravaLogI, LogType.Information)
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

        ''' <summary>
        ''' Comprovante de crédito ou débito (TEF) vinculado ao cupom NumeroCupom e pago com
        ''' FormaPagamento no valor ValorForma ("10.5" é enviado "10,50").
        ''' </summary>
        Public Function Fendatra_CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal Texto As String, ByVal NumeroCupom As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalVinculado
            Dim iRetorno As Integer

            ' Under pt-BR, "7" becomes "7,00" and "1234.5" becomes "1234,50", because the
            ' thousands dot is stripped.
            ValorForma = FormatNumber(ValorForma.Replace(".", ","), 2).Replace(".", "")
            iRetorno = ECF_AbreComprovanteNaoFiscalVinculado(FormaPagamento, ValorForma, NumeroCupom)
            gravaLog("ECF_AbreComprovanteNaoFiscalVinculado", "[" & FormaPagamento & "], [" & ValorForma & "], [" & NumeroCupom & "]", iRetorno.ToString, "Abrindo comprovante vinculado;", gravaLogI, LogType.Information)
            iRetorno = Fendatra_TrataRetorno(iRetorno)
            If iRetorno <> 0 Then Return iRetorno

            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                ' Each line is sent with CRLF in its own call. The first nonzero result ends the
                ' method before the comprovante is closed.
                Dim textoLinha As String = linha & vbCrLf
                iRetorno = ECF_UsaComprovanteNaoFiscalVinculado(textoLinha)
                gravaLog("ECF_UsaComprovanteNaoFiscalVinculado", "[" & linha & "]", iRetorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                iRetorno = Fendatra_TrataRetorno(iRetorno)
                If iRetorno <> 0 Then Return iRetorno
            Next

            iRetorno = ECF_FechaComprovanteNaoFiscalVinculado()
            gravaLog("ECF_FechaComprovanteNaoFiscalVinculado", "-", iRetorno.ToString, "Fechando comprovante vinculado;", gravaLogI, LogType.Information)
            Return Fendatra_TrataRetorno(iRetorno)
        End Function

    End Class
End Namespace

Imports Fendatra.ERP.ECF.Impressoras.Proxy

Namespace ECF.Impressoras
    Partial Class DarumaMfd

        Public Sub New(ByVal blnGravaLog As Boolean, ByVal impressaoPorLinha As Boolean, ByVal nomeAplicativo As String)
            _gravaLog = blnGravaLog
            _impressaoLinha = impressaoPorLinha
        End Sub

        ''' <summary>
        ''' Imprime o texto do comprovante de crédito ou débito aberto, uma linha por chamada.
        ''' </summary>
        Private Function CcdImprimeTexto(ByVal Texto As String) As Boolean
            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                If Not Proxy.iCCDImprimirTexto_ECF_Daruma(linha & vbCrLf) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Imprime o texto num relatório gerencial: o do PAF-ECF nomeado em TipoRelatorio ou o
        ''' relatório padrão (o DarumaFramework abre relatórios pelo nome, não pelo índice).
        ''' </summary>
        Public Function Fendatra_RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, ByVal TipoRelatorio As String) As Integer Implements IImpressora.Fendatra_RelatorioGerencial
            Dim nome As String = ImpressoraFiscal.NomeRelatorioGerencial(TipoRelatorio)

            If nome = String.Empty Then
                If Not Proxy.iRGAbrirPadrao_ECF_Daruma() Then Return FRACASSO
            ElseIf Not Proxy.iRGAbrir_ECF_Daruma(nome) Then
                Return FRACASSO
            End If

            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                If Not Proxy.iRGImprimirTexto_ECF_Daruma(linha & vbCrLf) Then Return FRACASSO
            Next

            If Not Proxy.iRGFechar_ECF_Daruma() Then Return FRACASSO
            Return SUCESSO
        End Function

    End Class
End Namespace

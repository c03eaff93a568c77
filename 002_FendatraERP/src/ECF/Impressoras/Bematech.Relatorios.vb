Namespace ECF.Impressoras
    Partial Friend Class Bematech

        ''' <summary>
        ''' Only copies the three arguments into fields. No DLL call is made while the driver is
        ''' being constructed.
        ''' </summary>
        Public Sub New(ByVal blnGravaLog As Boolean, ByVal impressaoPorLinha As Boolean, ByVal nomeAplicativo As String)
            _gravaLog = blnGravaLog
            _impressaoLinha = impressaoPorLinha
            _nomeAplicativo = nomeAplicativo
            ' -1: o modelo ainda não foi consultado; ImpressoraTermica pergunta à impressora.
            _impressoraTermica = -1
        End Sub

        ''' <summary>
        ''' Imprime o texto num relatório gerencial. Nas térmicas (MFD) o relatório é aberto pelo
        ''' índice do Totalizador, ou pelo do relatório do PAF-ECF nomeado em TipoRelatorio
        ''' (nomeado antes, se ainda não existir); nas matriciais RelatorioGerencial o abre.
        ''' </summary>
        Public Function Fendatra_RelatorioGerencial(ByVal Texto As String, ByVal Totalizador As String, ByVal TipoRelatorio As String) As Integer Implements IImpressora.Fendatra_RelatorioGerencial
            Dim iRetorno As Integer

            ' On thermal (MFD) models the report is opened here by index. On other models this
            ' block is skipped, and the lines go straight to the print loop.
            If ImpressoraTermica() Then
                Dim indice As String = Totalizador
                ' An empty name, from an unknown or missing TipoRelatorio, keeps Totalizador as
                ' the index. A known name is registered first, and then its index is read back
                ' from the "index;…" reply of novoIndiceRelatorio. For example, "03;x" gives "03".
                ' A reply that does not split into exactly two parts leaves Totalizador in place.
                Dim nome As String = ImpressoraFiscal.NomeRelatorioGerencial(TipoRelatorio)
                If nome <> String.Empty Then
                    NomeiaTotalizadorRelatorioGerencial(nome)
                    Dim arrIndice() As String = Split(novoIndiceRelatorio(nome), ";")
                    If arrIndice.Length = 2 Then indice = arrIndice(0)
                End If
                ' An empty index falls back to "01". strZero then left-pads it to two digits, so
                ' "1" becomes "01", while a longer value such as "123" is kept whole.
                If String.IsNullOrEmpty(indice) Then indice = "01"
                indice = strZero(indice, 2)

                iRetorno = Bematech_FI_AbreRelatorioGerencialMFD(indice)
                gravaLog("Bematech_FI_AbreRelatorioGerencialMFD", "[" & indice & "]", iRetorno.ToString, "Abrindo relatório gerencial;", gravaLogI, LogType.Information)
                ' Here success is the value 1 from VerificaRetorno. Any other value is handed to
                ' Fendatra_TrataRetorno and returned before anything is printed.
                iRetorno = VerificaRetorno(iRetorno)
                If iRetorno <> 1 Then Return Fendatra_TrataRetorno(iRetorno)
            End If

            ' Lines go to ImprimirNoRelatorioGerencial with no CRLF added. The code checked is the
            ' one from the line's last printed segment. The first failing line ends the method
            ' with the report still open.
            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                iRetorno = ImprimirNoRelatorioGerencial(linha)
                gravaLog("Bematech_FI_RelatorioGerencial", "[" & linha & "]", iRetorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
                If iRetorno <> 1 Then Return Fendatra_TrataRetorno(iRetorno)
            Next

            ' Reached only when every line has printed. The close result passes through the same
            ' VerificaRetorno and Fendatra_TrataRetorno steps.
            iRetorno = Bematech_FI_FechaRelatorioGerencial()
            gravaLog("Bematech_FI_FechaRelatorioGerencial", "-", iRetorno.ToString, "Fechando relatório gerencial;", gravaLogI, LogType.Information)
            Return Fendatra_TrataRetorno(VerificaRetorno(iRetorno))
        End Function

        ''' <summary>
        ''' Comprovante de crédito ou débito (TEF) vinculado ao cupom NumeroCupom e pago com
        ''' FormaPagamento no valor ValorForma ("10.5" é enviado "10,50").
        ''' </summary>
        Public Function Fendatra_CupomNaoFiscalVinculado(ByVal FormaPagamento As String, ByVal ValorForma As String, ByVal Texto As String, ByVal NumeroCupom As String) As Integer Implements IImpressora.Fendatra_CupomNaoFiscalVinculado
            Dim iRetorno As Integer

            ' Under a pt-BR culture, "1234.5" becomes "1234,5", FormatNumber gives "1.234,50", and
            ' removing the dot leaves "1234,50" for the DLL.
            ValorForma = FormatNumber(ValorForma.Replace(".", ","), 2).Replace(".", "")
            iRetorno = Bematech_FI_AbreComprovanteNaoFiscalVinculado(FormaPagamento, ValorForma, NumeroCupom)
            gravaLog("Bematech_FI_AbreComprovanteNaoFiscalVinculado", "[" & FormaPagamento & "], [" & ValorForma & "], [" & NumeroCupom & "]", iRetorno.ToString, "Abrindo comprovante vinculado;", gravaLogI, LogType.Information)
            iRetorno = VerificaRetorno(iRetorno)
            If iRetorno <> 1 Then Return Fendatra_TrataRetorno(iRetorno)

            ' Each line is sent in its own call with CRLF appended. The first failure returns
            ' before the comprovante is closed.
            For Each linha As String In ImpressoraFiscal.LinhasDoTexto(Texto)
                iRetorno = Bematech_FI_UsaComprovanteNaoFiscalVinculado(linha & vbCrLf)
                gravaLog("Bematech_FI_UsaComprovanteNaoFiscalVinculado", "[" & linha & "]", iRetorno.ToString, "Imprimindo uma linha de texto;", gravaLogI, LogType.Information)
                iRetorno = VerificaRetorno(iRetorno)
                If iRetorno <> 1 Then Return Fendatra_TrataRetorno(iRetorno)
            Next

            iRetorno = Bematech_FI_FechaComprovanteNaoFiscalVinculado()
            gravaLog("Bematech_FI_FechaComprovanteNaoFiscalVinculado", "-", iRetorno.ToString, "Fechando comprovante vinculado;", gravaLogI, LogType.Information)
            Return Fendatra_TrataRetorno(VerificaRetorno(iRetorno))
        End Function

    End Class
End Namespace

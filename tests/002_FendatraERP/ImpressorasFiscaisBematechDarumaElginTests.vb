Imports System.IO
Imports Fendatra.ERP.ECF

''' <summary>
''' Jobs of the fiscal facade ECF.ImpressorasFiscais on models "2" Bematech, "3" Daruma, "6" Elgin and
''' "10" DarumaMfd, run on the stand-ins of BEMAFI32.DLL, Daruma32.dll, Elgin.dll and DarumaFrameWork.dll
''' (stubs/). Each printer keeps its memory for the whole run; what it prints is read from its journal.
''' </summary>
Public Class ImpressorasFiscaisBematechDarumaElginTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test reads a fresh journal folder through
    ''' Impresso.
    ''' </summary>
    Private ReadOnly _journal As String = Journal.NovaPasta()

    Public Sub New()
        ' Runs before every test, because xUnit calls the constructor for each instance.
        Fiscal.CriaPastas()
    End Sub

    Private Function Impresso(dispositivo As String) As String
        ' Returns the whole text the named device recorded in this test's journal folder.
        Return Journal.Texto(_journal, dispositivo)
    End Function

    Private Shared Function Numero(texto As String) As Decimal
        ' SubTotal answers with a point as decimal separator, so parsing with the invariant
        ' culture turns "21.00" into 21 under any machine culture.
        Return Decimal.Parse(texto, Globalization.CultureInfo.InvariantCulture)
    End Function

    <Theory>
    <InlineData("2", "Bematech")>
    <InlineData("3", "Daruma")>
    <InlineData("6", "Elgin")>
    <InlineData("10", "Daruma")>
    Public Sub Cupom_VendeCancelaItemEFechaComPagamentos(modelo As String, dispositivo As String)
        Dim f = Abre(modelo)
        ' Counters are read before the sale and expectations are kept relative, because the
        ' printer's memory carries over from earlier tests.
        Dim coo = CInt(f.ObterContador("COO"))
        Assert.Equal(0, f.IniciaCupom("Maria", "12345678909", "Rua A, 1"))
        ' 0 here means a coupon is open; after closing, the same query gives 1.
        Assert.Equal(0, f.CupomFiscalAberto())
        ' Item 001 is 2 × 10.50 = 21.00.
        Assert.Equal(0, f.VendeItem("001", "ARROZ 5KG", "2", "I", "10.50", "2", "01", "0", "UN", "D$"))
        Assert.Equal(0, f.VendeItem("002", "FEIJAO", "1", "I", "7.00", "2", "01", "0", "UN", "D$"))
        Assert.Equal(0, f.VendeItem("003", "CAFE", "1", "I", "5.00", "2", "01", "0", "UN", "D$"))
        ' Cancelling item 2 (7.00) and then the last item (5.00) leaves only the 21.00 of item 1.
        Assert.Equal(0, f.CancelaItem("2"))
        Assert.Equal(0, f.CancelaUltimoItem())
        Assert.Equal(21D, Numero(f.SubTotal()))
        ' Payments of 20.00 and 5.00 are split on "###". FechaCupom returns the COO of the closed
        ' coupon, one above the count read before the sale.
        Assert.Equal(coo + 1, CInt(f.FechaCupom("Dinheiro###Cartao", "20.00###5.00", "0", "0", "Obrigado", "", "", "")))
        Assert.Equal(1, f.CupomFiscalAberto())
        Dim papel = Impresso(dispositivo)
        Assert.Contains("ITEM 001 001 ARROZ 5KG", papel)
        Assert.Contains("ITEM 002 CANCELADO -7.00", papel)
        ' The payment form is padded to a fixed width before its value.
        Assert.Contains("Cartao               5.00", papel)
        ' 25.00 paid against a 21.00 total leaves 4.00 change.
        Assert.Contains("TROCO R$ 4.00", papel)
        Assert.Contains("TOTAL R$ 21.00  COO:" & (coo + 1).ToString("000000") & " CUPOM FISCAL ENCERRADO", papel)
    End Sub

    <Fact>
    Public Sub Cupom_AcrescimoNoItemPeloDarumaFrameWorkECancelamentoDoCupomAberto()
        Dim f = Abre("3")
        Assert.Equal(0, f.IniciaCupom("", "", ""))
        ' A surcharge "A$" of 1.50 on a 4.00 item gives the 5.50 subtotal.
        Assert.Equal(0, f.VendeItem("004", "ACUCAR", "1", "I", "4.00", "2", "01", "1.50", "UN", "A$"))
        Assert.Equal(5.5D, Numero(f.SubTotal()))
        ' The coupon is still open, so CancelaCupomFiscal cancels that open coupon.
        Assert.Equal(0, f.CancelaCupomFiscal())
        Assert.Equal(1, f.CupomFiscalAberto())
        Assert.Contains("ACRESCIMO ITEM 001 1.50", Impresso("Daruma"))
        Assert.Contains("CUPOM FISCAL CANCELADO R$ 5.50", Impresso("Daruma"))
    End Sub

    <Fact>
    Public Sub CancelaCupomFiscal_CancelaOUltimoCupomFechado()
        Dim f = Abre("2")
        Assert.Equal(0, f.IniciaCupom("", "", ""))
        Assert.Equal(0, f.VendeItem("001", "PAO", "1", "I", "3.00", "2", "01", "0", "UN", "D$"))
        ' FechaCupom returns the COO as a string, which is reused as text in the expected journal
        ' line.
        Dim coo = f.FechaCupom("Dinheiro", "3.00", "0", "0", "", "", "", "")
        ' No coupon is open now, so the cancellation applies to the coupon just closed.
        Assert.Equal(0, f.CancelaCupomFiscal())
        Assert.Contains("CANCELAMENTO DO CUPOM COO:" & coo & " R$ 3.00", Impresso("Bematech"))
    End Sub

    <Fact>
    Public Sub LeituraX_ImprimeEConsomeUmCoo()
        Dim f = Abre("3")
        Dim coo = CInt(f.NumeroCupomFiscal())
        ' The X reading uses one COO, so the number rises by exactly one.
        Assert.Equal(0, f.LeituraX())
        Assert.Equal(coo + 1, CInt(f.NumeroCupomFiscal()))
        Assert.Contains("LEITURA X", Impresso("Daruma"))
    End Sub

    <Fact>
    Public Sub ReducaoZ_IncrementaOCrzEDadosUltimaReducaoADescreve()
        Dim f = Abre("6")
        Dim crz = CInt(f.ObterContador("CRZ"))
        Assert.Equal(0, f.ReducaoZ())
        Assert.Equal(crz + 1, CInt(f.ObterContador("CRZ")))
        ' The second reduction returns 2, yet the journal check below expects a Z numbered crz +
        ' 2.
        Assert.Equal(2, f.ReduzaoZ(False))
        Assert.Contains("CRZ:" & (crz + 2).ToString("0000"), Impresso("Elgin"))
        ' The last reduction's data is one ";"-separated line. Field 1 is today's date as
        ' ddMMyyyy, and field 3 is the same serial that NumeroSerieImpressora returns for this
        ' model.
        Dim dados = f.DadosUltimaReducao("").Split(";"c)
        Assert.Equal(Date.Today.ToString("ddMMyyyy"), dados(1))
        Assert.Equal("EL031006010000054321", dados(3))
    End Sub

    <Fact>
    Public Sub DadosUltimaReducao_MontaOsTotaisDaUltimaZ()
        Dim dados = Abre("2").DadosUltimaReducao("")
        Assert.DoesNotContain("[ERRO]", dados)
        ' The data line for model "2" has exactly 20 fields.
        Assert.Equal(20, dados.Split(";"c).Length)
        Assert.Contains(";BE091010100011234567;", dados)
    End Sub

    <Fact>
    Public Sub RelatorioGerencial_ImprimeLinhasECodigoDeBarras()
        ' Lines are split on vbLf and printed indented by two spaces. A <cb>…</cb> line prints as
        ' a CODE128 barcode, and "01" picks the report by index.
        Assert.Equal(0, Abre("2").RelatorioGerencial("CAIXA 01" & vbLf & "<cb>7891234</cb>", "01", ""))
        Dim papel = Impresso("Bematech")
        Assert.Contains("RELATORIO GERENCIAL 01", papel)
        Assert.Contains("  CAIXA 01", papel)
        Assert.Contains("[CODE128 7891234]", papel)
        Assert.Contains("RELATORIO GERENCIAL ENCERRADO", papel)
    End Sub

    <Fact>
    Public Sub RelatorioGerencial_DoPafAbreORelatorioPeloNome()
        ' With no index, the name "impressao_dav" opens the report, printed in capitals with the
        ' underscore turned into a space.
        Assert.Equal(0, Abre("10").RelatorioGerencial("DAV 12", "", "impressao_dav"))
        Assert.Contains("RELATORIO GERENCIAL IMPRESSAO DAV", Impresso("Daruma"))
        Assert.Contains("  DAV 12", Impresso("Daruma"))
    End Sub

    <Fact>
    Public Sub LeituraMemoriaFiscalPorData_PelaSerialGeraOArquivo()
        ' "N" in the last argument asks for a file instead of paper, and the method returns that
        ' file's path.
        Dim arquivo = Abre("2").LeituraMemoriaFiscalPorData("01/12/2026", "15/12/2026", "C", "N")
        Assert.Equal("C:\RETORNO.TXT", arquivo)
        Assert.True(File.Exists(arquivo))
    End Sub

    <Fact>
    Public Sub LeituraMemoriaFiscalPorReducao_Imprime()
        ' "S" in the last argument prints the reading, and the method returns an empty string.
        Assert.Equal("", Abre("6").LeituraMemoriaFiscalPorReducao("1", "10", "C", "S"))
        Assert.Contains("LEITURA DA MEMORIA FISCAL 1 A 10", Impresso("Elgin"))
    End Sub

    <Fact>
    Public Sub EspelhoMFD_GeraOTextoDaFita()
        Dim arquivo = Abre("2").EspelhoMFD("01/12/2026", "15/12/2026", "D")
        Assert.Equal("C:\Fendatra\espelho_mfd.txt", arquivo)
        Assert.True(File.Exists(arquivo))
        ' Only the text file remains; no RETORNO.MFD is left in the folder.
        Assert.False(File.Exists("C:\Fendatra\RETORNO.MFD"))
    End Sub

    <Fact>
    Public Sub AtoCotepe1704_GeraOArquivoComONomeDoAto()
        Dim arquivo = Abre("10").AtoCotepe1704("100", "110", "C", 1)
        ' The name is "MFD", the serial, an underscore, today's date as yyyyMMdd and another
        ' underscore, followed by a varying part.
        Assert.StartsWith("C:\Fendatra\MFDDR0911BR000000012345_" & Date.Today.ToString("yyyyMMdd") & "_", arquivo)
        Assert.True(File.Exists(arquivo))
    End Sub

    <Fact>
    Public Sub Cat52_GeraOArquivoDoDia()
        Dim arquivo = Abre("6").Cat52("14/12/2026")
        ' For model "6" the CAT 52 file has a fixed name in C:\Fendatra.
        Assert.Equal("C:\Fendatra\EL10000154321.ECQ", arquivo)
        Assert.True(File.Exists(arquivo))
    End Sub

    ' Daruma "3" hands on a copy of each file its DLL wrote, made by "cmd.exe /C copy" (stubs/cmd).
    <Theory>
    <InlineData(True, "PERIODO: 01/12/2026 A 15/12/2026")>
    <InlineData(False, "PERIODO: 1 A 10")>
    Public Sub LeituraMemoriaFiscal_DarumaCopiaOArquivoDaSerial(porData As Boolean, periodo As String)
        ' Removing the copy first makes File.Exists below prove that this call created it.
        File.Delete("C:\Fendatra\RETORNO_COPIA.TXT")
        Dim f = Abre("3")
        Dim arquivo = If(porData, f.LeituraMemoriaFiscalPorData("01/12/2026", "15/12/2026", "C", "N"),
                         f.LeituraMemoriaFiscalPorReducao("1", "10", "S", "N"))
        Assert.Equal("C:\Fendatra\RETORNO_COPIA.TXT", arquivo)
        Assert.True(File.Exists(arquivo))
        ' The period line shows the dates for the date query and the reduction numbers for the
        ' other query.
        Assert.Contains(periodo, File.ReadAllText(arquivo))
    End Sub

    <Fact>
    Public Sub EspelhoMFD_DarumaCopiaODownloadDaMFD()
        File.Delete("C:\Fendatra\retorno_copia.txt")
        Dim arquivo = Abre("3").EspelhoMFD("01/12/2026", "15/12/2026", "D")
        Assert.Equal("C:\Fendatra\retorno_copia.txt", arquivo)
        Assert.True(File.Exists(arquivo))
        ' Lines of the copy end with CR LF.
        Assert.Contains("ESPELHO DA MFD" & vbCrLf, File.ReadAllText(arquivo))
        ' Dates in the period line use two-digit years, unlike the dd/MM/yyyy arguments.
        Assert.Contains("PERIODO: 01/12/26 A 15/12/26", File.ReadAllText(arquivo))
    End Sub

    <Fact>
    Public Sub AtoCotepe1704_DarumaCopiaComONomeDoAtoSemALinhaEad()
        Dim arquivo = Abre("3").AtoCotepe1704("01/12/2026", "15/12/2026", "D", 0)
        ' The copy is named after the act: "MFD", the serial, then today's date as yyyyMMdd, with
        ' underscores between.
        Assert.StartsWith("C:\Fendatra\MFDR0911BR000000012345_" & Date.Today.ToString("yyyyMMdd") & "_", arquivo)
        Assert.True(File.Exists(arquivo))
        ' The file the DLL wrote under its own name does not remain.
        Assert.False(File.Exists("C:\Fendatra\ATOCOTEPE_DARUMA.TXT"))
        Dim texto = File.ReadAllText(arquivo)
        ' The period is written as ddMMyyyy without slashes.
        Assert.Contains("PERIODO: 01122026 A 15122026", texto)
        Assert.DoesNotContain("EAD", texto)
    End Sub

    <Fact>
    Public Sub Cat52_DarumaCopiaOArquivoDoDia()
        ' Deleted first so the existence check below shows that this call made the copy.
        File.Delete("C:\Fendatra\DR10000112345.ECQ_copia")
        Dim arquivo = Abre("3").Cat52("14/12/2026")
        Assert.Equal("C:\Fendatra\DR10000112345.ECQ_copia", arquivo)
        Assert.True(File.Exists(arquivo))
        ' The copy starts with the CAT 52 records header.
        Assert.StartsWith("REGISTROS CAT 52", File.ReadAllText(arquivo))
    End Sub

    <Fact>
    Public Sub SangriaESuprimento_EmitemComprovantesNaoFiscais()
        Dim f = Abre("3")
        ' GNF is read first so the check is relative to whatever earlier tests left.
        Dim gnf = CInt(f.ObterContador("GNF"))
        Assert.Equal(0, f.Suprimento("50.00", ""))
        Assert.Equal(0, f.Sangria("10.00", ""))
        ' A supply and a withdrawal each take one GNF, so the counter rises by 2 in total.
        Assert.Equal(gnf + 2, CInt(f.ObterContador("GNF")))
        ' With an empty second argument, the supply is printed against Dinheiro.
        Assert.Contains("SUPRIMENTO R$ 50.00 Dinheiro", Impresso("Daruma"))
        Assert.Contains("SANGRIA R$ 10.00", Impresso("Daruma"))
    End Sub

    <Fact>
    Public Sub AbreGaveta_AcionaAGaveta()
        Assert.Equal(0, Abre("6").AbreGaveta())
        Assert.Contains("GAVETA ACIONADA", Impresso("Elgin"))
    End Sub

    <Fact>
    Public Sub CupomNaoFiscalVinculado_ImprimeOComprovanteDoCartao()
        Dim f = Abre("10")
        Assert.Equal(0, f.IniciaCupom("", "", ""))
        Assert.Equal(0, f.VendeItem("001", "PAO", "1", "I", "10.00", "2", "01", "0", "UN", "D$"))
        ' The linked voucher refers to the COO of this coupon paid by card.
        Dim coo = f.FechaCupom("Cartao", "10.00", "0", "0", "", "", "", "")
        ' The voucher text is split on vbLf and printed line by line, indented by two spaces.
        Assert.Equal(0, f.CupomNaoFiscalVinculado("Cartao", "10.00", "VIA DO CLIENTE" & vbLf & "APROVADO", coo))
        Dim papel = Impresso("Daruma")
        Assert.Contains("COO DO CUPOM:" & coo & " Cartao R$ 10.00", papel)
        Assert.Contains("  APROVADO", papel)
        Assert.Contains("COMPROVANTE DE CREDITO OU DEBITO ENCERRADO", papel)
    End Sub

    <Fact>
    Public Sub CupomNaoFiscalNaoVinculado_RecebeEPaga()
        ' Totalizer "01" receives 30.00 paid in Dinheiro, and the last argument is printed as the
        ' description.
        Assert.Equal(0, Abre("2").CupomNaoFiscalNaoVinculado("01", "30.00", "Dinheiro", "", "Conta de luz"))
        Dim papel = Impresso("Bematech")
        Assert.Contains("RECEBIMENTO 01 R$ 30.00", papel)
        Assert.Contains("Conta de luz", papel)
        Assert.Contains("COMPROVANTE NAO FISCAL ENCERRADO", papel)
    End Sub

    <Fact>
    Public Sub ConsultasDeEstadoEContadores()
        Dim f = Abre("6")
        Assert.Equal("EL031006010000054321", f.NumeroSerieImpressora())
        Assert.Equal("0001", f.NumeroECF())
        Assert.Equal("0001", f.Reinicio())
        Assert.Matches("^\d{6}###\d{6}$", f.DataHora())
        ' Flag queries answer 1 when the condition does not hold: not blocked, paper present, no X
        ' or Z pending.
        Assert.Equal(1, f.ImpressoraBloqueada())
        Assert.Equal(1, f.FimDePapel())
        Assert.Equal(1, f.PoucoPapel())
        Assert.Equal(1, f.LeituraXPendente())
        Assert.Equal(1, f.ReducaoZPendente())
        ' Model "6" reports truncation as "T", while the Epson, Sweda and Urano models report "A".
        Assert.Equal("T", f.VerificaTruncamento())
        Assert.False(f.HorarioVeraoAtivo())
        Assert.InRange(f.RecuperarPercentualMemoriaFiscalDisponivel(), 1D, 99.99D)
        ' The grand total is 18 digits with no separator.
        Assert.Matches("^\d{18}$", f.GrandeTotal())
        ' Each of the eight counters must be all digits.
        For Each contador In {"COO", "CRZ", "CRO", "GNF", "CDC", "NFC", "GRG", "CCF"}
            Assert.Matches("^\d+$", f.ObterContador(contador))
        Next
    End Sub

    ' Each driver's own refusal (0 with status bytes, 0 with an extended error, -1 with an error
    ' code) reaches the caller as 1; a coupon open blocks the X reading too.
    <Theory>
    <InlineData("2")>
    <InlineData("3")>
    <InlineData("6")>
    <InlineData("10")>
    Public Sub RecusaDaImpressora_ViraFracasso(modelo As String)
        Dim f = Abre(modelo)
        Assert.Equal(0, f.IniciaCupom("", "", ""))
        ' A second IniciaCupom while one is open is refused by the driver and reported as 1.
        Assert.Equal(1, f.IniciaCupom("", "", ""))
        ' Item 7 was never sold, so its cancellation fails with 1.
        Assert.Equal(1, f.CancelaItem("7"))
        Assert.Equal(1, f.LeituraX())
        ' The open coupon is cancelled so later tests, which share this printer's memory, start
        ' with no coupon open.
        Assert.Equal(0, f.CancelaCupomFiscal())
        Assert.Equal(1, f.CupomFiscalAberto())
    End Sub

    <Fact>
    Public Sub SemInicializa_JobsFalhamEConsultasDizem2()
        ' No inicializa call precedes these calls.
        Dim f As New ImpressorasFiscais()
        ' Jobs return 1 for failure, status queries return 2, and FechaCupom returns an empty
        ' string instead of a COO.
        Assert.Equal(1, f.IniciaCupom("", "", ""))
        Assert.Equal(2, f.CupomFiscalAberto())
        Assert.Equal("", f.FechaCupom("Dinheiro", "1.00", "0", "0", "", "", "", ""))
    End Sub

End Class

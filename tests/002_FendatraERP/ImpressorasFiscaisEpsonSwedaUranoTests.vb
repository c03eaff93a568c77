Imports System.IO
Imports System.Text.RegularExpressions
Imports Fendatra.ERP.ECF

''' <summary>
''' Jobs of the fiscal facade on Epson TM-T81F ("7"), Sweda ST120 ("8"), Urano 1EF ("4") and
''' Urano Logger II ("5") over the stand-ins InterfaceEpson, CONVECF, dll1efc4 and DLLG2 + Leitura +
''' ATO17, read back from the facade's results and the devices' journals. Sweda ST120: only the
''' calls without "ByRef String" parameters reach CONVECF under Mono.
''' </summary>
Public Class ImpressorasFiscaisEpsonSwedaUranoTests

    ''' <summary>
    ''' Model codes passed to Abre; each test picks its printer by these strings.
    ''' </summary>
    Private Const EPSON = "7", SWEDA = "8", URANO_1EF = "4", URANO_LOGGER = "5"
    ''' <summary>
    ''' A new folder per test instance, because xUnit constructs the class again for every test.
    ''' </summary>
    Private ReadOnly pasta As String = Journal.NovaPasta()

    Public Sub New()
        Fiscal.CriaPastas()
    End Sub

    Private Function Fita(modelo As String) As String
        ' Maps the model code to its device journal. Any code other than Epson, Sweda or Urano 1EF
        ' falls through to Urano_Logger_II.
        Dim dispositivo = If(modelo = EPSON, "Epson_TM_T81F", If(modelo = SWEDA, "Sweda_ST120", If(modelo = URANO_1EF, "Urano_1EF", "Urano_Logger_II")))
        Return Journal.Texto(pasta, dispositivo)
    End Function

    Private Shared Sub VendeDoisItens(ecf As ImpressorasFiscais, modelo As String)
        ' The rate code differs per model: "T1" for Epson, "01" for Urano 1EF, "0" otherwise.
        Dim aliquota As String = If(modelo = EPSON, "T1", If(modelo = URANO_1EF, "01", "0"))
        Assert.Equal(0, ecf.IniciaCupom("Maria", "12345678909", "Rua A"))
        ' 2 × 4.50 = 9.00, sold with integer quantity type "I".
        Assert.Equal(0, ecf.VendeItem("789", "CAFE", "2", "I", "4.50", "2", aliquota, "0", "UN", "D$"))
        ' 1.5 kg at 3.00 = 4.50 needs the fractional quantity type "F". Together the two items
        ' give the 13.50 subtotal.
        Assert.Equal(0, ecf.VendeItem("790", "ACUCAR", "1.5", "F", "3.00", "2", aliquota, "0", "KG", "D$"))
    End Sub

    Private Shared Function CupomFechado(ecf As ImpressorasFiscais, modelo As String) As String
        VendeDoisItens(ecf, modelo)
        ' Forms "00" and "01" pay 10.00 and 5.00, so 15.00 against 13.50 leaves 1.50 change. The
        ' function returns the COO.
        Return ecf.FechaCupom("00###01", "10.00###5.00", "0", "0", "Volte sempre", "0", "", "")
    End Function

    <Theory>
    <InlineData(EPSON)>
    <InlineData(URANO_1EF)>
    <InlineData(URANO_LOGGER)>
    Public Sub Cupom_VendeSomaEFechaComPagamentos(modelo As String)
        Dim ecf = Abre(modelo)
        VendeDoisItens(ecf, modelo)
        Assert.Equal(0, ecf.CupomFiscalAberto())
        Assert.Equal("13.50", ecf.SubTotal())
        Dim coo = ecf.FechaCupom("00###01", "10.00###5.00", "0", "0", "Volte sempre", "", "", "")
        ' The COO returned by FechaCupom equals the printer's current coupon number.
        Assert.Equal(CInt(ecf.NumeroCupomFiscal()), CInt(coo))
        Assert.Equal(1, ecf.CupomFiscalAberto())
        Dim impresso = Fita(modelo)
        Assert.Contains("CAFE", impresso)
        ' The journal shows amounts with comma decimals, while the facade takes and returns
        ' points.
        Assert.Contains("= 9,00", impresso)
        Assert.Contains("= 4,50", impresso)
        Assert.Contains("TROCO 1,50", impresso)
    End Sub

    ' The values list decides how many payments are read: a third form with no value is ignored.
    <Fact>
    Public Sub Cupom_Epson_MaisFormasQueValores()
        Dim ecf = Abre(EPSON)
        VendeDoisItens(ecf, EPSON)
        Dim coo = ecf.FechaCupom("00###01###02", "10.00###5.00", "0", "0", "", "", "", "")
        ' 10.00 + 5.00 still gives 1.50 change on 13.50, so the third form added nothing to the
        ' payment.
        Assert.Equal(CInt(ecf.NumeroCupomFiscal()), CInt(coo))
        Assert.Contains("TROCO 1,50", Fita(EPSON))
    End Sub

    <Fact>
    Public Sub Cupom_SegueOutroComCooSeguinte()
        Dim ecf = Abre(URANO_LOGGER)
        Dim primeiro = CupomFechado(ecf, URANO_LOGGER)
        Dim gt = CDec(ecf.GrandeTotal())
        ' The second coupon gets the next COO.
        Assert.Equal(CInt(primeiro) + 1, CInt(CupomFechado(ecf, URANO_LOGGER)))
        ' GrandeTotal has two implied decimals, so the 13.50 sale adds 1350.
        Assert.Equal(gt + 1350, CDec(ecf.GrandeTotal()))
    End Sub

    ' "D$"/"A$": a discount or surcharge of that amount on the item just sold.
    <Theory>
    <InlineData(EPSON, "D$", "DESCONTO ITEM 1,00", "3.50")>
    <InlineData(URANO_LOGGER, "D$", "DESCONTO ITEM 1,00", "3.50")>
    <InlineData(URANO_LOGGER, "A$", "ACRESCIMO ITEM 1,00", "5.50")>
    Public Sub VendeItem_ComDescontoOuAcrescimo(modelo As String, tipo As String, impresso As String, subtotal As String)
        Dim ecf = Abre(modelo)
        ecf.IniciaCupom("", "", "")
        Assert.Equal(0, ecf.VendeItem("1", "PAO", "1", "I", "4.50", "2", If(modelo = EPSON, "T1", "0"), "1.00", "UN", tipo))
        ' 4.50 − 1.00 = 3.50 for "D$", and 4.50 + 1.00 = 5.50 for "A$".
        Assert.Equal(subtotal, ecf.SubTotal())
        ' The coupon is cancelled so later tests on the same printer do not find one open.
        ecf.CancelaCupomFiscal()
        Assert.Contains(impresso, Fita(modelo))
    End Sub

    ' "D%": the percentage itself is sent, with its fraction, 10.5% of the 10,00 item.
    <Theory>
    <InlineData(EPSON)>
    <InlineData(URANO_LOGGER)>
    Public Sub VendeItem_ComDescontoPercentual(modelo As String)
        Dim ecf = Abre(modelo)
        ecf.IniciaCupom("", "", "")
        Assert.Equal(0, ecf.VendeItem("1", "PAO", "1", "I", "10.00", "2", If(modelo = EPSON, "T1", "0"), "10.5", "UN", "D%"))
        ' 10.5% of 10.00 is 1.05, which leaves 8.95.
        Assert.Equal("8.95", ecf.SubTotal())
        ecf.CancelaCupomFiscal()
        Assert.Contains("DESCONTO ITEM 1,05", Fita(modelo))
    End Sub

    ' A quantity above the limit is sold as the limit: 9999.999 (three implied decimals) or 9999.
    <Theory>
    <InlineData("10000.5", "F", "PAO 9999999 UN")>
    <InlineData("10000", "I", "PAO 9999 UN")>
    Public Sub VendeItem_Epson_QuantidadeAcimaDoLimite(qtde As String, tipo As String, impresso As String)
        Dim ecf = Abre(EPSON)
        ecf.IniciaCupom("", "", "")
        ' The quantity is capped: "10000.5" with "F" prints as 9999999, and "10000" with "I"
        ' prints as 9999.
        Assert.Equal(0, ecf.VendeItem("1", "PAO", qtde, tipo, "0.01", "2", "T1", "0", "UN", "D$"))
        ecf.CancelaCupomFiscal()
        Assert.Contains(impresso, Fita(EPSON))
    End Sub

    ' TipoAliquota overload: the rate 18% is sent as the printer's index of that ICMS rate.
    <Fact>
    Public Sub VendeItem_AliquotaPeloValor()
        Dim ecf = Abre(EPSON)
        ecf.IniciaCupom("", "", "")
        ' The rate "1800" is 18.00% with two implied decimals. With TipoAliquota.ICMS, the Epson
        ' prints it as T1.
        Assert.Equal(0, ecf.VendeItem("1", "PAO", "1", "I", "1.00", "2", "1800", TipoAliquota.ICMS, "0", "UN", "D$"))
        ' "0500" is 5.00%; as TipoAliquota.ISS it prints as S1.
        Assert.Equal(0, ecf.VendeItem("2", "TAXA", "1", "I", "1.00", "2", "0500", TipoAliquota.ISS, "0", "UN", "D$"))
        ecf.CancelaCupomFiscal()
        Assert.Contains("x 100 T1 = 1,00", Fita(EPSON))
        Assert.Contains("x 100 S1 = 1,00", Fita(EPSON))
    End Sub

    <Theory>
    <InlineData(EPSON)>
    <InlineData(URANO_1EF)>
    <InlineData(URANO_LOGGER)>
    Public Sub CancelaItemEUltimoItem_EDepoisOCupomAberto(modelo As String)
        Dim ecf = Abre(modelo)
        VendeDoisItens(ecf, modelo)
        ' Cancelling item 1 (9.00) leaves 4.50.
        Assert.Equal(0, ecf.CancelaItem("1"))
        Assert.Equal("4.50", ecf.SubTotal())
        ' Cancelling the last item, item 2 (4.50), leaves 0.00.
        Assert.Equal(0, ecf.CancelaUltimoItem())
        Assert.Equal("0.00", ecf.SubTotal())
        Assert.Equal(0, ecf.CancelaCupomFiscal())
        ' 1 means no coupon is open after the cancellation.
        Assert.Equal(1, ecf.CupomFiscalAberto())
        Assert.Contains("ITEM 001 CANCELADO 9,00", Fita(modelo))
        Assert.Contains("ITEM 002 CANCELADO 4,50", Fita(modelo))
        Assert.Contains("CUPOM FISCAL CANCELADO", Fita(modelo))
    End Sub

    <Theory>
    <InlineData(EPSON, "CANCELAMENTO DO CUPOM FISCAL")>
    <InlineData(URANO_1EF, "CANCELAMENTO DE CUPOM FISCAL")>
    <InlineData(URANO_LOGGER, "CANCELAMENTO DE CUPOM FISCAL")>
    Public Sub CancelaCupomFiscal_UltimoCupomFechado(modelo As String, impresso As String)
        Dim ecf = Abre(modelo)
        Dim coo = CupomFechado(ecf, modelo)
        Assert.Equal(0, ecf.CancelaCupomFiscal())
        ' Cancelling a closed coupon issues its own document, so the COO rises by one.
        Assert.Equal(CInt(coo) + 1, CInt(ecf.NumeroCupomFiscal()))
        ' The wording of the cancellation line differs between Epson and the two Urano models.
        Assert.Contains(impresso, Fita(modelo))
    End Sub

    <Theory>
    <InlineData(EPSON)>
    <InlineData(URANO_LOGGER)>
    Public Sub LeituraXReducaoZ_DadosUltimaReducao(modelo As String)
        Dim ecf = Abre(modelo)
        ' A coupon is closed first, so the day has a sale before the X and Z.
        CupomFechado(ecf, modelo)
        Dim crz = CInt(ecf.ObterContador("CRZ"))
        Assert.Equal(0, ecf.LeituraX())
        Assert.Equal(0, ecf.ReducaoZ())
        Assert.Equal(crz + 1, CInt(ecf.ObterContador("CRZ")))
        Assert.Contains("LEITURA X", Fita(modelo))
        Assert.Contains("REDUCAO Z", Fita(modelo))
        Dim campos = ecf.DadosUltimaReducao("").Split(";"c)
        ' The CRZ sits in field 6 for Epson and in field 5 for Urano Logger II; both must equal
        ' the incremented counter.
        Assert.Equal(crz + 1, CInt(campos(If(modelo = EPSON, 6, 5))))
        Assert.Equal(ecf.NumeroSerieImpressora(), campos(3))
        ' Field 0 is eight digits, a colon, then six digits.
        Assert.Matches("^\d{8}:\d{6}$", campos(0))
        ' Field 18 carries the 18.00% rate written as "1800:".
        Assert.Contains("1800:", campos(18))
    End Sub

    <Fact>
    Public Sub ReducaoZ_Urano1EF_FechaODia()
        Dim ecf = Abre(URANO_1EF)
        Assert.Equal(0, ecf.LeituraX())
        Assert.Equal(0, ecf.ReducaoZ())
        ' 0 means the condition holds: after the Z, the Urano 1EF reports itself blocked.
        Assert.Equal(0, ecf.ImpressoraBloqueada())
        Assert.Contains("REDUCAO Z", Fita(URANO_1EF))
    End Sub

    <Theory>
    <InlineData(EPSON, "identificacao_paf", "IDENT PAF-ECF")>
    <InlineData(URANO_1EF, "", "RELATORIO GERENCIAL")>
    <InlineData(URANO_LOGGER, "impressao_dav", "IMPRESSAO DAV")>
    Public Sub RelatorioGerencial_ImprimeAsLinhas(modelo As String, tipo As String, cabecalho As String)
        Dim ecf = Abre(modelo)
        ' Lines are split on CR LF. A name with an empty index opens the report by name, and an
        ' empty name on the 1EF gives the plain report header.
        Assert.Equal(0, ecf.RelatorioGerencial("Linha um" & vbCrLf & "Linha dois", "", tipo))
        Dim impresso = Fita(modelo)
        Assert.Contains(cabecalho, impresso)
        ' Each report line is printed after a "| " border.
        Assert.Contains("| Linha um", impresso)
        Assert.Contains("Linha dois", impresso)
    End Sub

    <Fact>
    Public Sub LeituraMemoriaFiscal_PorDataEmArquivoEPorReducaoImpressa()
        Dim ecf = Abre(EPSON)
        ecf.LeituraX()
        ecf.ReducaoZ()
        Dim hoje = Date.Today.ToString("dd/MM/yyyy")
        ' With today as both ends and "N", the reading goes to a file, and its path is returned.
        Dim arquivo = ecf.LeituraMemoriaFiscalPorData(hoje, hoje, "C", "N")
        Assert.Equal("C:\Fendatra\arquivo_lmfc.txt", arquivo)
        ' The file writes the CRZ without the first two characters of ObterContador's answer; for
        ' example, an answer of "000012" must appear as "CRZ 0012".
        Assert.Contains("CRZ " & ecf.ObterContador("CRZ").Substring(2), File.ReadAllText(arquivo))
        ' "S","S" gives the simplified reading on paper, and an empty string is returned.
        Assert.Equal("", ecf.LeituraMemoriaFiscalPorReducao("1", "9999", "S", "S"))
        Assert.Contains("LEITURA DA MEMORIA FISCAL SIMPLIFICADA CRZ 1 A 9999", Fita(EPSON))
    End Sub

    <Fact>
    Public Sub LeituraMemoriaFiscal_Logger_TextoDaSerialEmArquivo()
        Dim ecf = Abre(URANO_LOGGER)
        ecf.LeituraX()
        ecf.ReducaoZ()
        ' On the Logger, the reduction range with "N" produces a text file in C:\Fendatra.
        Dim arquivo = ecf.LeituraMemoriaFiscalPorReducao("1", "9999", "C", "N")
        Assert.Equal("C:\Fendatra\leitura_mf.txt", arquivo)
        ' The file shows the CRZ as four digits.
        Assert.Contains("CRZ " & CInt(ecf.ObterContador("CRZ")).ToString("0000"), File.ReadAllText(arquivo))
    End Sub

    <Theory>
    <InlineData(EPSON, "C:\Fendatra\espelho_mfd_ESP.txt")>
    <InlineData(URANO_LOGGER, "C:\Fendatra\espelho_mfd.txt")>
    Public Sub EspelhoMFD_PorCoo(modelo As String, esperado As String)
        Dim ecf = Abre(modelo)
        Dim coo = CupomFechado(ecf, modelo)
        File.Delete(esperado) ' o espelho de outro modelo, deixado por outro teste, seria lido no lugar deste
        ' The range runs from and to the same COO with filter "C", and the call returns the mirror
        ' file's path.
        Assert.Equal(esperado, ecf.EspelhoMFD(coo, coo, "C"))
        ' The COO appears in the file as six digits.
        Assert.Contains("COO " & CInt(coo).ToString("000000"), File.ReadAllText(esperado))
    End Sub

    <Theory>
    <InlineData(EPSON, "D")>
    <InlineData(URANO_LOGGER, "C")>
    Public Sub AtoCotepe1704_ArquivoDaMfdSemAssinatura(modelo As String, filtro As String)
        Dim ecf = Abre(modelo)
        Dim coo = CupomFechado(ecf, modelo)
        Dim hoje = Date.Today.ToString("dd/MM/yyyy")
        ' Filter "D" takes today's date at both ends, and "C" takes the COO at both ends.
        Dim arquivo = ecf.AtoCotepe1704(If(filtro = "D", hoje, coo), If(filtro = "D", hoje, coo), filtro, 1)
        Assert.StartsWith("C:\Fendatra\MFD" & ecf.NumeroSerieImpressora() & "_", arquivo)
        Assert.True(File.Exists(arquivo))
        Dim registros = File.ReadAllLines(arquivo)
        ' The first record is E01 followed by the serial number.
        Assert.StartsWith("E01" & ecf.NumeroSerieImpressora(), registros(0))
        ' Some E14 record carries the closed coupon's six-digit COO.
        Assert.Contains(registros, Function(r) r.StartsWith("E14") AndAlso r.Contains(CInt(coo).ToString("000000")))
        If modelo = URANO_LOGGER Then Assert.DoesNotContain(registros, Function(r) r.StartsWith("EAD"))
    End Sub

    <Fact>
    Public Sub Cat52_ArquivoDoDia()
        Dim ecf = Abre(EPSON)
        CupomFechado(ecf, EPSON)
        Dim arquivo = ecf.Cat52(Date.Today.ToString("dd/MM/yyyy"))
        ' Epson writes the CAT 52 data to a fixed file name, and the file contains E14 records for
        ' the day's coupon.
        Assert.Equal("C:\Fendatra\ato_cotepe_cat_52_CTP.txt", arquivo)
        Assert.Contains("E14", File.ReadAllText(arquivo))
    End Sub

    <Theory>
    <InlineData(EPSON, "", "", "SANGRIA 50,00", "FUNDO DE TROCO 20,00")>
    <InlineData(URANO_1EF, "01", "02", "SANGRIA( |\nVALOR )50,00", "SUPRIMENTO( |\nVALOR )20,00")>
    <InlineData(URANO_LOGGER, "-2", "-3", "SANGRIA( |\nVALOR )50,00", "SUPRIMENTO( |\nVALOR )20,00")>
    Public Sub SangriaESuprimento(modelo As String, indiceSangria As String, indiceSuprimento As String, sangria As String, suprimento As String)
        Dim ecf = Abre(modelo)
        ' Empty indices on Epson, "01"/"02" on Urano 1EF and "-2"/"-3" on the Logger pick the
        ' withdrawal and supply entries.
        Assert.Equal(0, ecf.Sangria("50.00", indiceSangria))
        Assert.Equal(0, ecf.Suprimento("20.00", indiceSuprimento))
        Dim impresso = Fita(modelo)
        ' The patterns accept either a space or a line break plus "VALOR " between the label and
        ' the amount.
        Assert.Matches(sangria, impresso)
        ' Epson labels the supply FUNDO DE TROCO, while the Urano models label it SUPRIMENTO.
        Assert.Matches(suprimento, impresso)
    End Sub

    <Theory>
    <InlineData(EPSON)>
    <InlineData(SWEDA)>
    <InlineData(URANO_1EF)>
    <InlineData(URANO_LOGGER)>
    Public Sub AbreGaveta(modelo As String)
        ' Sweda is included here, as in ConsultasDeEstado and the X reading test.
        Assert.Equal(0, Abre(modelo).AbreGaveta())
        Assert.Contains("GAVETA ABERTA", Fita(modelo))
    End Sub

    <Theory>
    <InlineData(EPSON)>
    <InlineData(URANO_1EF)>
    <InlineData(URANO_LOGGER)>
    Public Sub CupomNaoFiscalVinculado_DoCupomPagoNoCartao(modelo As String)
        Dim ecf = Abre(modelo)
        Dim coo = CupomFechado(ecf, modelo)
        ' Form "01" and 5.00 match the second payment of CupomFechado. The text is split on vbLf
        ' into bordered lines.
        Assert.Equal(0, ecf.CupomNaoFiscalVinculado("01", "5.00", "TEF APROVADO" & vbLf & "NSU 123", coo))
        Dim impresso = Fita(modelo)
        Assert.Contains("| TEF APROVADO", impresso)
        Assert.Contains("| NSU 123", impresso)
        ' The linked voucher takes the COO after the coupon's.
        Assert.Equal(CInt(coo) + 1, CInt(ecf.NumeroCupomFiscal()))
    End Sub

    <Theory>
    <InlineData(EPSON, "01")>
    <InlineData(URANO_1EF, "03")>
    <InlineData(URANO_LOGGER, "0")>
    Public Sub CupomNaoFiscalNaoVinculado_Recebimento(modelo As String, totalizador As String)
        Dim ecf = Abre(modelo)
        Dim coo = CInt(ecf.NumeroCupomFiscal())
        ' Totalizer codes differ per model: "01" for Epson, "03" for Urano 1EF, "0" for the
        ' Logger. "00" is the payment form.
        Assert.Equal(0, ecf.CupomNaoFiscalNaoVinculado(totalizador, "30.00", "00", "", "Recebido de Joao"))
        ' The non-fiscal receipt uses one COO.
        Assert.Equal(coo + 1, CInt(ecf.NumeroCupomFiscal()))
        Assert.Contains("30,00", Fita(modelo))
        Assert.Contains("PAGAMENTO", Fita(modelo))
    End Sub

    ' Status and information queries: 0 = condition true, 1 = false.
    <Theory>
    <InlineData(EPSON)>
    <InlineData(SWEDA)>
    <InlineData(URANO_1EF)>
    <InlineData(URANO_LOGGER)>
    Public Sub ConsultasDeEstado(modelo As String)
        Dim ecf = Abre(modelo)
        Assert.Matches("^\d{6}###\d{6}$", ecf.DataHora())
        Assert.Matches("^\d+$", ecf.NumeroECF())
        Assert.NotEqual("", ecf.NumeroSerieImpressora())
        Assert.Matches("^\d+$", ecf.Reinicio())
        ' 1 means false: no coupon open, paper present, no Z or X pending.
        Assert.Equal(1, ecf.CupomFiscalAberto())
        Assert.Equal(1, ecf.FimDePapel())
        Assert.Equal(1, ecf.PoucoPapel())
        Assert.Equal(1, ecf.ReducaoZPendente())
        Assert.Equal(1, ecf.LeituraXPendente())
        ' These four models report "A" where the Elgin reports "T".
        Assert.Equal("A", ecf.VerificaTruncamento())
    End Sub

    <Theory>
    <InlineData(EPSON)>
    <InlineData(URANO_LOGGER)>
    Public Sub ObterContador_CooEGnfSobemComASangria(modelo As String)
        Dim ecf = Abre(modelo)
        Dim antes = {CInt(ecf.ObterContador("COO")), CInt(ecf.ObterContador("GNF"))}
        ' Index "-2" is passed on both models, and the withdrawal uses one COO and one GNF.
        ecf.Sangria("1.00", "-2")
        Assert.Equal(antes(0) + 1, CInt(ecf.ObterContador("COO")))
        Assert.Equal(antes(1) + 1, CInt(ecf.ObterContador("GNF")))
    End Sub

    <Fact>
    Public Sub VendaBruta_SomaOCupom()
        Dim ecf = Abre(EPSON)
        Dim antes = CDec(ecf.VendaBruta())
        CupomFechado(ecf, EPSON)
        ' Gross sales rise by the 13.50 coupon.
        Assert.Equal(antes + 13.5D, CDec(ecf.VendaBruta()))
        ' The COO offered for cancellation is the one just closed.
        Assert.Equal(CInt(ecf.NumeroCupomFiscal()), CInt(ecf.RecuperaCooParaCancelar()))
    End Sub

    <Fact>
    Public Sub Epson_HorarioVeraoEMemoriaFiscal()
        Dim ecf = Abre(EPSON)
        Dim ativo = ecf.HorarioVeraoAtivo()
        ' Toggles daylight saving and then restores it, so the printer's lasting setting is
        ' unchanged for later tests.
        Assert.Equal(0, ecf.ConfigurarHorarioVerao(Not ativo))
        Assert.Equal(Not ativo, ecf.HorarioVeraoAtivo())
        Assert.Equal(0, ecf.ConfigurarHorarioVerao(ativo))
        Dim livre = ecf.RecuperarPercentualMemoriaFiscalDisponivel()
        ' Free fiscal memory must read between 90 and 99.99 percent.
        Assert.InRange(livre, 90D, 99.99D)
    End Sub

    ' Sweda ST120 under Mono: LeituraX, status and the last Z's data (no "ByRef String").
    <Fact>
    Public Sub Sweda_LeituraXEDadosUltimaReducao()
        Dim ecf = Abre(SWEDA)
        Assert.Equal(0, ecf.LeituraX())
        ' The COO is read after the first X reading, so the check covers only the second one.
        Dim coo = CInt(ecf.NumeroCupomFiscal())
        Assert.Equal(0, ecf.LeituraX())
        ' Each X reading uses one COO.
        Assert.Equal(coo + 1, CInt(ecf.NumeroCupomFiscal()))
        Assert.Contains("LEITURA X", Fita(SWEDA))
        Dim campos = ecf.DadosUltimaReducao("").Split(";"c)
        ' Field 2 of the data line is "0001" on this printer.
        Assert.Equal("0001", campos(2))
        Assert.Equal(ecf.NumeroSerieImpressora(), campos(3))
    End Sub

    ' Mapping of driver codes: Epson 0 → 0, other → 1, 999 → −2; Urano 1EF 33 → 0, other → 1;
    ' Urano Logger II a refused command → 1.
    <Theory>
    <InlineData(EPSON)>
    <InlineData(URANO_1EF)>
    <InlineData(URANO_LOGGER)>
    Public Sub CancelaItemInexistente_Fracassa(modelo As String)
        Dim ecf = Abre(modelo)
        VendeDoisItens(ecf, modelo)
        ' Item 9 was never sold, and each driver's refusal reaches the caller as 1.
        Assert.Equal(1, ecf.CancelaItem("9"))
        ' The open coupon is cancelled so later tests find none open.
        Assert.Equal(0, ecf.CancelaCupomFiscal())
    End Sub

    <Fact>
    Public Sub Epson_CancelaCupomSemCupomCancelavel_MenosDois()
        Dim ecf = Abre(EPSON)
        ' The X reading leaves no coupon that can be cancelled, and Epson then answers -2.
        ecf.LeituraX()
        Assert.Equal(-2, ecf.CancelaCupomFiscal())
    End Sub

End Class

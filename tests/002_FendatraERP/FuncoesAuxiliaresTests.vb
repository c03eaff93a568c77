Imports System.Globalization
Imports System.IO
Imports System.Threading

''' <summary>
''' Tests the helper functions whose results depend on culture and formatting. Expected decimals use
''' a comma.
''' </summary>
Public Class FuncoesAuxiliaresTests

    ''' <summary>
    ''' The constructor runs before each test, so every test sees pt-BR as the current culture. The
    ''' comma-decimal expectations below depend on that.
    ''' </summary>
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
    End Sub

    ''' <summary>
    ''' Spaces are dropped before padding, so " 7 " gives "007". A value longer than the width is
    ''' returned whole, not cut.
    ''' </summary>
    <Theory>
    <InlineData(" 7 ", 3, "007")>
    <InlineData("123456", 3, "123456")>
    Public Sub StrZero(valor As String, largura As Integer, esperado As String)
        Assert.Equal(esperado, FuncoesAuxiliares.strZero(valor, largura))
    End Sub

    ''' <summary>
    ''' 1.999 × 3 = 5.997: mode "A" rounds it to 6,00, and mode "T" truncates it to 5,99. 12.5% of
    ''' 1.00 is 0.125, which mode "A" is expected to give as 0,12.
    ''' </summary>
    <Theory>
    <InlineData("1.999", "3", "100", "A", "6,00")>
    <InlineData("1.999", "3", "100", "T", "5,99")>
    <InlineData("1.00", "1", "12.5", "A", "0,12")>
    Public Sub CalculaValorDesconto(unitario As String, qtde As String, percentual As String, arredondamento As String, esperado As String)
        Assert.Equal(esperado, FuncoesAuxiliares.CalculaValorDesconto(unitario, qtde, percentual, arredondamento))
    End Sub

    <Fact>
    Public Sub Truncar_CortaSemArredondar()
        ' 12,3456 truncated to two decimals keeps 12.34, where rounding would give 12.35.
        Assert.Equal(12.34, FuncoesAuxiliares.truncar("12,3456", 2))
    End Sub

    ''' <summary>
    ''' The "###" values are summed against the subtotal. 10 + 5 meets 15, and 14.99 falls short.
    ''' 14.00 passes with tipo "0" and 1.00 against 15.00, while 15.00 fails with tipo "1" and 1.00.
    ''' An empty subtotal passes.
    ''' </summary>
    <Theory>
    <InlineData("10.00###5.00", "15.00", "0", "", True)>
    <InlineData("14.99", "15.00", "0", "", False)>
    <InlineData("14.00", "15.00", "0", "1.00", True)>
    <InlineData("15.00", "15.00", "1", "1.00", False)>
    <InlineData("1.00", "", "0", "", True)>
    Public Sub ValorFormasPagamentoFechaCupom(valores As String, subtotal As String, tipo As String, acrescimoDesconto As String, esperado As Boolean)
        Assert.Equal(esperado, FuncoesAuxiliares.ValorFormasPagamentoFechaCupom(valores, subtotal, tipo, acrescimoDesconto, False))
    End Sub

    ''' <summary>
    ''' Numbers above 9 take letters, so 10 is "A".
    ''' </summary>
    <Theory>
    <InlineData(9, "9")>
    <InlineData(10, "A")>
    Public Sub NumeroFormatoCat52(numero As Integer, esperado As String)
        Assert.Equal(esperado, FuncoesAuxiliares.NumeroFormatoCat52(numero))
    End Sub

    <Fact>
    Public Sub Acentuacao_RemoveAcentos()
        Assert.Equal("Sao Joao, Acucar e Pe", FuncoesAuxiliares.Acentuacao("São João, Açúcar e Pé"))
    End Sub

    <Fact>
    Public Sub QuebrarTextoNaoFiscal_CortaNoEspaco()
        ' At width 10, the Bematech split breaks after the space and keeps the space on the first
        ' piece. For Sweda, the "<l></l>" marker forces a break and is itself dropped.
        Assert.Equal({"abc ", "defghijkl"}, FuncoesAuxiliares.QuebrarTextoNaoFiscal("abc defghijkl", 10, FuncoesAuxiliares.ImpressoraNaoFiscalUtilizada.Bematech))
        Assert.Equal({"ab", "cd"}, FuncoesAuxiliares.QuebrarTextoNaoFiscal("ab<l></l>cd", 10, FuncoesAuxiliares.ImpressoraNaoFiscalUtilizada.Sweda))
    End Sub

    <Fact>
    Public Sub ArquivoDeEstado_AtualizaELeParametro()
        ' Uses a throwaway temp file. atualizaArquivo rewrites an existing key in place and
        ' appends an unknown key at the end. retornaValorDoParametro returns "" for a missing key.
        Dim arquivo As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllLines(arquivo, {"coo_para_cancelar=10", "estado=0"})
        FuncoesAuxiliares.atualizaArquivo(arquivo, "estado=2", "=")
        FuncoesAuxiliares.atualizaArquivo(arquivo, "novo=x", "=")
        Assert.Equal({"coo_para_cancelar=10", "estado=2", "novo=x"}, File.ReadAllLines(arquivo))
        Assert.Equal("10", FuncoesAuxiliares.retornaValorDoParametro(arquivo, "coo_para_cancelar", "="))
        Assert.Equal("", FuncoesAuxiliares.retornaValorDoParametro(arquivo, "ausente", "="))
        ' The file is deleted only when every assertion above has passed.
        File.Delete(arquivo)
    End Sub

    <Fact>
    Public Sub GeraNomeArquivoAtoCotepe1704_TipoSerieEData()
        Dim pasta As String = Path.GetTempPath()
        Dim nome = FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704("MFD", "ABC123", pasta)
        ' The name is built from the type, the serial, "_", today's date as yyyyMMdd, "_" and six
        ' digits, ending in .txt. A lowercase type throws ArgumentException, and so does a
        ' two-letter type with an empty serial.
        Assert.Matches("MFDABC123_" & Date.Now.ToString("yyyyMMdd") & "_\d{6}\.txt$", nome)
        Assert.Throws(Of ArgumentException)(Function() FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704("mfd", "ABC123", pasta))
        Assert.Throws(Of ArgumentException)(Function() FuncoesAuxiliares.GeraNomeArquivoAtoCotepe1704("MF", "", pasta))
    End Sub

End Class

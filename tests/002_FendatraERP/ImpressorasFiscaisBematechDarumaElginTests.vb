Imports System.IO
Imports System.Linq
Imports Fendatra.ERP.ECF

''' <summary>
''' Jobs of the fiscal facade ECF.ImpressorasFiscais on models "2" Bematech, "3" Daruma, "6" Elgin and
''' "10" DarumaMfd, run on the stand-ins of BEMAFI32.DLL, Daruma32.dll, Elgin.dll and DarumaFrameWork.dll
''' (stubs/). Each printer keeps its memory for the whole run; what it prints is read from its journal.
''' </summary>
Public Class ImpressorasFiscaisBematechDarumaElginTests
    Implements IDisposable

    Private ReadOnly _journal As String = Path.Combine(Path.GetTempPath(), "ecf-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' xunit shadow-copies FendatraERP.dll; its dllmap and the stand-ins must sit beside the copy.
        Dim copia = Path.GetDirectoryName(GetType(ImpressorasFiscais).Assembly.Location)
        For Each arquivo In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.so").Concat({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FendatraERP.dll.config")})
            If Not File.Exists(Path.Combine(copia, Path.GetFileName(arquivo))) Then File.Copy(arquivo, Path.Combine(copia, Path.GetFileName(arquivo)))
        Next
        Directory.CreateDirectory(_journal)
        Environment.SetEnvironmentVariable("STUB_JOURNAL_DIR", _journal)
        ' The drivers' work folder and drive, as on the shop's machine (Windows names under Mono).
        Directory.CreateDirectory("C:\Fendatra\")
        Directory.CreateDirectory("C:\")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("STUB_JOURNAL_DIR", Nothing)
        Directory.Delete(_journal, True)
    End Sub

    Private Shared Function Ecf(modelo As String) As ImpressorasFiscais
        Dim f As New ImpressorasFiscais()
        f.inicializa(modelo, "False", "", "False")
        Assert.Equal(0, f.IniciaComunicacao("COM1"))
        Return f
    End Function

    Private Function Impresso(dispositivo As String) As String
        Dim arquivo = Path.Combine(_journal, dispositivo & ".log")
        Return If(File.Exists(arquivo), File.ReadAllText(arquivo), "")
    End Function

    <Theory>
    <InlineData("2", "Bematech")>
    <InlineData("3", "Daruma")>
    <InlineData("6", "Elgin")>
    <InlineData("10", "Daruma")>
    Public Sub Cupom_VendeCancelaItemEFechaComPagamentos(modelo As String, dispositivo As String)
        Dim f = Ecf(modelo)
        Dim coo = CInt(f.ObterContador("COO"))
        Assert.Equal(0, f.IniciaCupom("Maria", "12345678909", "Rua A, 1"))
        Assert.Equal(0, f.CupomFiscalAberto())
        Assert.Equal(0, f.VendeItem("001", "ARROZ 5KG", "2", "I", "10.50", "2", "01", "0", "UN", "D$"))
        Assert.Equal(0, f.VendeItem("002", "FEIJAO", "1", "I", "7.00", "2", "01", "0", "UN", "D$"))
        Assert.Equal(0, f.VendeItem("003", "CAFE", "1", "I", "5.00", "2", "01", "0", "UN", "D$"))
        Assert.Equal(0, f.CancelaItem("2"))
        Assert.Equal(0, f.CancelaUltimoItem())
        Assert.Equal(21D, Decimal.Parse(f.SubTotal(), Globalization.CultureInfo.InvariantCulture))
        Assert.Equal(coo + 1, CInt(f.FechaCupom("Dinheiro###Cartao", "20.00###5.00", "0", "0", "Obrigado", "", "", "")))
        Assert.Equal(1, f.CupomFiscalAberto())
        Dim papel = Impresso(dispositivo)
        Assert.Contains("ITEM 001 001 ARROZ 5KG", papel)
        Assert.Contains("ITEM 002 CANCELADO -7.00", papel)
        Assert.Contains("TROCO R$ 4.00", papel)
        Assert.Contains("TOTAL R$ 21.00  COO:" & (coo + 1).ToString("000000") & " CUPOM FISCAL ENCERRADO", papel)
    End Sub

End Class
